Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>J34 evaluations over a project's Aufmaße and J35 the site measurement form.</summary>
Public Class AuswertungTests
    Inherits Umgebung

    ''' <summary>
    ''' A project with two Aufmaße typed as a user types them. Aufmaß 1, sheet 1: 1.2.10 (D) and
    ''' 1.2.20 (E), room 1.01: 3 and 1, room 1.02: 4,5; sheet 2: 1.2.10, room 1.01: 2. Aufmaß 2,
    ''' sheet 3: 1.2.10, room 1.02: 10; sheet 4: 1.2.20, room 1.02: 0,5. So 1.2.10 (12,5 m at 3,20)
    ''' totals 19,5 m (62,40), 1.2.20 (1 psch at 0) 1,5. Aufmaß 1 is closed with saving, so it is
    ''' read as a closed Aufmaß; Aufmaß 2 stays open and active.
    ''' </summary>
    Private Shared Function ZweiAufmaße(ByVal name As String) As String
        ' Creating the project leaves its first Aufmaß as the active workbook, so the reference is
        ' taken at once; every later Klick that opens or creates a workbook changes which one is
        ' active.
        Dim ordner As String = NeuesProjekt(name)
        Dim aufmaß1 As Excel.Workbook = App.ActiveWorkbook
        ' Arguments come in pairs of cell address and typed text: D4 and E4 take the position
        ' numbers, column A the room numbers, and D or E the quantity under that position.
        ' Quantities are typed with a decimal comma, as a German user enters them.
        Tippe(aufmaß1.Sheets(1), "D4", "1.2.10.", "E4", "1.2.20.", "A8", "1.01", "D8", "3", "E8", "1", "A9", "1.02", "D9", "4,5")
        ' The new sheet lands in the active workbook as its second sheet, which is why the next
        ' call addresses Sheets(2).
        Klick("neuesblatt")
        Tippe(aufmaß1.Sheets(2), "D4", "1.2.10.", "A8", "1.01", "D8", "2")
        ' After this click the new Aufmaß is the active workbook; it is captured on the next line
        ' before anything else can change that.
        Klick("neuesaufmass")
        Dim aufmaß2 As Excel.Workbook = App.ActiveWorkbook
        ' Sheet 1 of the second Aufmaß counts as sheet 3 of the project, which the sheet-based
        ' evaluations below rely on.
        Tippe(aufmaß2.Sheets(1), "D4", "1.2.10.", "A8", "1.02", "D8", "10")
        Klick("neuesblatt")
        Tippe(aufmaß2.Sheets(2), "D4", "1.2.20.", "A8", "1.02", "D8", "0,5")
        ' Close acts on a given workbook, but the save prompt belongs to the Aufmaß being closed,
        ' so it is made active first.
        aufmaß1.Activate()
        ' The Yes answer must be queued before Close, because the save prompt appears while Close
        ' runs; without it the close would wait for input.
        Quittiere(DialogResult.Yes)
        aufmaß1.Close()
        ' Ribbon commands act on the active workbook, so every caller starts with the open second
        ' Aufmaß active.
        aufmaß2.Activate()
        ' The save prompt was recorded as a message; clearing it lets the callers assert on
        ' Meldungen as if setup had shown nothing.
        Meldungen.Clear()
        Return ordner
    End Function

    ''' <summary>
    ''' Reads the arguments two at a time, so an odd count makes zellen(i + 1) run past the end of
    ''' the array.
    ''' </summary>
    Private Shared Sub Tippe(ByVal ws As Excel.Worksheet, ByVal ParamArray zellen As String())
        For i As Integer = 0 To zellen.Length - 1 Step 2
            CType(ws.Range(zellen(i)), Excel.Range).TypeIn(zellen(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' Marks the Aufmaße (numbers from 1; all when none are given) and checks only this type, as a
    ''' user does in frmAuswertung. A type the form does not offer cancels the dialog.
    ''' </summary>
    Private Shared Function Wähle(ByVal f As frmAuswertung, ByVal art As String, ByVal aufmaße As Integer()) As Boolean
        ' Row index is zero-based, so Aufmaß number n is matched against Index + 1; for example,
        ' {2} selects only the second row, and an empty array selects every row.
        For Each zeile As DataGridViewRow In f.dgvTabelle.Rows
            zeile.Selected = aufmaße.Length = 0 OrElse aufmaße.Contains(zeile.Index + 1)
        Next
        ' Exact text comparison, so at most the one item equal to art ends up checked; an empty or
        ' unknown type leaves nothing checked.
        For i As Integer = 0 To f.lbxArt.Items.Count - 1
            f.lbxArt.SetItemChecked(i, CStr(f.lbxArt.Items(i)) = art)
        Next
        If f.lbxArt.CheckedItems.Count = 0 Then f.btn2.PerformClick()
        ' Callers use this result to decide whether OK may still be pressed; after the cancel it
        ' is False.
        Return f.lbxArt.CheckedItems.Count > 0
    End Function

    ''' <summary>J34 from the ribbon with one type; the sheet of the new workbook.</summary>
    Private Shared Function Auswerten(ByVal art As String, ByVal ParamArray aufmaße As Integer()) As Excel.Worksheet
        ' The handler is registered before the click that opens the form, so it runs once the form
        ' is shown and decides whether the evaluation starts.
        Antworte(Of frmAuswertung)(Sub(f)
                                       If Wähle(f, art, aufmaße) Then f.btnOK.PerformClick()
                                   End Sub)
        ' Ergebnis reads the active workbook, so this relies on the evaluation leaving its new
        ' workbook active.
        Klick("auswertung")
        Return Ergebnis()
    End Function

    Private Shared Function Ergebnis() As Excel.Worksheet
        ' Looks up the sheet by name; if the evaluation created no such sheet, the lookup throws
        ' instead of returning Nothing.
        Return CType(App.ActiveWorkbook.Sheets("Auswertung 1"), Excel.Worksheet)
    End Function

    ''' <summary>Marks the entries matching the pattern in a selection panel and takes them over, as a user does.</summary>
    Private Shared Sub Übernimm(ByVal panel As AuswahlPanel, ByVal muster As String)
        ' The order matters: the filter narrows the panel's list, and the selection then takes
        ' over only what the filter left.
        panel.txtFilter.Text = muster
        panel.btnFiltern.PerformClick()
        panel.btnAuswählen.PerformClick()
    End Sub

    Private Shared Function Wert(ByVal ws As Excel.Worksheet, ByVal zelle As String) As Double
        ' Rounding to six places removes binary noise from products such as 12,5 × 3,20, so an
        ' exact comparison with 40 holds. An empty cell converts to 0 here, which is why checks
        ' for emptiness read Value directly.
        Return Math.Round(CDbl(ws.Range(zelle).Value), 6)
    End Function

    Private Shared Function Text(ByVal ws As Excel.Worksheet, ByVal zelle As String) As String
        ' CStr formats numbers in the current culture, so the expected strings such as "4,5" and
        ' "19,5" assume a culture with a decimal comma.
        Return CStr(ws.Range(zelle).Value)
    End Function

    ''' <summary>A feature switch as a user sets it in the registry; the settings are read anew as at the next start.</summary>
    Private Shared Sub Einstellung(ByVal name As String, ByVal an As Boolean)
        ' Stores the flag as "True" or "False" under the application's settings section in the
        ' per-user VB registry area.
        SaveSetting("Aufmassmodul2", "Einstellungen", name, an.ToString)
        ' Clears the private shared Instance field through reflection, so the next access to
        ' Benutzereinstellungen reads the registry again; without this the cached settings would
        ' ignore the change. If the field is renamed, GetField returns Nothing and this line
        ' throws.
        GetType(Benutzereinstellungen).GetField("Instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub NachPositionenSummiertBeideAufmaßeUndSchließtDasGeschlosseneWieder()
        Im(Sub()
               ZweiAufmaße("AwPositionen")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen")
               ' No message at all means the closed first Aufmaß was found in the project folder
               ' without asking.
               Assert.Empty(Meldungen)
               Assert.Equal("1.2.10.", Text(ws, "A5"))
               ' 3 + 4,5 + 2 from the first Aufmaß plus 10 from the second gives 19,5, against the
               ' 12,5 in E5.
               Assert.Equal(19.5, Wert(ws, "D5"))
               Assert.Equal(12.5, Wert(ws, "E5"))
               ' 19,5 × 3,20 = 62,40; position 1.2.20 adds 1,5 × 0, so the total in G7 is also
               ' 62,4.
               Assert.Equal(62.4, Wert(ws, "G5"))
               Assert.Equal("1.2.20.", Text(ws, "A6"))
               Assert.Equal(1.5, Wert(ws, "D6"))
               Assert.Equal(62.4, Wert(ws, "G7"))
               ' The first Aufmaß was opened only to be read; it must not still be open after the
               ' evaluation.
               Assert.DoesNotContain("AwPositionen_Aufmaß1.xls", App.Workbooks.Cast(Of Excel.Workbook).Select(Function(w) w.Name))
           End Sub)
    End Sub

    <Fact>
    Public Sub MitMengenmehrungUndMinderungZähltAuchDieMinderung()
        Im(Sub()
               ZweiAufmaße("AwMinderung")
               ' Aufmaß 1 alone: 1.2.10 has 9,5 of 12,5 m, so 3 m at 3,20 less.
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen (mit Mengenmehrung und -minderung)", 1)
               ' Only the first Aufmaß is marked: F5 holds the LV amount 12,5 × 3,20 = 40, H5 the
               ' measured 9,5 × 3,20 = 30,4, and I5 their difference 30,4 − 40 = −9,6.
               Assert.Equal(40, Wert(ws, "F5"))
               Assert.Equal(30.4, Wert(ws, "H5"))
               Assert.Equal(-9.6, Wert(ws, "I5"))
               ' The 1.2.20 difference is 1 × 0 − 1 × 0 = 0; the cell stays empty rather than
               ' showing 0.
               Assert.Null(ws.Range("I6").Value)
               Assert.Equal(-9.6, Wert(ws, "I7"))
               Assert.Equal("Summe Mengenmehrung/-minderung:", Text(ws, "A7"))
               Assert.Equal("GPMehrung/Minderung", Text(ws, "I4"))
               ' Formatted as the class with Mehrung formats it: the grey column, the bold framed sum.
               Assert.Equal(CDbl(RGB(210, 210, 210)), CDbl(ws.Range("I5").Interior.Color))
               Assert.True(CBool(ws.Range("I7").Font.Bold))
               ' The sum label is merged across A to H, so the sum itself stands alone in the
               ' difference column I.
               Assert.Equal("$A$7:$H$7", ws.Range("A7").MergeArea.Address)
           End Sub)
    End Sub

    <Fact>
    Public Sub MitMengenmehrungNurBeiDerEinstellung()
        ' The setting lives in the registry and outlasts this run, so Finally turns it off again
        ' even when an assertion fails; otherwise the list of offered types would differ in other
        ' tests.
        Try
            Einstellung("Mengenmehrung", True)
            Im(Sub()
                   ZweiAufmaße("AwMehrung")
                   Dim aufmaß2 As Excel.Workbook = App.ActiveWorkbook
                   Dim ws As Excel.Worksheet = Auswerten("nach Positionen (mit Mengenmehrung)")
                   ' Both Aufmaße together: 62,4 measured against the LV amount of 40 gives the
                   ' increase 22,4 in I5, and the same amount as the sum in I7.
                   Assert.Equal(62.4, Wert(ws, "H5"))
                   Assert.Equal(22.4, Wert(ws, "I5"))
                   Assert.Equal(22.4, Wert(ws, "I7"))
                   Assert.Equal("Summe Massenmehrung:", Text(ws, "A7"))
                   ' Aufmaß 1 alone stays below the LV: no increase.
                   aufmaß2.Activate()
                   ws = Auswerten("nach Positionen (mit Mengenmehrung)", 1)
                   ' 30,4 stays below 40, so no increase is written; Wert would read an empty I7
                   ' as 0 too, so the check on I7 holds whether the sum is 0 or empty.
                   Assert.Null(ws.Range("I5").Value)
                   Assert.Equal(0, Wert(ws, "I7"))
               End Sub)
        Finally
            Einstellung("Mengenmehrung", False)
        End Try
    End Sub

    <Fact>
    Public Sub EinzelpositionenNurBeiDerEinstellung()
        Try
            Einstellung("EinzelpositionenAuswertung", True)
            Im(Sub()
                   ZweiAufmaße("AwEinzeln")
                   Dim ws As Excel.Worksheet = Auswerten("nach Positionen, Räumen und Aufmaßen (Einzelblätter)")
                   ' One row per position, room and Aufmaß; a column per Aufmaß.
                   Assert.Equal({"1.2.10.", "1.01", "5"}, {Text(ws, "A3"), Text(ws, "D3"), Text(ws, "E3")})
                   Assert.Equal({"1.02", "4,5"}, {Text(ws, "D4"), Text(ws, "E4")})
                   Assert.Equal({"1.02", "10"}, {Text(ws, "D5"), Text(ws, "F5")})
                   ' These match 1.2.10 per Aufmaß: 5 + 4,5 = 9,5 for the first and 10 for the
                   ' second.
                   Assert.Equal(9.5, Wert(ws, "E47"))
                   Assert.Equal(10, Wert(ws, "F47"))
               End Sub)
        Finally
            Einstellung("EinzelpositionenAuswertung", False)
        End Try
    End Sub

    <Fact>
    Public Sub OhneEinstellungenFehlenIhreArten()
        Im(Sub()
               ZweiAufmaße("AwArten")
               Dim arten As List(Of String) = Nothing
               Antworte(Of frmAuswertung)(Sub(f)
                                              ' Only reads the offered types and cancels, so no
                                              ' evaluation runs; 14 is the count with both feature
                                              ' switches off.
                                              arten = f.lbxArt.Items.Cast(Of String).ToList
                                              f.btn2.PerformClick()
                                          End Sub)
               Klick("auswertung")
               Assert.Equal(14, arten.Count)
               Assert.Contains("nach Positionen (mit Mengenmehrung und -minderung)", arten)
               Assert.DoesNotContain("nach Positionen (mit Mengenmehrung)", arten)
               Assert.DoesNotContain("nach Positionen, Räumen und Aufmaßen (Einzelblätter)", arten)
           End Sub)
    End Sub

    <Fact>
    Public Sub FürDieRechnung()
        Im(Sub()
               ZweiAufmaße("AwRechnung")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen (Rechnungslegung)")
               Assert.Equal(19.5, Wert(ws, "D5"))
               ' Amount 19,5 × 3,20 = 62,4; 1.2.20 adds nothing at price 0, so the sum in F7 is
               ' the same.
               Assert.Equal(62.4, Wert(ws, "F5"))
               Assert.Equal(1.5, Wert(ws, "D6"))
               Assert.Equal(62.4, Wert(ws, "F7"))
           End Sub)
    End Sub

    <Fact>
    Public Sub Mengenkontrolle()
        Im(Sub()
               ZweiAufmaße("AwKontrolle")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen (Mengenkontrolle)")
               ' Measured against LV quantities: 19,5 against 12,5 for 1.2.10, and 1,5 against 1
               ' for 1.2.20.
               Assert.Equal({19.5, 12.5, 1.5, 1}, {Wert(ws, "D5"), Wert(ws, "E5"), Wert(ws, "D6"), Wert(ws, "E6")})
           End Sub)
    End Sub

    <Fact>
    Public Sub MitEinzelmassen()
        Im(Sub()
               ZweiAufmaße("AwMasskette")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen (mit Einzelmassen)")
               Assert.Equal("1.2.10.", Text(ws, "A4"))
               ' Sheet 1 holds 1.2.10 in two rooms, 3 and 4,5, shown as a chain that gives 7,5;
               ' sheet 2's 2 then brings the first Aufmaß to 9,5.
               Assert.Equal({"Bl. 1:", "3,00 + 4,50=", "7,5"}, {Text(ws, "B5"), Text(ws, "C5"), Text(ws, "D5")})
               Assert.Equal({"Summe Aufmaß 1", "9,5"}, {Text(ws, "C7"), Text(ws, "D7")})
               Assert.Equal({"Bl. 3:", "10"}, {Text(ws, "B8"), Text(ws, "D8")})
               Assert.Equal({"Gesamtsumme", "19,5"}, {Text(ws, "C10"), Text(ws, "D10")})
               Assert.Equal({"Bl. 4:", "0,5"}, {Text(ws, "B15"), Text(ws, "D15")})
               ' 1.2.20 collects 1 from sheet 1 and 0,5 from sheet 4, giving 1,5.
               Assert.Equal(1.5, Wert(ws, "D17"))
               ' The last total, below the rows inserted above the headings, is formatted too.
               Assert.True(CBool(ws.Range("D17").Font.Bold))
           End Sub)
    End Sub

    <Fact>
    Public Sub NachPositionenUndAufmaßen()
        Im(Sub()
               ZweiAufmaße("AwPosAufmaße")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen und Aufmaßen")
               Assert.Equal({"Gesamtaufmaß", "Aufmaß 1", "Aufmaß 2"}, {Text(ws, "G3"), Text(ws, "I3"), Text(ws, "K3")})
               ' Quantity and amount side by side per column group: all 19,5 and 62,4, Aufmaß 1
               ' 9,5 and 30,4, Aufmaß 2 10 and 10 × 3,20 = 32.
               Assert.Equal({19.5, 62.4, 9.5, 30.4, 10, 32}, {Wert(ws, "G5"), Wert(ws, "H5"), Wert(ws, "I5"), Wert(ws, "J5"), Wert(ws, "K5"), Wert(ws, "L5")})
               Assert.Equal({1.5, 1, 0.5}, {Wert(ws, "G6"), Wert(ws, "I6"), Wert(ws, "K6")})
               ' Amount sums per group: 30,4 + 32 = 62,4.
               Assert.Equal(62.4, Wert(ws, "H7"))
               Assert.Equal(30.4, Wert(ws, "J7"))
               Assert.Equal(32, Wert(ws, "L7"))
           End Sub)
    End Sub

    <Fact>
    Public Sub NachKostengruppen()
        Im(Sub()
               ZweiAufmaße("AwKosten")
               Dim ws As Excel.Worksheet = Auswerten("nach Kostengruppen")
               ' The groups 1 and 1.2 above their positions, LV against measured totals.
               Assert.Equal({"1", "1.2", "1.2.10.", "1.2.20."}, {Text(ws, "A2"), Text(ws, "A3"), Text(ws, "A4"), Text(ws, "A5")})
               ' Only 1.2.10 carries a price, so group 1, group 1.2 and the position all show the
               ' same LV amount of 40 against the measured 62,4.
               Assert.Equal({40, 62.4, 40, 62.4, 40, 62.4}, {Wert(ws, "C2"), Wert(ws, "D2"), Wert(ws, "C3"), Wert(ws, "D3"), Wert(ws, "C4"), Wert(ws, "D4")})
           End Sub)
    End Sub

    <Fact>
    Public Sub NachAufmaßenUndPositionen()
        Im(Sub()
               ZweiAufmaße("AwAufmaßePos")
               Dim ws As Excel.Worksheet = Auswerten("nach Aufmaßen und Positionen")
               Assert.Equal({"1.2.10.", "1.2.20."}, {Text(ws, "B1"), Text(ws, "C1")})
               ' Positions run across the columns and Aufmaße down the rows: the first Aufmaß has
               ' 9,5 and 1, the second 10 and 0,5.
               Assert.Equal({9.5, 1, 10, 0.5}, {Wert(ws, "B4"), Wert(ws, "C4"), Wert(ws, "B5"), Wert(ws, "C5")})
               Assert.Equal({19.5, 1.5}, {Wert(ws, "B30"), Wert(ws, "C30")})
               Assert.Equal(62.4, Wert(ws, "M33"))
           End Sub)
    End Sub

    <Fact>
    Public Sub NachRäumenUndPositionen()
        Im(Sub()
               ZweiAufmaße("AwRäumePos")
               Dim ws As Excel.Worksheet = Auswerten("nach Räumen und Positionen")
               Assert.Equal({"1.01", "1.02"}, {Text(ws, "A4"), Text(ws, "A5")})
               ' Room 1.01 holds 3 + 2 = 5 of 1.2.10 and 1 of 1.2.20; room 1.02 holds 4,5 + 10 =
               ' 14,5 and 0,5.
               Assert.Equal({5, 1, 14.5, 0.5}, {Wert(ws, "B4"), Wert(ws, "C4"), Wert(ws, "B5"), Wert(ws, "C5")})
               Assert.Equal(19.5, Wert(ws, "B30"))
           End Sub)
    End Sub

    <Fact>
    Public Sub EinLeeresBlattBleibtNachDerAuswertungGeschützt()
        Im(Sub()
               NeuesProjekt("AwLeeresBlatt")
               Dim aufmaß As Excel.Workbook = App.ActiveWorkbook
               ' A single quantity on sheet 1; the sheet added next stays without entries.
               Tippe(aufmaß.Sheets(1), "D4", "1.2.10.", "A8", "1.01", "D8", "3")
               Klick("neuesblatt")
               Dim ws As Excel.Worksheet = Auswerten("nach Räumen und Positionen")
               Assert.Equal(3, Wert(ws, "B4"))
               ' The empty second sheet must still have its contents protected after the
               ' evaluation has read the workbook.
               Assert.True(CType(aufmaß.Sheets(2), Excel.Worksheet).ProtectContents)
           End Sub)
    End Sub

    <Fact>
    Public Sub NachRäumenKompakt()
        Im(Sub()
               ZweiAufmaße("AwRäumeKompakt")
               Dim ws As Excel.Worksheet = Auswerten("nach Räumen und Positionen (kompakt)")
               ' Room sum 5 × 3,20 + 1 × 0 = 16.
               Assert.Equal({"1.01", "Summe Raum", "16"}, {Text(ws, "A5"), Text(ws, "B5"), Text(ws, "G5")})
               Assert.Equal(5, Wert(ws, "E6"))
               ' Room 1.02: 14,5 × 3,20 + 0,5 × 0 = 46,4; both rooms together give 62,4 in G11.
               Assert.Equal({"1.02", "46,4"}, {Text(ws, "A8"), Text(ws, "G8")})
               Assert.Equal(14.5, Wert(ws, "E9"))
               Assert.Equal(62.4, Wert(ws, "G11"))
           End Sub)
    End Sub

    <Fact>
    Public Sub NachPositionenUndBlättern()
        Im(Sub()
               ZweiAufmaße("AwPosBlätter")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen und Blättern")
               Assert.Equal({"1", "2", "3", "4"}, {Text(ws, "D4"), Text(ws, "E4"), Text(ws, "F4"), Text(ws, "G4")})
               ' One column per project sheet: 1.2.10 has 3 + 4,5 = 7,5 on sheet 1, 2 on sheet 2
               ' and 10 on sheet 3; column M totals each row.
               Assert.Equal({7.5, 2, 10}, {Wert(ws, "D5"), Wert(ws, "E5"), Wert(ws, "F5")})
               Assert.Equal({1, 0.5}, {Wert(ws, "D6"), Wert(ws, "G6")})
               Assert.Equal({19.5, 1.5}, {Wert(ws, "M5"), Wert(ws, "M6")})
           End Sub)
    End Sub

    <Fact>
    Public Sub NachPositionenRäumenUndBlättern()
        Im(Sub()
               ZweiAufmaße("AwPosRäumeBlätter")
               Dim ws As Excel.Worksheet = Auswerten("nach Positionen, Räumen und Blättern")
               Assert.Equal({"Aufmaß 1", "Blatt 2", "Aufmaß 2", "Blatt 4"}, {Text(ws, "E3"), Text(ws, "E4"), Text(ws, "G3"), Text(ws, "G4")})
               ' Row 5 is 1.2.10 in room 1.01: 3 in sheet 1's column D and 2 in sheet 2's column
               ' E, with the total 5 in M.
               Assert.Equal({"1.2.10.", "1.01", "3", "2", "5"}, {Text(ws, "A5"), Text(ws, "C5"), Text(ws, "D5"), Text(ws, "E5"), Text(ws, "M5")})
               ' Room 1.02: 4,5 on sheet 1 and 10 on sheet 3 (column F), total 14,5.
               Assert.Equal({"1.02", "4,5", "10", "14,5"}, {Text(ws, "C6"), Text(ws, "D6"), Text(ws, "F6"), Text(ws, "M6")})
               Assert.Equal({"1.2.20.", "1.02", "0,5"}, {Text(ws, "A8"), Text(ws, "C8"), Text(ws, "G8")})
           End Sub)
    End Sub

    <Fact>
    Public Sub NachBlätternKompakt()
        Im(Sub()
               ZweiAufmaße("AwBlätterKompakt")
               Dim ws As Excel.Worksheet = Auswerten("nach Blättern und Positionen (kompakt)")
               ' Sheet 1's sum: 7,5 × 3,20 + 1 × 0 = 24.
               Assert.Equal({"1", "Summe Blatt", "24"}, {Text(ws, "A5"), Text(ws, "B5"), Text(ws, "G5")})
               Assert.Equal({7.5, 1}, {Wert(ws, "E6"), Wert(ws, "E7")})
               ' Sheet 2: 2 × 3,20 = 6,4; sheet 3: 10 × 3,20 = 32; sheet 4: 0,5 × 0 = 0. Together
               ' with 24 this gives 62,4 in G14.
               Assert.Equal({6.4, 32, 0}, {Wert(ws, "G8"), Wert(ws, "G10"), Wert(ws, "G12")})
               Assert.Equal(62.4, Wert(ws, "G14"))
           End Sub)
    End Sub

    <Fact>
    Public Sub NachVerwendungDerPositionen()
        Im(Sub()
               ZweiAufmaße("AwVorkommen")
               Dim ws As Excel.Worksheet = Auswerten("nach Verwendung der Positionen")
               ' Aufmaß/sheet where each position occurs.
               Assert.Equal({"1.2.10.", "1/1", "1/2", "2/3"}, {Text(ws, "A2"), Text(ws, "C2"), Text(ws, "D2"), Text(ws, "E2")})
               Assert.Equal({"1.2.20.", "1/1", "2/4"}, {Text(ws, "A3"), Text(ws, "C3"), Text(ws, "D3")})
           End Sub)
    End Sub

    <Fact>
    Public Sub DasFormularVerlangtArtPositionenRäumeUndDaten()
        Im(Sub()
               ZweiAufmaße("AwPrüfung")
               Dim aufmaß2 As Excel.Workbook = App.ActiveWorkbook
               ' No type, then filters without entries. (Under Mono the dialog then closes as
               ' cancelled although the handler resets DialogResult; elsewhere it stays and is closed.)
               Dim fehlerhaft As Action(Of frmAuswertung) = Sub(f)
                                                               f.btnOK.PerformClick()
                                                               ' If OK's handler rejects the input and resets
                                                               ' DialogResult, the form would stay open and Klick
                                                               ' would not return, so it is closed here.
                                                               If f.DialogResult = DialogResult.None Then f.Close()
                                                           End Sub
               Antworte(Of frmAuswertung)(Sub(f)
                                              ' An empty type checks nothing, so OK meets a form
                                              ' without a type and reports the first message.
                                              Wähle(f, "", {})
                                              fehlerhaft(f)
                                          End Sub)
               ' One OK answer is queued for each message the form shows, before the click that
               ' opens the form.
               Quittiere(DialogResult.OK)
               Klick("auswertung")
               Antworte(Of frmAuswertung)(Sub(f)
                                              Wähle(f, "nach Positionen", {})
                                              ' Both selection checkboxes are on but nothing was
                                              ' taken over in the panels, so OK reports a missing
                                              ' position and a missing room, one answer each.
                                              f.cbxPositionenWählen.Checked = True
                                              f.cbxRäumeWählen.Checked = True
                                              fehlerhaft(f)
                                          End Sub)
               Quittiere(DialogResult.OK)
               Quittiere(DialogResult.OK)
               Klick("auswertung")
               ' No Aufmaß marked: nothing to evaluate.
               Antworte(Of frmAuswertung)(Sub(f)
                                              f.cbxPositionenWählen.Checked = False
                                              f.cbxRäumeWählen.Checked = False
                                              ' With both checkboxes off, only the empty row
                                              ' selection remains, so the evaluation finds no
                                              ' data.
                                              f.dgvTabelle.ClearSelection()
                                              f.btnOK.PerformClick()
                                          End Sub)
               Quittiere(DialogResult.OK)
               Klick("auswertung")
               Assert.Equal({"Bitte wählen Sie mindestens eine Auswerteart aus!",
                             "Bitte wählen Sie mindestens eine Position zum Auswerten aus!",
                             "Bitte wählen Sie mindestens einen Raum zum Auswerten aus!",
                             "Es wurden keine Daten zum Auswerten gefunden!"}, Meldungen)
               ' No evaluation workbook was created, so the Aufmaß is still the active workbook.
               Assert.Same(aufmaß2, App.ActiveWorkbook)
           End Sub)
    End Sub

    <Fact>
    Public Sub RaumUndPositionsauswahlMitUndOderOder()
        Im(Sub()
               ZweiAufmaße("AwFilter")
               Dim aufmaß2 As Excel.Workbook = App.ActiveWorkbook
               Antworte(Of frmAuswertung)(Sub(f)
                                              Wähle(f, "nach Räumen und Positionen (kompakt)", {})
                                              f.cbxRäumeWählen.Checked = True
                                              f.cbxPositionenWählen.Checked = True
                                              Übernimm(f.Controls.OfType(Of RaumAuswahlPanel).Single, "1.01")
                                              Übernimm(f.Controls.OfType(Of PositionsAuswahlPanel).Single, "1.2.1*")
                                              f.rbtAND.Checked = True
                                              f.btnOK.PerformClick()
                                          End Sub)
               Klick("auswertung")
               ' UND: 1.2.10 in room 1.01 only.
               Dim ws As Excel.Worksheet = Ergebnis()
               Assert.Equal({"1.01", "1.2.10.", "5", "Gesamtsumme"}, {Text(ws, "A5"), Text(ws, "B6"), Text(ws, "E6"), Text(ws, "E7")})
               ' AND keeps only 1.2.10 in room 1.01: 5 × 3,20 = 16.
               Assert.Equal(16, Wert(ws, "G7"))
               ' ODER: everything in room 1.01 and 1.2.10 in every room.
               aufmaß2.Activate()
               Antworte(Of frmAuswertung)(Sub(f)
                                              Wähle(f, "nach Räumen und Positionen (kompakt)", {})
                                              ' This dialog sets only the OR button, so the
                                              ' expected rows depend on the room and position
                                              ' choices from the first dialog still being in
                                              ' effect.
                                              f.rbtOR.Checked = True
                                              f.btnOK.PerformClick()
                                          End Sub)
               Klick("auswertung")
               ws = Ergebnis()
               Assert.Equal({"1.01", "5", "1"}, {Text(ws, "A5"), Text(ws, "E6"), Text(ws, "E7")})
               Assert.Equal({"1.02", "1.2.10.", "14,5"}, {Text(ws, "A8"), Text(ws, "B9"), Text(ws, "E9")})
               ' OR keeps everything in 1.01 (16) plus 1.2.10 in 1.02 (14,5 × 3,20 = 46,4), giving
               ' 62,4.
               Assert.Equal(62.4, Wert(ws, "G10"))
           End Sub)
    End Sub

    <Fact>
    Public Sub NichtVerwendeteRäumeWennNichtAusgeblendet()
        Im(Sub()
               ZweiAufmaße("AwLeer")
               ' Aufmaß 2 alone leaves room 1.01 empty.
               Antworte(Of frmAuswertung)(Sub(f)
                                              Wähle(f, "nach Räumen und Positionen (kompakt)", {2})
                                              ' With hiding off, room 1.01 is still listed even
                                              ' though the second Aufmaß has no quantities in it.
                                              f.cbxRaumAusblenden.Checked = False
                                              f.btnOK.PerformClick()
                                          End Sub)
               Klick("auswertung")
               Dim ws As Excel.Worksheet = Ergebnis()
               Assert.Equal("1.01", Text(ws, "A5"))
           End Sub)
    End Sub

    <Fact>
    Public Sub EinFehlendesGeschlossenesAufmaßWirdErfragt()
        Im(Sub()
               Dim ordner As String = ZweiAufmaße("AwFehlt")
               Dim woanders As String = Path.Combine(NeuerOrdner(), "Kopie.xls")
               ' Moving the file makes the closed first Aufmaß unfindable at its stored path.
               File.Move(Path.Combine(ordner, "AwFehlt_Aufmaß1.xls"), woanders)
               Antworte(Of frmAuswertung)(Sub(f)
                                              If Wähle(f, "nach Positionen", {}) Then f.btnOK.PerformClick()
                                          End Sub)
               ' The OK answers the not-found message, and the path answers the file prompt that
               ' follows; both are queued before the click.
               Quittiere(DialogResult.OK)
               Antworte(woanders)
               Klick("auswertung")
               Assert.Contains("AwFehlt_Aufmaß1.xls für Aufmaß Nummer 1 konnte nicht gefunden werden", Meldungen.Single)
               ' With the file found at its new place, the evaluation still covers both Aufmaße:
               ' 19,5.
               Assert.Equal(19.5, Wert(Ergebnis(), "D5"))
           End Sub)
    End Sub

    <Fact>
    Public Sub JedeArtInEigenerOderAlleInEinerArbeitsmappe()
        Im(Sub()
               ZweiAufmaße("AwMappen")
               Dim aufmaß2 As Excel.Workbook = App.ActiveWorkbook
               Dim vorher As Integer = App.Workbooks.Count
               Antworte(Of frmAuswertung)(Sub(f)
                                              Wähle(f, "nach Positionen", {})
                                              f.lbxArt.SetItemChecked(f.lbxArt.Items.IndexOf("nach Kostengruppen"), True)
                                              f.cbxEineArbeitsmappe.Checked = False
                                              f.btnOK.PerformClick()
                                          End Sub)
               Klick("auswertung")
               ' Two types with separate workbooks add two workbooks; the second type's sheet is
               ' numbered 2.
               Assert.Equal(vorher + 2, App.Workbooks.Count)
               Assert.Equal("Auswertung 2", CType(App.ActiveWorkbook.Sheets(1), Excel.Worksheet).Name)
               aufmaß2.Activate()
               Antworte(Of frmAuswertung)(Sub(f)
                                              ' The types checked in the first dialog are still
                                              ' checked here, so only the one-workbook choice
                                              ' changes, giving one new workbook with both sheets.
                                              f.cbxEineArbeitsmappe.Checked = True
                                              f.btnOK.PerformClick()
                                          End Sub)
               Klick("auswertung")
               Assert.Equal(vorher + 3, App.Workbooks.Count)
               Assert.Equal({"Auswertung 1", "Auswertung 2"}, App.ActiveWorkbook.Sheets.Cast(Of Excel.Worksheet).Select(Function(b) b.Name))
           End Sub)
    End Sub

    <Fact>
    Public Sub AufmaßprotokollNachDemDA11Export()
        Im(Sub()
               Dim ordner As String = ZweiAufmaße("AwProtokoll")
               ' The answers are queued in the order the export asks for them: the form's button,
               ' the target file, a Yes, then the LV file.
               Antworte(Of frmDA11)(Sub(f) f.Button1.PerformClick())
               Antworte(Path.Combine(ordner, "Aufmaß2.d11"))
               Quittiere(DialogResult.Yes)
               Antworte(Datei("lv90.d81"))
               Klick("da11lang")
               ' The protocol is numbered after the exported Aufmaß, here the active second one.
               Dim ws As Excel.Worksheet = CType(App.ActiveWorkbook.Sheets("Aufmaßprotokoll Nr. 2"), Excel.Worksheet)
               ' Aufmaß 2: 1.2.10 with 10 in room 1.02, 1.2.20 with 0,5 in room 1.02.
               Assert.Equal({"1.2.10.", "1.02", "10"}, {Text(ws, "A6"), Text(ws, "C6"), Text(ws, "F6")})
               ' Each position is followed by its own sum line in C and F.
               Assert.Equal({"Summe 1.2.10.", "10"}, {Text(ws, "C7"), Text(ws, "F7")})
               Assert.Equal({"1.2.20.", "1.02", "0,5"}, {Text(ws, "A9"), Text(ws, "C9"), Text(ws, "F9")})
               Assert.Equal({"Summe 1.2.20.", "0,5"}, {Text(ws, "C10"), Text(ws, "F10")})
           End Sub)
    End Sub

    <Fact>
    Public Sub AufmaßprotokollEinesLeerenAufmaßes()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("AwProtokollLeer")
               Antworte(Of frmDA11)(Sub(f) f.Button1.PerformClick())
               Antworte(Path.Combine(ordner, "Aufmaß1.d11"))
               Quittiere(DialogResult.Yes)
               Antworte(Datei("lv90.d81"))
               Klick("da11lang")
               ' No quantities: the protocol has its head and the signature block only.
               Dim ws As Excel.Worksheet = CType(App.ActiveWorkbook.Sheets("Aufmaßprotokoll Nr. 1"), Excel.Worksheet)
               ' Only the header labels and the signature label are checked; A10 follows right
               ' after the heading rows because there are no position rows.
               Assert.Equal({"Projekt:", "OZ", "Aufgestellt:"}, {Text(ws, "A1"), Text(ws, "A3"), Text(ws, "A10")})
           End Sub)
    End Sub

    <Fact>
    Public Sub BaustellenaufmaßAusDerVorlage()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("BauAlle")
               Antworte(Of frmBaustellenaufmaß)(Sub(f)
                                                    ' All rooms are chosen, so the rooms come into
                                                    ' column A; the form's defaults leave nothing else
                                                    ' to set.
                                                    f.rbnAlleRäume.Checked = True
                                                    f.Button1.PerformClick()
                                                End Sub)
               Klick("baustellenaufmaß")
               Assert.Empty(Meldungen)
               Assert.True(File.Exists(Path.Combine(ordner, "Baustellenaufmaß.xls")))
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Assert.Equal("Baustellenaufmaß.xls", App.ActiveWorkbook.Name)
               ' The header carries the project name given to NeuesProjekt.
               Assert.Equal({"BauAlle", "B-4711", "Haus A"}, {Text(ws, "B1"), Text(ws, "F1"), Text(ws, "J1")})
               Assert.Equal({"1.2.10.", "Kabel NYM-J 3x1,5 verlegen", "1.2.20."}, {Text(ws, "D4"), Text(ws, "D5"), Text(ws, "E4")})
               Assert.Equal({"1.01", "Flur", "1.02", "Büro"}, {Text(ws, "A8"), Text(ws, "B8"), Text(ws, "A9"), Text(ws, "B9")})
               ' The form contains no quantities, only the positions and rooms to enter them
               ' under.
               Assert.Null(ws.Range("D8").Value)
               ' Excel opens no second workbook of the same name.
               App.ActiveWorkbook.Close(False)
           End Sub)
    End Sub

    <Fact>
    Public Sub VorhandenesBaustellenaufmaßBleibtBeiNein()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("BauNein")
               Dim aufmaß1 As Excel.Workbook = App.ActiveWorkbook
               ' The first run creates Baustellenaufmaß.xls with the form's defaults, so the
               ' second run meets an existing file.
               Antworte(Of frmBaustellenaufmaß)(Sub(f) f.Button1.PerformClick())
               Klick("baustellenaufmaß")
               ' Again, with one chosen position and no rooms: not overwritten, a new name.
               aufmaß1.Activate()
               Antworte(Of frmBaustellenaufmaß)(Sub(f)
                                                    f.rbnAusgewPos.Checked = True
                                                    ' Index 1 is the second position in the list,
                                                    ' 1.2.20., which then becomes the only position in
                                                    ' D4.
                                                    f.lbxPositionen.SetSelected(1, True)
                                                    f.Button1.PerformClick()
                                                End Sub)
               ' No keeps the existing file, so the form is saved under the next free name with
               ' the suffix _1.
               Quittiere(DialogResult.No)
               Klick("baustellenaufmaß")
               Assert.Contains("Baustellenaufmaß.xls existiert bereits. Soll sie überschrieben werden?", Meldungen.Single)
               Assert.True(File.Exists(Path.Combine(ordner, "Baustellenaufmaß_1.xls")))
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Assert.Equal("Baustellenaufmaß_1.xls", App.ActiveWorkbook.Name)
               Assert.Equal("1.2.20.", Text(ws, "D4"))
               ' Only one position was chosen, so E4 is empty; with no rooms chosen, A8 is empty
               ' too.
               Assert.Null(ws.Range("E4").Value)
               Assert.Null(ws.Range("A8").Value)
               App.ActiveWorkbook.Close(False)
               ' Both workbooks are closed so that no workbook of either name stays open
               ' afterwards.
               App.Workbooks("Baustellenaufmaß.xls").Close(False)
           End Sub)
    End Sub
End Class
