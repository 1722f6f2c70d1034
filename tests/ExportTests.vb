Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' J24–J28: the active Aufmaß exported as DA11, DA11E, DA11S, DA12 and X31, each on a new project
''' with a few quantities, then the rules the line layouts rest on.
''' </summary>
Public Class ExportTests
    Inherits Umgebung
    Implements IDisposable

    ''' <summary>After each test its workbooks are closed unsaved, past the add-in.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SchließeAlleMappen()
    End Sub

    ''' <summary>
    ''' A new project whose Aufmaß has 1.2.10 in D and 1.2.20 in E: 2,5 in room 1.01, and in room
    ''' 1.02 =2*3,5 and 1. Returns the project folder.
    ''' </summary>
    Private Shared Function Aufmaß(ByVal name As String) As String
        Dim ordner As String = NeuesProjekt(name)
        Tippe("D4", "1.2.10.", "E4", "1.2.20.", "A8", "1.01", "D8", "2,5", "A9", "1.02", "D9", "=2*3,5", "E9", "1")
        Return ordner
    End Function

    ''' <summary>Types into cells of the active sheet: address, text, address, text, …</summary>
    Private Shared Sub Tippe(ByVal ParamArray zellen As String())
        For i As Integer = 0 To zellen.Length - 1 Step 2
            CType(App.ActiveSheet, Excel.Worksheet).Range(zellen(i)).TypeIn(zellen(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' An export from the ribbon into a new file of the project folder, answered as a user does:
    ''' the options dialog (DA11S and DA12 have none) with these choices, the file, the error list
    ''' if one is expected (its lines into fehler), and No to the protocol question that follows
    ''' the long DA11 and the X31 export. Returns the file's lines.
    ''' </summary>
    Private Shared Function Exportiere(ByVal ordner As String, ByVal id As String, ByVal datei As String,
                                       Optional ByVal wahl As Action(Of frmDA11) = Nothing,
                                       Optional ByVal fehler As List(Of String) = Nothing) As String()
        If id <> "da11siemens" AndAlso id <> "da12kurz" Then
            Antworte(Of frmDA11)(Sub(f)
                                     If wahl IsNot Nothing Then wahl(f)
                                     f.Button1.PerformClick()
                                 End Sub)
        End If
        Dim pfad As String = Path.Combine(ordner, datei)
        Antworte(pfad)
        If fehler IsNot Nothing Then
            Antworte(Of frmFehlerliste)(Sub(f)
                                            fehler.AddRange(f.txtFehler.Lines.Where(Function(z) z <> ""))
                                            f.btnOK.PerformClick()
                                        End Sub)
        End If
        If id = "da11lang" OrElse id = "X31lang" Then Quittiere(DialogResult.No)
        Klick(id)
        Return File.ReadAllLines(pfad, System.Text.Encoding.GetEncoding(1252))
    End Function

    ''' <summary>The lines without their trailing blanks, once all but the last are found 80 long.</summary>
    Private Shared Function Ohne80(ByVal zeilen As String()) As String()
        Assert.All(zeilen.Take(zeilen.Length - 1), Sub(z) Assert.Equal(80, z.Length))
        Return zeilen.Select(Function(z) z.TrimEnd()).ToArray()
    End Function

    <Fact>
    Public Sub DA11MitRäumen()
        Im(Sub()
               Dim ordner As String = Aufmaß("Lang")
               Tippe("C8", "Wand")
               Dim zeilen As String() = Exportiere(ordner, "da11lang", "Lang.d11")
               Assert.StartsWith("Der DA11-Export ist abgeschlossen!", Meldungen.Single())
               ' The remark stands for the room; quantities and formulas as DA11 text, lines
               ' numbered per sheet.
               Assert.Equal({"00        23.0032009                                                   1122PPPPI",
                             "11 1 2  10   Wand            912,50=                                 0001A0",
                             "11 1 2  20   1.02            911,00=                                 0001A1",
                             "11 1 2  10   1.02            912*3,5=                                0001A2",
                             "99"}, Ohne80(zeilen))
           End Sub)
    End Sub

    <Fact>
    Public Sub DA11OhneRäume()
        Im(Sub()
               Dim ordner As String = Aufmaß("Kurz")
               Dim formeln As Boolean = True
               Dim zeilen As String() = Exportiere(ordner, "da11kurz", "Kurz.d11", Sub(f) formeln = f.cbxFormeln.Enabled)
               Assert.False(formeln)
               Assert.Empty(Meldungen)
               ' One line a position, its quantities of all rooms summed.
               Assert.Equal({"00        23.0032009                                                   1122PPPPI",
                             "11 1 2  10                   919,50=                                 0001A0",
                             "11 1 2  20                   911,00=                                 0001A1",
                             "99"}, Ohne80(zeilen))
           End Sub)
    End Sub

    <Fact>
    Public Sub DA11EMitUndOhneRäume()
        Im(Sub()
               Dim ordner As String = Aufmaß("DA11E")
               ' The 80 characters of DA11, 15 blanks and the room twice in 33 characters.
               Dim raum = Function(r As String) Space(15) & r.PadRight(33) & r.PadRight(33)
               Dim zeilen As String() = Exportiere(ordner, "da11ekurz", "Kurz.d1e")
               Assert.Equal({"1E 1 2  10                   919,50=                                 0001A0     " & raum(""),
                             "1E 1 2  20                   911,00=                                 0001A1     " & raum("")}, zeilen.Skip(1).Take(2))
               Tippe("C8", "Wand")
               zeilen = Exportiere(ordner, "da11elang", "Lang.d1e")
               Assert.Equal({"00        23.0032009                                                   1122PPPPI",
                             "1E 1 2  10   Wand            912,50=                                 0001A0     " & raum("1.01"),
                             "1E 1 2  20   1.02            911,00=                                 0001A1     " & raum("1.02"),
                             "1E 1 2  10   1.02            917,00=                                 0001A2     " & raum("1.02"),
                             "99"}, zeilen)
               Assert.Empty(Meldungen)
           End Sub)
    End Sub

    <Fact>
    Public Sub DA11S()
        Im(Sub()
               Dim ordner As String = Aufmaß("Siemens")
               ' No options: 2009, the OZ in 14 places padded with zeros, the cell's address.
               Assert.Equal({"00        23.0032009                                              1122PPPPI00000",
                             "1S01020010   1.01            912,50=                                 0001A0",
                             "1S01020020   1.02            911,00=                                 0001B1",
                             "1S01020010   1.02            912*3,5=                                0001B0",
                             "99"}, Ohne80(Exportiere(ordner, "da11siemens", "Siemens.d1S")))
               Assert.Empty(Meldungen)
               ' A long formula with no + * / ( ) to break at is cut at 38 characters.
               Tippe("A10", "1.01", "D10", "=12,5-0,8-0,8-1,01-0,76-0,76-1,26-0,88-0,5")
               Assert.Equal({"1S01020010   1.01            9112,5-0,8-0,8-1,01-0,76-0,76-1,26-0,88-0001C0",
                             "1S01020010   1.01            910,5=                                  0001C0"},
                            Ohne80(Exportiere(ordner, "da11siemens", "Lang.d1S")).Skip(4).Take(2))
               Assert.Empty(Meldungen)
           End Sub)
    End Sub

    <Fact>
    Public Sub DA12()
        Im(Sub()
               Dim ordner As String = Aufmaß("DA12")
               Dim zeilen As String() = Exportiere(ordner, "da12kurz", "DA12.d12")
               Assert.Empty(Meldungen)
               Assert.Equal("00        23.004    Haus A, Meier", zeilen(0).TrimEnd())
               Assert.Equal(80, zeilen(0).Length)
               Assert.Equal("1201                               1122PPPPI     ", zeilen(1))
               ' Per position the rooms summed: OZ, short text, quantity as formula and as
               ' result, sheet and column offset.
               Assert.All({zeilen(2), zeilen(3)}, Sub(z) Assert.Equal(174, z.Length))
               Assert.Equal({"1220 1 2  10       Kabel NYM-J              0919,50=", "9,50", "0000100"},
                            {zeilen(2).Substring(0, 52), zeilen(2).Substring(117, 16).Trim(), zeilen(2).Substring(167)})
               Assert.Equal({"1220 1 2  20       Baustellenei             0911,00=", "1,00", "0000101"},
                            {zeilen(3).Substring(0, 52), zeilen(3).Substring(117, 16).Trim(), zeilen(3).Substring(167)})
               Assert.Equal("99", zeilen(4))
           End Sub)
    End Sub

    Private Shared ReadOnly G As XNamespace = "http://www.gaeb.de/GAEB_DA_XML/DA31/3.2"

    ''' <summary>The element names of one element's children.</summary>
    Private Shared Function Kinder(ByVal e As XElement) As String
        Return String.Join(",", e.Elements().Select(Function(k) k.Name.LocalName))
    End Function

    ''' <summary>Per item its number parts, then its takeoff rows with the blanks collapsed, and room.</summary>
    Private Shared Function Posten(ByVal doc As XDocument) As String()
        Return doc.Descendants(G + "Item").Select(
            Function(i) String.Join("/", i.Ancestors(G + "BoQCtgy").Reverse().Select(Function(c) c.Attribute("RNoPart").Value)) & "/" & i.Attribute("RNoPart").Value & ": " &
                String.Join(" | ", i.Descendants(G + "QDetermItem").Select(
                    Function(q) String.Join(" ", q.Element(G + "QTakeoff").Attribute("Row").Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)) & " @" &
                                q.Descendants(G + "CtlgCode").Select(Function(c) c.Value).SingleOrDefault()))).ToArray()
    End Function

    <Fact>
    Public Sub X31()
        Im(Sub()
               Dim ordner As String = Aufmaß("X31")
               Exportiere(ordner, "X31lang", "X31.x31")
               Assert.StartsWith("Der X31-Export ist abgeschlossen!", Meldungen.Single())
               Dim doc As XDocument = XDocument.Load(Path.Combine(ordner, "X31.x31"))
               Dim info As XElement = doc.Root.Element(G + "GAEBInfo")
               Dim mengen As XElement = doc.Root.Element(G + "QtyDeterm")
               Dim boq As XElement = mengen.Element(G + "BoQ")
               Assert.Equal("GAEBInfo,QtyDeterm", Kinder(doc.Root))
               Assert.Equal("Version,VersDate,Date,Time,ProgSystem,ProgName", Kinder(info))
               Assert.Equal({"3.2", Date.Today.ToString("yyyy-MM-dd")}, {info.Element(G + "Version").Value, info.Element(G + "Date").Value})
               Assert.Equal("QtyDetermInfo,DP,OWN,BoQ", Kinder(mengen))
               Assert.Equal("REB23003-2009", mengen.Element(G + "QtyDetermInfo").Element(G + "MethodDescription").Value)
               Assert.Equal("31", mengen.Element(G + "DP").Value)
               Assert.Equal("B-4711 X31", String.Join(" ", mengen.Element(G + "OWN").Element(G + "Address").Elements().Select(Function(e) e.Value)))
               Assert.Equal("ID0001", boq.Attribute("ID").Value)
               Assert.Equal("BoQBkdn,BoQBkdn,BoQBkdn,BoQBkdn,Ctlg,BoQBody", Kinder(boq))
               Assert.Equal({"BoQLevel", "BoQLevel", "Item", "Index"}, boq.Elements(G + "BoQBkdn").Select(Function(b) b.Element(G + "Type").Value))
               ' The rows as in DA11 without record type and OZ, the room as locality.
               Assert.Equal({"1/2/10: 1.01 912,50= 0001A0 @1.01 | 1.02 912*3,5= 0001A1 @1.02",
                             "1/2/20: 1.02 911,00= 0001A2 @1.02"}, Posten(doc))
               Assert.Equal("ID1A1B2C10D", doc.Descendants(G + "Item").First().Attribute("ID").Value)
           End Sub)
    End Sub

#Region "Regeln"

    <Fact>
    Public Sub DieWahlImOptionsdialog()
        Im(Sub()
               Dim ordner As String = Aufmaß("Optionen")
               Dim wahl = Sub(f As frmDA11)
                              f.rbt1979.Checked = True
                              f.rbnNullen.Checked = True
                              f.cbxFormeln.Checked = False
                              f.cbxKommentare.Checked = False
                          End Sub
               ' REB 1979: no edition, no mask. Zeros in the OZ, the formula's result, the cell's
               ' address.
               Assert.Equal({"00        23.003",
                             "1101020010   1.01            912,50=                                 0001A0",
                             "1101020020   1.02            911,00=                                 0001B1",
                             "1101020010   1.02            917,00=                                 0001B0",
                             "99"}, Ohne80(Exportiere(ordner, "da11lang", "Optionen.d11", wahl)))
               Exportiere(ordner, "X31lang", "Optionen.x31", wahl)
               Dim doc As XDocument = XDocument.Load(Path.Combine(ordner, "Optionen.x31"))
               Assert.Equal("REB23003-1979", doc.Descendants(G + "MethodDescription").Single().Value)
               Assert.Equal({"01/02/0010: 1.01 912,50= 0001A0 @1.01 | 1.02 917,00= 0001B0 @1.02",
                             "01/02/0020: 1.02 911,00= 0001B1 @1.02"}, Posten(doc))
           End Sub)
    End Sub

    <Fact>
    Public Sub X31MitIndexUndÜberMehrereBlätter()
        Im(Sub()
               ' The sample LV's first position as 1.2.10.A and 1.2.10.B, and its second as 1.2.20.C.
               Dim zeilen As String() = File.ReadAllLines(Datei("lv90.d81"))
               Dim ordner As String = NeuerOrdner()
               Dim lv As String = Path.Combine(ordner, "index.d81")
               File.WriteAllLines(lv, zeilen.Take(2).Concat(
                   {"A", "B"}.SelectMany(Function(i) zeilen.Skip(2).Take(2).Select(Function(z) If(z.StartsWith("21"), z.Substring(0, 10) & i & z.Substring(11), z)))).Concat(
                   zeilen.Skip(5).Take(2).Select(Function(z) If(z.StartsWith("21"), z.Substring(0, 10) & "C" & z.Substring(11), z))).Concat({zeilen.Last}))
               NeuesProjektOhneRL(lv, "Index")
               ' The last position by number lies on the first sheet, the others on the fifth.
               Tippe("F4", "1.2.20.C", "F8", "1")
               For i As Integer = 1 To 4
                   Klick("neuesblatt")
               Next
               Tippe("D4", "1.2.10.A", "E4", "1.2.10.B", "D8", "2", "E8", "3")
               Exportiere(ordner, "X31lang", "Index.x31", Sub(f) f.cbxKommentare.Checked = True)
               Assert.StartsWith("Der X31-Export ist abgeschlossen!", Meldungen.Single())
               Dim posten As IEnumerable(Of XElement) = XDocument.Load(Path.Combine(ordner, "Index.x31")).Descendants(G + "Item")
               Assert.Equal({"A", "B", "C"}, posten.Select(Function(p) p.Attribute("RNoIndex")?.Value))
               Assert.Equal(3, posten.Select(Function(p) p.Attribute("ID").Value).Distinct().Count())
           End Sub)
    End Sub

    <Fact>
    Public Sub FormelnUndKommentareAlsDA11Text()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Formeln")
               Tippe("D4", "1.2.10.", "A8", "1.01", "D8", "=2^2*1,5", "D9", "=D8+1", "D10", "=1,111+2,222+3,333+4,444+5,555+6,666+7,777")
               CType(App.ActiveSheet, Excel.Worksheet).Range("D10").Select()
               Antworte(Of frmNutzerEingabe)(Sub(f)
                                                 f.TextBox1.Text = "hinter der Tür"
                                                 f.Button1.PerformClick()
                                             End Sub)
               Klick("kommentarEinfuegen")
               Dim verweis As String = "Aufmaß 1, Blatt 1, Zelle D9: Die Formel =D8+1 hat kein gültiges Format. Es wurde nur das Ergebnis übernommen."
               ' A reference gives the result, as does a formula of 38 or more characters; a
               ' comment follows its quantity as a line of its own.
               Dim fehler As New List(Of String)
               Assert.Equal({"00        23.0032009                                                   1122PPPPI",
                             "11 1 2  10   1.01            912**2*1,5=                             0001A0",
                             "11 1 2  10                   917,00=                                 0001A1",
                             "11 1 2  10                   9131,11=                                0001A2",
                             "11 1 2  10  *hinter der Tür                                          0001A3",
                             "99"}, Ohne80(Exportiere(ordner, "da11lang", "Formeln.d11", fehler:=fehler)))
               Assert.Equal({verweis, "Blatt 0001, Position  1 2  10 , Formel: 1,111+2,222+3,333+4,444+5,555+6,666+7,777: Die Formel ist zu lang für den Export. Es wurde nur das Ergebnis übernommen."}, fehler)
               ' DA11S goes on in the next line instead.
               fehler.Clear()
               Assert.Equal({"1S01020010                   911,111+2,222+3,333+4,444+5,555+6,666+  0001C0",
                             "1S01020010                   917,777=                                0001C0"},
                            Ohne80(Exportiere(ordner, "da11siemens", "Formeln.d1S", fehler:=fehler)).Skip(3).Take(2))
               Assert.Equal({verweis}, fehler)
               ' X31 writes the result and tells of each formula once.
               fehler.Clear()
               Exportiere(ordner, "X31lang", "Formeln.x31", fehler:=fehler)
               Assert.Equal(2, fehler.Count)
               Assert.Contains("9131,11= 0001A2 @", Posten(XDocument.Load(Path.Combine(ordner, "Formeln.x31"))).Single())
           End Sub)
    End Sub

#End Region
End Class
