Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' J36/J37: a measurement workbook of "Aufmaßblatt" sheets written as an X31 file, and read back.
''' </summary>
Public Class X31BlattTests
    Inherits Umgebung
    Implements IDisposable

    ''' <summary>After each test its workbooks are closed unsaved, past the add-in.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SchließeAlleMappen()
    End Sub

    Private Shared ReadOnly G As XNamespace = "http://www.gaeb.de/GAEB_DA_XML/DA31/3.2"

    ''' <summary>
    ''' Two Aufmaßblatt sheets and a sheet of other name: component numbers in row 11, locations in
    ''' column C, quantities from row 14 in columns I onwards.
    ''' </summary>
    Private Shared Function Mappe(ByVal ordner As String) As Excel.Workbook
        Dim wb As Excel.Workbook = App.Workbooks.Add()
        Dim ws1 As Excel.Worksheet = wb.Sheets(1)
        ws1.Name = "Aufmaßblatt 1"
        Dim ws2 As Excel.Worksheet = wb.Sheets.Add(After:=ws1)
        ws2.Name = "Aufmaßblatt 2"
        Dim andere As Excel.Worksheet = wb.Sheets.Add(After:=ws2)
        andere.Name = "Notizen"
        andere.Cells(11, 9).Value = "9.9.99"
        andere.Cells(14, 9).Value = 7
        ws2.Cells(4, 4).Value = "Ebene 2"
        ws1.Cells(11, 9).Value = "1.2.10"
        ws1.Cells(11, 10).Value = "1.2.20"
        ws1.Cells(14, 3).Value = "1.01"
        ws1.Cells(14, 9).Value = 12.5
        ws1.Cells(15, 3).Value = "1.02"
        ws1.Cells(15, 9).Value = 3
        ws1.Cells(15, 10).Value = 2
        ws2.Cells(11, 9).Value = "1.2.10"
        ws2.Cells(14, 3).Value = "1.03"
        ws2.Cells(14, 9).Value = 4
        wb.SaveAs(Path.Combine(ordner, "Fremd.xls"))
        ws1.Activate()
        Return wb
    End Function

    ''' <summary>Per item (its full number): each takeoff as quantity@sheet@location.</summary>
    Private Shared Function Mengen(ByVal datei As String) As String
        Dim doc As XDocument = XDocument.Load(datei)
        Return String.Join(" | ", doc.Descendants(G + "Item").Select(
            Function(i) String.Join(".", i.AncestorsAndSelf().Where(Function(e) e.Attribute("RNoPart") IsNot Nothing).Reverse().Select(Function(e) e.Attribute("RNoPart").Value)) & ": " &
                String.Join(", ", i.Descendants(G + "QDetermItem").Select(
                    Function(q) q.Element(G + "QTakeoff").Attribute("Row").Value.Substring(31, 38).Trim() & "@" &
                                q.Element(G + "QTakeoff").Attribute("Row").Value.Substring(69, 4) & "@" &
                                q.Element(G + "CtlgAssign").Element(G + "CtlgCode").Value))))
    End Function

    <Fact>
    Public Sub AufmaßblätterWerdenAlsX31Geschrieben()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Mappe(ordner)
               Dim datei As String = Path.Combine(ordner, "Fremd.x31")
               Antworte(datei)
               Klick("boschx31export")
               Assert.Empty(Meldungen)
               Assert.Equal("1.2.10: 12,50=@0001@1.01, 3,00=@0001@1.02, 4,00=@0002@1.03 | 1.2.20: 2,00=@0001@1.02", Mengen(datei))
               Assert.Equal("Ebene 2", XDocument.Load(datei).Descendants(G + "Name1").Last().Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub X31WirdInDieAufmaßblätterZurückgelesen()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Mappe(ordner)
               Dim datei As String = Path.Combine(ordner, "Fremd.x31")
               Antworte(datei)
               Klick("boschx31export")
               ' An empty workbook of two Aufmaßblatt sheets takes the quantities back.
               Dim wb As Excel.Workbook = App.Workbooks.Add()
               Dim ws1 As Excel.Worksheet = wb.Sheets(1)
               ws1.Name = "Aufmaßblatt 1"
               Dim ws2 As Excel.Worksheet = wb.Sheets.Add(After:=ws1)
               ws2.Name = "Aufmaßblatt 2"
               wb.SaveAs(Path.Combine(ordner, "Neu.xls"))
               ws1.Activate()
               Antworte(datei)
               Klick("boschx31import")
               Assert.Empty(Meldungen)
               Assert.Equal("1.2.10", ws2.Cells(11, 9).Value)
               Assert.Equal("1.03", ws2.Cells(14, 3).Value)
               Assert.Equal(4.0, ws2.Cells(14, 9).Value)
               Dim wieder As String = Path.Combine(ordner, "Neu.x31")
               Antworte(wieder)
               Klick("boschx31export")
               Assert.Equal(Mengen(datei), Mengen(wieder))
               ' A takeoff row of a sheet the workbook lacks is refused with the handler's message.
               ws2.Delete()
               Antworte(datei)
               Quittiere(DialogResult.OK)
               Klick("boschx31import")
               Assert.Single(Meldungen)
               Assert.StartsWith("Unbehandelter Fehler: IXDALIN X31Import: ", Meldungen(0))
           End Sub)
    End Sub

    <Fact>
    Public Sub X31ZeilenUndNichtZahlen()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Dim wb As Excel.Workbook = Mappe(ordner)
               Dim datei As String = Path.Combine(ordner, "Fremd.x31")
               Antworte(datei)
               Klick("boschx31export")
               ' 80 characters, "91" at 29, the sheet, then a letter per component on the sheet and a
               ' digit per row of the component.
               Dim zeilen As List(Of String) = XDocument.Load(datei).Descendants(G + "QTakeoff").Select(Function(q) q.Attribute("Row").Value).ToList()
               Assert.All(zeilen, Sub(z) Assert.Equal(80, z.Length))
               Assert.All(zeilen, Sub(z) Assert.Equal("91", z.Substring(29, 2)))
               Assert.Equal({"0001A0", "0001A1", "0002A0", "0001B0"}, zeilen.Select(Function(z) z.Substring(69, 6)))
               ' A quantity that is no number stops the export with the handler's message.
               CType(wb.Sheets(1), Excel.Worksheet).Cells(16, 9).Value = "viel"
               Antworte(Path.Combine(ordner, "Viel.x31"))
               Quittiere(DialogResult.OK)
               Klick("boschx31export")
               Assert.Single(Meldungen)
               Assert.StartsWith("Unbehandelter Fehler: IXDALIN X31Export: ", Meldungen(0))
           End Sub)
    End Sub
End Class
