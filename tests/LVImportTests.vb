Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The LV and room list jobs on an open project: GAEB import (lvgaeb), text import (lvtext),
''' taking over positions (lvuebernehmen), room list import (rlexcel), taking over rooms
''' (rluebernehmen).
''' </summary>
Public Class LVImportTests
    Inherits Umgebung

    ''' <summary>The rows of a project file's first sheet as saved, columns A to F, read without
    ''' the add-in's handlers.</summary>
    Private Shared Function Zeilen(ByVal datei As String) As List(Of Object())
        ' Events are off while the file is opened so none of the add-in's workbook handlers run
        ' for it; Finally closes it unsaved and turns events on again even when reading fails.
        Dim zeilenListe As New List(Of Object())
        App.EnableEvents = False
        Dim wb As Excel.Workbook = App.Workbooks.Open(datei)
        Try
            Dim ws As Excel.Worksheet = wb.Sheets(1)
            ' Rows 1 to the used range's row count, six cells each, so index 0 is the header row
            ' and index 1 the first position.
            For r As Integer = 1 To ws.UsedRange.Rows.Count
                ' The Value of each cell, Nothing for empty ones; numbers come back as Double, as
                ' the 12.5 and 40.0 asserted below show.
                zeilenListe.Add(Enumerable.Range(1, 6).Select(Function(c) CType(ws.Cells(r, c), Excel.Range).Value).ToArray())
            Next
        Finally
            wb.Close(False)
            App.EnableEvents = True
        End Try
        Return zeilenListe
    End Function

    <Fact>
    Public Sub LVAusGAEBImportieren()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("GAEB")
               ' The project has the LV of lv90.d81; the new file replaces it.
               Antworte(Datei("lv90_cp850.d81"))
               ' The form asks because the project already has an LV; index 0 takes the new file
               ' in its place.
               Antworte(Of frmNutzerAuswahl)(Sub(f)
                                                 Assert.Contains("Es ist bereits ein LV vorhanden", f.lblPrompt.Text)
                                                 f.cbxAuswahl.SelectedIndex = 0
                                                 f.Button1.PerformClick()
                                             End Sub)
               Klick("lvgaeb")
               Assert.Empty(Meldungen)
               ' The position drop-down, as Office asks for it: the count, then the labels.
               Dim auswahl As New Steuerelement("positionsauswahl")
               ' 3 items, with the first position's label at index 1.
               Assert.Equal(3, AddIn.OnGetItemCount(auswahl))
               Assert.Contains("Schalter für Küche", AddIn.OnGetItemLabel(auswahl, 1))

               Dim lv = Zeilen(Path.Combine(ordner, "LV_GAEB.xls"))
               ' A position row holds number, short text, quantity, unit, unit price and total:
               ' 12.5 × 3.2 = 40.
               Assert.Equal({"1.2.10.", "Schalter für Küche, Maß 3 m²", 12.5, "m", 3.2, 40.0}, lv(1))
               Assert.Equal("1.2.20.", lv(2)(0))

               ' A file in no known format is refused and the LV stays.
               Dim notiz As String = Path.Combine(ordner, "notiz.d81")
               ' A text that fits no GAEB format makes the job fail with the message asserted
               ' below, answered with OK.
               File.WriteAllText(notiz, "Kein LV")
               Antworte(notiz)
               Quittiere(DialogResult.OK)
               Klick("lvgaeb")
               Assert.Equal("Unbehandelter Fehler: GAEBLVImportieren: Das Format der Datei konnte nicht ermittelt werden!", Meldungen.Single())
               ' The count is still 3, so the failed import left the LV as it was.
               Assert.Equal(3, AddIn.OnGetItemCount(auswahl))
           End Sub)
    End Sub

    <Fact>
    Public Sub LVAusGAEBInEinProjektOhneLV()
        Im(Sub()
               ' A project with the OZ format set by hand has no LV and an empty Forecast file.
               Dim ordner As String = NeuerOrdner()
               ' The new project goes into this folder, in a subfolder named after txtAN2.
               Benutzereinstellungen.GetInstance().StandardOrdner = ordner
               Antworte(Of frmNeuesProjekt)(Sub(f)
                                                ' Format index 1 sets the OZ format by hand rather
                                                ' than from an LV file, so the LV file is created
                                                ' with its header row only.
                                                f.cbxFormatArt.SelectedIndex = 1
                                                f.txtAN2.Text = "Leer"
                                                f.ValidateChildren()
                                                f.btnOK.PerformClick()
                                            End Sub)
               Klick("neuesprojekt")
               Assert.Equal({"Position", "Kurzbezeichnung", "Anzahl", "Einheit", "Einzelpreis", "Gesamtpreis"},
                            Zeilen(Path.Combine(ordner, "Leer", "LV_Leer.xls"))(0))
               ' No replace question is answered here: with an empty LV the import asks nothing
               ' and shows no message.
               Antworte(Datei("lv90.d81"))
               Klick("lvgaeb")
               Assert.Empty(Meldungen)
               Assert.Equal(3, AddIn.OnGetItemCount(New Steuerelement("positionsauswahl")))
               Assert.Equal("1.2.10.", Zeilen(Path.Combine(ordner, "Leer", "LV_Leer.xls"))(1)(0))
           End Sub)
    End Sub

    <Fact>
    Public Sub LVAusTextdateiImportieren()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Text")
               ' Tab or comma separated, so a decimal comma comes quoted; the umlauts of the DOS
               ' program that wrote it as the code repairs them.
               Dim datei As String = Path.Combine(ordner, "lv.txt")
               ' Written in code page 1252: a header line, two positions, a title line without
               ' quantity and a line with an invalid OZ.
               File.WriteAllLines(datei, {
                   "OZ" & vbTab & "Nr" & vbTab & "Kurztext" & vbTab & "Menge" & vbTab & "ME" & vbTab & "EP" & vbTab & "GP",
                   "1.2.30." & vbTab & "1" & vbTab & "Steckdose f³r Bad" & vbTab & "4" & vbTab & "Stüc" & vbTab & """12,5""" & vbTab & "50",
                   " 1.2. 40.,2,""Kabelkanal, wei¯"",""3,5"",m,8,28",
                   vbTab & "3" & vbTab & "Titel ohne Menge",
                   "1.2.x." & vbTab & "4" & vbTab & "Falsche OZ" & vbTab & "1" & vbTab & "St" & vbTab & "1" & vbTab & "1"},
                   System.Text.Encoding.GetEncoding(1252))
               ' The file choice is answered first; the error list form opens during the job and
               ' its text is kept for the assert.
               Antworte(datei)
               Dim fehler As String = Nothing
               Antworte(Of frmFehlerliste)(Sub(f)
                                               fehler = f.txtFehler.Text
                                               f.btnOK.PerformClick()
                                           End Sub)
               Klick("lvtext")
               Assert.Empty(Meldungen)
               ' The title line leaves no row: the 3 rows are the header and two positions.
               Assert.Contains("Zeile 5: Die Ordnungszahl 1.2.x. entspricht nicht dem Format 11.22.PPPP.I.", fehler)
               Assert.Equal(3, AddIn.OnGetItemCount(New Steuerelement("positionsauswahl")))

               Dim lv = Zeilen(Path.Combine(ordner, "LV_Text.xls"))
               Assert.Equal(3, lv.Count)
               Assert.Equal({"1.2.30.", "Steckdose für Bad", 4.0, "Stk", 12.5, 50.0}, lv(1))
               ' The comma line is split with quotes respected: the text keeps its comma, "3,5"
               ' becomes 3.5 and the OZ loses its spaces; 3.5 × 8 = 28.
               Assert.Equal({"1.2.40.", "Kabelkanal, weiß", 3.5, "m", 8.0, 28.0}, lv(2))
           End Sub)
    End Sub

    <Fact>
    Public Sub LVPositionenInsAufmaßÜbernehmen()
        Im(Sub()
               NeuesProjekt("Übernahme")
               Dim aufmaß As Excel.Workbook = App.ActiveWorkbook
               Klick("lvzeigen")
               Dim lv As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("LV_Übernahme.xls", lv.Name)
               ' Rows 2 and 3 of the LV sheet, its two positions, are the selection lvuebernehmen
               ' takes over.
               CType(lv.Sheets(1), Excel.Worksheet).Range("A2:F3").Select()
               Antworte(Of frmNutzerAuswahl)(Sub(f)
                                                 Assert.Equal("Wo sollen die Positionen eingefügt werden?", f.lblPrompt.Text)
                                                 ' Index 1 picks where the positions go; the asserts
                                                 ' show them starting in column D of sheet 1.
                                                 f.cbxAuswahl.SelectedIndex = 1
                                                 f.Button1.PerformClick()
                                             End Sub)
               Klick("lvuebernehmen")
               Assert.Empty(Meldungen)
               ' The Aufmaß is shown, the positions in its columns from D on: number, text, unit.
               Assert.Same(aufmaß, App.ActiveWorkbook)
               Dim ws As Excel.Worksheet = aufmaß.Sheets(1)
               ' Each position fills one column: number in row 4, short text in row 5, unit in row
               ' 6, so 1.2.10. lands in D and 1.2.20. in E.
               Assert.Equal("1.2.10.", ws.Range("D4").Value)
               Assert.Equal("Kabel NYM-J 3x1,5 verlegen", ws.Range("D5").Value)
               Assert.Equal("m", ws.Range("D6").Value)
               Assert.Equal("1.2.20.", ws.Range("E4").Value)
               Assert.Equal("psch", ws.Range("E6").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub RaumlisteAusExcelImportieren()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Räume")
               ' With a header row; the second 2.01 (row 4) is rejected and listed.
               Antworte(Raumliste(NeuerOrdner(), "Nr.", "Raum", "2.01", "Küche", "2.02", "Bad", "2.01", "Flur"))
               ' Yes to overwriting the existing room list, then Yes to the header question.
               Quittiere(DialogResult.Yes)
               Quittiere(DialogResult.Yes)
               Dim fehler As String = Nothing
               Antworte(Of frmFehlerliste)(Sub(f)
                                               fehler = f.lblBeschreibung.Text & " " & f.txtFehler.Text
                                               f.btnOK.PerformClick()
                                           End Sub)
               Klick("rlexcel")
               Assert.Equal({"Es ist bereits eine Raumliste vorhanden. Soll die Raumliste überschrieben werden?",
                             "Enthält die zu importierende Datei Spaltenüberschriften?"}, Meldungen)
               Assert.StartsWith("Folgende Räume konnten nicht importiert werden: Zeile 4, Raum 2.01:", fehler)
               Dim rl = Zeilen(Path.Combine(ordner, "RL_Räume.xls"))
               ' Skip(1) drops the room list's header row; Take(2) keeps number and name,
               ' flattened in row order.
               Assert.Equal({"2.01", "Küche", "2.02", "Bad"}, rl.Skip(1).SelectMany(Function(z) z.Take(2)))

               ' Without a header row the first row is a room.
               Antworte(Raumliste(NeuerOrdner(), "3.01", "Lager", "3.02", "Technik"))
               Quittiere(DialogResult.Yes)
               ' No to the header question, so 3.01 in the first row is taken as a room.
               Quittiere(DialogResult.No)
               Klick("rlexcel")
               rl = Zeilen(Path.Combine(ordner, "RL_Räume.xls"))
               Assert.Equal({"3.01", "Lager", "3.02", "Technik"}, rl.Skip(1).SelectMany(Function(z) z.Take(2)))
               Dim auswahl As New Steuerelement("raumauswahl")
               ' Two rooms give a count of 3, with the first room at index 1.
               Assert.Equal(3, AddIn.OnGetItemCount(auswahl))
               Assert.Equal("3.01 - Lager", AddIn.OnGetItemLabel(auswahl, 1))
           End Sub)
    End Sub

    <Fact>
    Public Sub RäumeInsAufmaßÜbernehmen()
        Im(Sub()
               NeuesProjekt("Raumübernahme")
               Dim aufmaß As Excel.Workbook = App.ActiveWorkbook
               Klick("rlzeigen")
               Dim rl As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("RL_Raumübernahme.xls", rl.Name)
               ' Rows 2 and 3 of the room list, its two rooms.
               CType(rl.Sheets(1), Excel.Worksheet).Range("A2:B3").Select()
               Antworte(Of frmRäumeÜbernehmen)(Sub(f)
                                                   ' Index 0 picks the target sheet from the list.
                                                   f.lbxBlätter.SelectedIndex = 0
                                                   f.Button1.PerformClick()
                                               End Sub)
               Klick("rluebernehmen")
               Assert.Empty(Meldungen)
               ' The rooms in the sheet's rows from 8 on: number and designation.
               Assert.Same(aufmaß, App.ActiveWorkbook)
               Dim ws As Excel.Worksheet = aufmaß.Sheets(1)
               ' Rooms go from row 8 down, number in A and designation in B; after two rooms A10
               ' stays empty.
               Assert.Equal({"1.01", "Flur", "1.02", "Büro"}, {ws.Range("A8").Value, ws.Range("B8").Value, ws.Range("A9").Value, ws.Range("B9").Value})
               Assert.Null(ws.Range("A10").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub RäumeLaufenInsVorhandeneNächsteBlatt()
        Im(Sub()
               NeuesProjekt("Raumüberlauf")
               Dim aufmaß As Excel.Workbook = App.ActiveWorkbook
               ' Sheet 2 exists before the transfer, so the overflow can go there without a sheet
               ' being added.
               Klick("neuesblatt")
               Dim eins As Excel.Worksheet = aufmaß.Sheets(1)
               eins.Activate()
               ' A9 to A31, 23 rows, get 1.01 - Flur through the drop-down, leaving A8 free on
               ' sheet 1.
               eins.Range("A9:A31").Select()
               AddIn.OnActionDropDown(New Steuerelement("raumauswahl"), "1.01 - Flur", 1)
               Klick("rlzeigen")
               CType(App.ActiveWorkbook.Sheets(1), Excel.Worksheet).Range("A2:B3").Select()
               Antworte(Of frmRäumeÜbernehmen)(Sub(f)
                                                   f.lbxBlätter.SelectedIndex = 0
                                                   ' Duplicating is switched off for this transfer.
                                                   f.cbxDuplizieren.Checked = False
                                                   f.Button1.PerformClick()
                                               End Sub)
               Klick("rluebernehmen")
               Assert.Empty(Meldungen)
               ' 1.01 takes the free row 8; 1.02 goes on in the existing sheet 2, and no sheet is added.
               Assert.Equal(2, aufmaß.Sheets.Count)
               Assert.Equal("1.01", eins.Range("A8").Value)
               Assert.Equal("1.02", CType(aufmaß.Sheets(2), Excel.Worksheet).Range("A8").Value)
           End Sub)
    End Sub
End Class
