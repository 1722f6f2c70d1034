Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The import jobs: a project from version 1.2 workbooks (J03), quantities from DA11 (J22),
''' sheets from another Aufmaß (J23), then the rules they rest on.
''' </summary>
Public Class ImportTests
    Inherits Umgebung

    ''' <summary>
    ''' An Aufmaß workbook of version 1.2 (described by Layout klassisch) in the folder as
    ''' Altbau0n.xls: its number, contractor and site in the head, one position measured in one
    ''' room, n times 10; the first also has its LV and RL sheets.
    ''' </summary>
    Private Shared Function AltesAufmaß(ByVal ordner As String, ByVal nummer As Integer, Optional ByVal blattHinterRL As Boolean = False) As String
        ' Fills a fresh workbook with one head and one measured cell; only the first file gets the
        ' LV and RL sheets, so a project import has to take both lists from Altbau01.
        Dim wb As Excel.Workbook = App.Workbooks.Add()
        Dim ws As Excel.Worksheet = wb.Sheets(1)
        ' Flattened pairs of address and value, read two at a time by the loop below; D8 gets 10 ×
        ' nummer, so file 1 measures 10 and file 2 measures 20, which lets the import test tell
        ' the files apart.
        Dim zellen As Object() = {"M1", nummer, "F1", "B-0815", "F2", "Elektro Nord", "J1", "Altbau", "J2", "Müller",
                                  "B2", "01.03.2009", "D4", "1.2.10.", "D5", "Kabel", "D6", "m", "A8", "1.01", "D8", 10 * nummer}
        ' i steps by two over the pairs: i = 0 writes nummer into M1, i = 2 the contractor number
        ' into F1, and so on up to D8.
        For i As Integer = 0 To zellen.Length - 1 Step 2
            ws.Range(zellen(i)).Value = zellen(i + 1)
        Next
        If nummer = 1 Then
            Dim lv As Excel.Worksheet = wb.Sheets.Add(After:=ws)
            lv.Name = "LV"
            ' The LV row carries the same position number, text and unit as D4 to D6 of the
            ' measurement sheet, and RL names the room 1.01 used in A8, so the imported lists fit
            ' the measured values.
            lv.Range("A1:F1").Value = New Object() {"Position", "Kurzbezeichnung", "Anzahl", "Einheit", "Einzelpreis", "Gesamtpreis"}
            lv.Range("A2:F2").Value = New Object() {"1.2.10.", "Kabel", 100, "m", 2, 200}
            Dim rl As Excel.Worksheet = wb.Sheets.Add(After:=lv)
            rl.Name = "RL"
            rl.Range("A1:B1").Value = New Object() {"1.01", "Flur"}
            ' A sheet added later lands behind LV and RL.
            If blattHinterRL Then
                ' The extra sheet repeats the position and room with quantity 7, so after the
                ' import it can be told apart from the first sheet by that value.
                Dim ws2 As Excel.Worksheet = wb.Sheets.Add(After:=rl)
                ws2.Range("D4").Value = "1.2.10."
                ws2.Range("A8").Value = "1.01"
                ws2.Range("D8").Value = 7
            End If
        End If
        ' nummer is appended after a literal 0, giving Altbau01.xls and Altbau02.xls; a nummer of
        ' 10 would give Altbau010.xls.
        Dim datei As String = Path.Combine(ordner, "Altbau0" & nummer & ".xls")
        ' Saved and closed before returning, so no test workbook is left open while the import job
        ' runs.
        wb.SaveAs(datei)
        wb.Close()
        Return datei
    End Function

    ''' <summary>A double-click on a row of frmImport's file list, choosing this file.</summary>
    Private Shared Sub Wähle(ByVal f As frmImport, ByVal zeile As Integer, ByVal datei As String)
        ' The file answer is given first because the double-click opens a file choice; column 1 is
        ' the cell the test later reads as the chosen path.
        Antworte(datei)
        ' OnCellDoubleClick is protected, so it is reached by reflection on DataGridView and
        ' invoked on the form's grid for cell (1, zeile).
        GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(f.dgvTabelle, {New DataGridViewCellEventArgs(1, zeile)})
    End Sub

    ''' <summary>Closes a project workbook as the user does, without saving.</summary>
    Private Shared Sub Schließe(ByVal wb As Excel.Workbook)
        ' Activated first so the closing workbook is the active one; Saved = True makes Excel
        ' close it without a save prompt, dropping any changes.
        wb.Activate()
        wb.Saved = True
        wb.Close()
    End Sub

    <Fact>
    Public Sub ProjektAusAltenAufmaßdateienImportieren()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Dim erste As String = AltesAufmaß(ordner, 1)
               AltesAufmaß(ordner, 2)
               Dim ziel As String = NeuerOrdner()
               Dim zeilen As New List(Of String)
               Dim kopf As String() = Nothing
               ' The callback drives frmImport while Klick shows it; what it reads from the form
               ' is copied into zeilen and kopf so the asserts can run after the dialog is gone.
               Antworte(Of frmImport)(Sub(f)
                                          Wähle(f, 0, erste)
                                          ' The second file is found by its number.
                                          f.btnAutomFuellen.PerformClick()
                                          For Each zeile As DataGridViewRow In f.dgvTabelle.Rows
                                              ' The path is turned to forward slashes before
                                              ' GetFileName so the name splits off where '/' is
                                              ' the separator as well as on Windows; column 2
                                              ' holds the found flag.
                                              zeilen.Add(Path.GetFileName(CStr(zeile.Cells(1).Value).Replace("\", "/")) & " " & zeile.Cells(2).Value)
                                          Next
                                          kopf = {f.txtBV1.Text, f.txtBV2.Text, f.txtAN1.Text, f.txtAN2.Text, f.txtProjektname.Text}
                                          f.cbxNrLV.SelectedIndex = 1
                                          f.cbxNrRL.SelectedIndex = 1
                                          f.txtOrdner.Text = ziel
                                          ' Both lists and the target folder are set before
                                          ' btnStart, which runs the import with these choices.
                                          f.btnStart.PerformClick()
                                      End Sub)
               Klick("projektimportieren")
               Assert.Empty(Meldungen)
               ' Two found files and a last placeholder row whose path cell holds the prompt and
               ' whose flag cell is empty, hence the trailing space.
               Assert.Equal({"Altbau01.xls JA", "Altbau02.xls JA", "[Doppelklicken zur Dateiauswahl] "}, zeilen)
               ' The head is read from the first file: BV1 and the project name from J1, BV2 from
               ' J2, AN1 and AN2 from F1 and F2.
               Assert.Equal({"Altbau", "Müller", "B-0815", "Elektro Nord", "Altbau"}, kopf)

               ' The project lands in a subfolder of ziel named after the project name taken from
               ' J1.
               Dim prj As Projekt = Projekt.XmlDeserialize(Path.Combine(ziel, "Altbau", "Altbau.amxml"))
               Assert.Equal({"Altbau_Aufmaß1.xls", "Altbau_Aufmaß2.xls"}, prj.GetAufmaßeArray.Select(Function(a) a.GetDateiname))
               Assert.Equal({"B-0815", "Elektro Nord", "Altbau", "Müller"}, {prj.AN1, prj.AN2, prj.BV1, prj.BV2})
               ' The second file became Aufmaß 2, its sheet numbered on from the first.
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("Altbau_Aufmaß2.xls", wb.Name)
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               ' Sheet name 2 follows the single sheet of Aufmaß 1, and D8 reads 20, the 10 × 2
               ' written into Altbau02.
               Assert.Equal({"2", "01.03.2009", "1.2.10.", "Kabel", "m", "1.01", "20"},
                            {ws.Name, ws.Range("B2").Text, ws.Range("D4").Text, ws.Range("D5").Text, ws.Range("D6").Text, ws.Range("A8").Text, ws.Range("D8").Text})
               ' LV and room list from the first file's sheets, in the drop-downs as Office asks: count, then labels.
               For Each auswahl In {New Steuerelement("positionsauswahl"), New Steuerelement("raumauswahl")}
                   ' One LV position and one room each give a count of 2, with the entry itself
                   ' read at index 1 below.
                   Assert.Equal(2, AddIn.OnGetItemCount(auswahl))
               Next
               Assert.Contains("Kabel", AddIn.OnGetItemLabel(New Steuerelement("positionsauswahl"), 1))
               Assert.Equal("1.01 - Flur", AddIn.OnGetItemLabel(New Steuerelement("raumauswahl"), 1))
               Schließe(wb)
           End Sub)
    End Sub

    <Fact>
    Public Sub MengenAusDA11Importieren()
        Im(Sub()
               ' A fresh project whose room list lacks the rooms of aufmass.d11, so the import
               ' reports them while still writing the quantities.
               NeuesProjekt("DA11Import")
               Dim ws As Excel.Worksheet = App.ActiveWorkbook.Sheets(1)
               ' The rooms of the file are not in the project's room list: imported, and listed.
               Antworte(Datei("aufmass.d11"))
               ' Taken before the click and read after it, so it holds what the import reports
               ' while Klick runs.
               Dim fehler As List(Of String) = Fehlerliste()
               Klick("da11importieren")
               Assert.Empty(Meldungen)
               Assert.Equal("Folgende Räume im Aufmaß sind unzulässig:", fehler(0))
               ' Row 8, column 1 is the cell where the first imported room is asserted below.
               Assert.StartsWith("Blatt 1, Zeile 8, Spalte 1: Die Raumnummer R101", fehler(1))
               ' Each quantity in its position's column and its room's row; the comment line is left out.
               Assert.Equal({"1.2.10.", "1.2.20."}, {ws.Range("D4").Value, ws.Range("E4").Value})
               ' R101 has 12 only under 1.2.10. in column D and R102 has 3 only under 1.2.20. in
               ' column E, so each row holds one quantity and the other cell stays empty.
               Assert.Equal({"R101", 12.0, Nothing}, {ws.Range("A8").Value, ws.Range("D8").Value, ws.Range("E8").Value})
               Assert.Equal({"R102", Nothing, 3.0}, {ws.Range("A9").Value, ws.Range("D9").Value, ws.Range("E9").Value})
               ' Two rooms fill rows 8 and 9; an empty A10 shows that nothing else took a row.
               Assert.Null(ws.Range("A10").Value)
               Schließe(App.ActiveWorkbook)
           End Sub)
    End Sub

    <Fact>
    Public Sub BlätterAusEinemAnderenAufmaßImportieren()
        Im(Sub()
               ' NeuesProjekt returns the project folder, used below to copy the first Aufmaß
               ' file.
               Dim ordner As String = NeuesProjekt("Blätter")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' Sheet 1 measures 1.2.10 in room 1.01, sheet 2 1.2.20 in 1.02; a copy of it elsewhere.
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               ws.Range("D4").TypeIn("1.2.10.")
               ws.Range("A8").TypeIn("1.01")
               ws.Range("D8").TypeIn("5")
               ' neuesblatt adds sheet 2 to the active Aufmaß, which the following lines fill.
               Klick("neuesblatt")
               ws = wb.Sheets(2)
               ws.Range("E4").TypeIn("1.2.20.")
               ws.Range("A9").TypeIn("1.02")
               ws.Range("E9").TypeIn("7")
               ' Set through Value, so the room 7.77 reaches the saved file.
               ws.Range("A10").Value = "7.77"
               ' Saved before the copy so the copied file holds both sheets with all entries.
               wb.Save()
               Dim anderes As String = Path.Combine(NeuerOrdner(), "Altes Aufmaß.xls")
               File.Copy(Path.Combine(ordner, "Blätter_Aufmaß1.xls"), anderes)
               Antworte(anderes)
               Antworte(Of frmNutzerMehrfachAuswahl)(Sub(f)
                                                         ' Both sheets of the other file are offered checked;
                                                         ' Button1 accepts them.
                                                         Assert.Equal(2, f.cbxAuswahl.CheckedItems.Count)
                                                         f.Button1.PerformClick()
                                                     End Sub)
               Antworte(Of frmNutzerAuswahl)(Sub(f)
                                                 ' The layout choice stands on the target Aufmaß's
                                                 ' layout; Button1 accepts it.
                                                 Assert.Equal("wie Zielaufmaß (Layout klassisch)", f.cbxAuswahl.Text)
                                                 f.Button1.PerformClick()
                                             End Sub)
               ' The room 7.77 is not in the room list: listed after the import.
               Dim fehler As List(Of String) = Fehlerliste()
               Klick("blaetterimportieren")
               Assert.Empty(Meldungen)
               Assert.Equal("Folgende Räume und Positionen im Aufmaß sind unzulässig:", fehler.FirstOrDefault())
               Assert.Contains(fehler, Function(z) z.Contains("7.77"))
               ' Both arrive after the last used sheet.
               Assert.Equal(4, wb.Sheets.Count)
               ws = wb.Sheets(3)
               ' The typed 5 and 7 come back as the numbers 5.0 and 7.0 in the same cells.
               Assert.Equal({"3", "1.2.10.", "1.01", 5.0}, {ws.Name, ws.Range("D4").Value, ws.Range("A8").Value, ws.Range("D8").Value})
               ws = wb.Sheets(4)
               Assert.Equal({"4", "1.2.20.", "1.02", 7.0}, {ws.Name, ws.Range("E4").Value, ws.Range("A9").Value, ws.Range("E9").Value})

               ' The open Aufmaß itself is refused.
               Antworte(Path.Combine(ordner, "Blätter_Aufmaß1.xls"))
               ' OK answers the refusal; no sheet is added, so the count stays at 4.
               Quittiere(DialogResult.OK)
               Klick("blaetterimportieren")
               Assert.Equal({"Die ausgewählte Datei ist das aktuelle Aufmaß. Nutzen Sie die Funktion ""Blatt kopieren"", um Blätter aus dem aktuellen Aufmaß erneut einzufügen."}, Meldungen)
               Assert.Equal(4, wb.Sheets.Count)
               Schließe(wb)
           End Sub)
    End Sub

    <Fact>
    Public Sub ZweimalAutomatischFüllenLässtEineLeereZeile()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Dim erste As String = AltesAufmaß(ordner, 1)
               AltesAufmaß(ordner, 2)
               Dim zeilen As Integer = 0
               Antworte(Of frmImport)(Sub(f)
                                          Wähle(f, 0, erste)
                                          ' The second auto-fill finds nothing more: the grid
                                          ' keeps the two files and a single empty row, 3 in all.
                                          f.btnAutomFuellen.PerformClick()
                                          f.btnAutomFuellen.PerformClick()
                                          zeilen = f.dgvTabelle.Rows.Count
                                          ' Cancel closes the dialog, so the job ends without
                                          ' importing.
                                          f.btnAbbr.PerformClick()
                                      End Sub)
               Klick("projektimportieren")
               Assert.Equal(3, zeilen)
           End Sub)
    End Sub

    <Fact>
    Public Sub EinBlattHinterLVUndRLWirdImportiert()
        Im(Sub()
               ' True adds a sheet behind LV and RL in the first file; no second file is made
               ' here.
               Dim erste As String = AltesAufmaß(NeuerOrdner(), 1, True)
               Dim ziel As String = NeuerOrdner()
               Antworte(Of frmImport)(Sub(f)
                                          Wähle(f, 0, erste)
                                          f.cbxNrLV.SelectedIndex = 1
                                          f.cbxNrRL.SelectedIndex = 1
                                          f.txtOrdner.Text = ziel
                                          f.btnStart.PerformClick()
                                      End Sub)
               Klick("projektimportieren")
               Assert.Empty(Meldungen)
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' LV and RL do not become Aufmaß sheets: the result holds the first sheet and the
               ' one behind RL, which carries D8 = 7.
               Assert.Equal(2, wb.Sheets.Count)
               Dim ws As Excel.Worksheet = wb.Sheets(2)
               Assert.Equal({"1.2.10.", "1.01", "7"}, {ws.Range("D4").Text, ws.Range("A8").Text, ws.Range("D8").Text})
               Schließe(wb)
           End Sub)
    End Sub

#Region "Regeln"

    <Fact>
    Public Sub DA11OhneImportierbareZeilenUndMitFremdemOZFormat()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("DA11Regeln")
               ' The project's OZ format changed to one without index: opening lists the LV, then
               ' twice the Forecast rows (after the LV and for the Forecast), which no longer fit.
               Schließe(App.ActiveWorkbook)
               Dim amxml As String = Path.Combine(ordner, "DA11Regeln.amxml")
               File.WriteAllText(amxml, File.ReadAllText(amxml).Replace("<OZMaske>1122PPPPI</OZMaske>", "<OZMaske>1122PPPP</OZMaske>"))
               ' Three lists are taken and dropped, one for each list that opening the changed
               ' project shows, so the later Fehlerliste receives only the import's list.
               For i As Integer = 1 To 3
                   Fehlerliste()
               Next
               ' ws is checked after each refused import: an empty D8 means nothing was written.
               Dim wb As Excel.Workbook = App.Workbooks.Open(Path.Combine(ordner, "DA11Regeln_Aufmaß1.xls"))
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               ' A file without OZ format of its own asks first; No stops the import.
               Antworte(Datei("aufmass.d11"))
               ' No answers the format question, so the import stops before writing.
               Quittiere(DialogResult.No)
               Klick("da11importieren")
               Assert.StartsWith("Das OZ-Format der zu importierenden Datei stimmt nicht mit dem OZ-Format des Projekts überein!", Meldungen.Single)
               Assert.Null(ws.Range("D8").Value)
               ' So does a file whose own OZ format (REB 2009) differs.
               Meldungen.Clear()
               Dim zeilen As String() = File.ReadAllLines(Datei("aufmass.d11"))
               ' The first line is kept up to 71 characters and the mask 1122PPPPI is appended, so
               ' the file carries an OZ format of its own that differs from the project's changed
               ' mask.
               zeilen(0) = zeilen(0).Substring(0, 71) & "1122PPPPI"
               Dim maske As String = Path.Combine(ordner, "maske.d11")
               File.WriteAllLines(maske, zeilen)
               Antworte(maske)
               Quittiere(DialogResult.No)
               Klick("da11importieren")
               Assert.StartsWith("Das OZ-Format der zu importierenden Datei stimmt nicht mit dem OZ-Format des Projekts überein!", Meldungen.Single)
               Assert.Null(ws.Range("D8").Value)

               ' No line to import: the reasons by line number; the cancelled line is left out.
               Meldungen.Clear()
               Dim fehlerhaft As String = Path.Combine(ordner, "fehler.d11")
               ' Five lines of which none gives a quantity, so nothing reaches the sheet.
               File.WriteAllLines(fehlerhaft, {
                   "11         R101            9112=                                   0001A0",
                   "12 unbekannt",
                   "00        23.003",
                   "1101020010  *                91Kommentarzeile                        0001A2",
                   "99"})
               Antworte(fehlerhaft)
               ' OK answers the message that nothing could be imported.
               Quittiere(DialogResult.OK)
               Dim fehler As List(Of String) = Fehlerliste()
               Klick("da11importieren")
               Assert.Equal({"Es konnten keine Daten importiert werden!"}, Meldungen)
               Assert.Equal({"Folgende Zeilen der Datei konnten nicht importiert werden:",
                             "Zeile 1: Keine Ordnungszahl eingetragen!",
                             "Zeile 2: Die DA11-Zeile entspricht keinem bekannten Format.",
                             "Zeile 3: Zeilenkennung '11' oder '1E' erwartet!"}, fehler)
               Assert.Null(ws.Range("D8").Value)
               Schließe(wb)
           End Sub)
    End Sub

    <Fact>
    Public Sub ImportOhneErsteDateiOderMitLückeWirdAbgelehnt()
        Im(Sub()
               Dim ordner As String = NeuerOrdner()
               Dim erste As String = AltesAufmaß(ordner, 1)
               Dim zweite As String = AltesAufmaß(ordner, 2)
               Dim mappen As Integer = App.Workbooks.Count
               Antworte(Of frmImport)(Sub(f)
                                          ' Queued before the auto-fill, which with no file chosen
                                          ' yet shows the first message.
                                          Quittiere(DialogResult.OK)
                                          f.btnAutomFuellen.PerformClick()
                                          ' Both files, then the first taken out again.
                                          Wähle(f, 0, erste)
                                          Wähle(f, 1, zweite)
                                          ' Row 0 alone is selected, so btnLoeschen removes the
                                          ' first file and leaves row 1 with the second one.
                                          f.dgvTabelle.ClearSelection()
                                          f.dgvTabelle.Rows(0).Selected = True
                                          f.btnLoeschen.PerformClick()
                                          ' Answers the gap message that btnStart shows.
                                          Quittiere(DialogResult.OK)
                                          ' Under Mono the dialog then closes as cancelled; elsewhere it stays and is closed.
                                          f.btnStart.PerformClick()
                                          If f.DialogResult = DialogResult.None Then f.Close()
                                      End Sub)
               Klick("projektimportieren")
               Assert.Equal({"Es muss die erste Datei ausgewählt sein!", "Bitte geben Sie die Aufmaßdateien lückenlos an!"}, Meldungen)
               ' Both refusals come before any workbook is opened, so the count matches the one
               ' taken before.
               Assert.Equal(mappen, App.Workbooks.Count)
           End Sub)
    End Sub

#End Region
End Class
