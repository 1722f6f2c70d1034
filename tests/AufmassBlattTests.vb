Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' J11–J21: the jobs on the sheets of an open Aufmaß (positions, rooms, checks while typing,
''' sheets, subtotals, print, comments, lock), each on a new project as a user makes it.
''' </summary>
Public Class AufmassBlattTests
    Inherits Umgebung
    Implements IDisposable

    ''' <summary>After each test its workbooks are closed unsaved, past the add-in.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance of this class for every test and disposes it after that test
        ' has run, whether it passed or failed, so no workbook opened by one test is still open
        ' when the next one starts.
        SchließeAlleMappen()
    End Sub

    ''' <summary>
    ''' Each of these objects is built from the id of one ribbon control: the position drop-down,
    ''' the room drop-down and the lock toggle button. The tests hand them to the add-in's callbacks
    ''' as the ribbon would hand over its control.
    ''' </summary>
    Private Shared ReadOnly Positionen As New Steuerelement("positionsauswahl")
    Private Shared ReadOnly Räume As New Steuerelement("raumauswahl")
    Private Shared ReadOnly Sperren As New Steuerelement("aufmass_sperren")

    ''' <summary>The drop-down's entries as the ribbon asks for them.</summary>
    Private Shared Function Einträge(ByVal auswahl As Steuerelement) As List(Of String)
        Dim liste As New List(Of String)
        ' The count is asked first, then one label for each index from 0 to count - 1, in the same
        ' order as the ribbon's own Einträge. A count of 0 gives an empty list.
        For i As Integer = 0 To AddIn.OnGetItemCount(auswahl) - 1
            liste.Add(AddIn.OnGetItemLabel(auswahl, i))
        Next
        Return liste
    End Function

    ''' <summary>A choice in the drop-down, as the ribbon reports it (the id is the label).</summary>
    Private Shared Sub Wähle(ByVal auswahl As Steuerelement, ByVal eintrag As String)
        Dim liste As List(Of String) = Einträge(auswahl)
        ' A label that is not in the list gives -1 from IndexOf, and that -1 goes to the add-in as
        ' it is. The label also serves as the id, matching the ribbon's fallback to the label when
        ' no getItemID is named.
        AddIn.OnActionDropDown(auswahl, eintrag, liste.IndexOf(eintrag))
    End Sub

    Private Shared Function Blattnamen(ByVal wb As Excel.Workbook) As String
        ' Returns the sheet names in workbook order, joined by commas, for example "1,2" after one
        ' new sheet. The assertions compare the whole string, so both the order and the
        ' renumbering count.
        Return String.Join(",", wb.Sheets.Cast(Of Excel.Worksheet).Select(Function(b) b.Name))
    End Function

    ''' <summary>The comment dialog answered with this text.</summary>
    Private Shared Sub Kommentar(ByVal text As String, Optional ByVal alt As List(Of String) = Nothing)
        ' The answer is registered before the click that opens the dialog. When alt is given, it
        ' records the text the dialog showed on opening (the current comment, or empty) before
        ' that text is overwritten and confirmed with Button1.
        Antworte(Of frmNutzerEingabe)(Sub(f)
                                          If alt IsNot Nothing Then alt.Add(f.TextBox1.Text)
                                          f.TextBox1.Text = text
                                          f.Button1.PerformClick()
                                      End Sub)
        Klick("kommentarEinfuegen")
    End Sub

    <Fact>
    Public Sub PositionsauswahlFülltDieGewähltenPositionsfelder()
        Im(Sub()
               NeuesProjekt("Positionswahl")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ' The filter "Kabel" leaves one position, so the list holds the prompt entry plus
               ' that position. Clearing the filter at the end brings back three entries: the
               ' prompt and two positions.
               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "Kabel")
               Assert.Equal({"Position wählen", "1.2.10. - Kabel NYM-J 3x1,5 verlegen"}, Einträge(Positionen))
               ' Both D4 and E4 are selected, so the choice writes the OZ, the short text and the
               ' unit into rows 4 to 6 of each selected column. F4 lies outside the selection and
               ' stays empty.
               ws.Range("D4:E4").Select()
               Wähle(Positionen, "1.2.10. - Kabel NYM-J 3x1,5 verlegen")
               For Each spalte In {"D", "E"}
                   Assert.Equal("1.2.10.", ws.Range(spalte & "4").Value)
                   Assert.Equal("Kabel NYM-J 3x1,5 verlegen", ws.Range(spalte & "5").Value)
                   Assert.Equal("m", ws.Range(spalte & "6").Value)
               Next
               Assert.Null(ws.Range("F4").Value)
               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "")
               Assert.Equal(3, Einträge(Positionen).Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub RaumauswahlFülltNummerUndBezeichnung()
        Im(Sub()
               NeuesProjekt("Raumwahl")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Assert.Equal({"Raum wählen", "1.01 - Flur", "1.02 - Büro"}, Einträge(Räume))
               ' Two rows are selected, so each gets the room number in column A and the name in
               ' column B. Row 10 lies outside the selection and stays empty.
               ws.Range("B8:B9").Select()
               Wähle(Räume, "1.02 - Büro")
               For Each zeile In {8, 9}
                   Assert.Equal("1.02", ws.Cells(zeile, 1).Value)
                   Assert.Equal("Büro", ws.Cells(zeile, 2).Value)
               Next
               Assert.Null(ws.Range("A10").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub EingabenWerdenBeimTippenGeprüft()
        Im(Sub()
               NeuesProjekt("Tippen")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ' One answer is queued for each message that the next wrong entry is expected to
               ' raise.
               Quittiere(DialogResult.OK)
               ws.Range("D4").TypeIn("9.9.99.")
               Assert.Equal({"Die Ordnungszahl 9.9.99. ist unzulässig, da sie nicht im LV enthalten ist."}, Meldungen)
               ' In Excel's default palette, ColorIndex 3 is red and 1 is black. The rejected OZ
               ' turns red and the tab turns red. The valid OZ then brings back black, fills the
               ' short text in D5 and turns the tab green.
               Assert.Equal(3, ws.Range("D4").Font.ColorIndex)
               Assert.Equal(RGB(255, 0, 0), ws.Tab.Color)

               ws.Range("D4").TypeIn("1.2.10.")
               Assert.Equal(1, ws.Range("D4").Font.ColorIndex)
               Assert.Equal("Kabel NYM-J 3x1,5 verlegen", ws.Range("D5").Value)
               Assert.Equal(RGB(0, 255, 0), ws.Tab.Color)

               Quittiere(DialogResult.OK)
               ws.Range("A8").TypeIn("7.77")
               Assert.Equal("Der eingetragene Raum ist unzulässig, da er nicht in der Raumliste enthalten ist!", Meldungen.Last)
               Assert.Equal(RGB(255, 0, 0), ws.Tab.Color)
               ws.Range("A8").TypeIn("1.01")
               Assert.Equal("Flur", ws.Range("B8").Value)

               ' The quantity sum in D32 is 2.5 (typed with a decimal comma) plus the formula 2*3
               ' = 6, which gives 8.5, and the formula itself stays in D9. Only the two earlier
               ' messages exist (unknown OZ, unknown room), so the quantities raised none.
               ws.Range("D8").TypeIn("2,5")
               ws.Range("D9").TypeIn("=2*3")
               Assert.Equal("=2*3", ws.Range("D9").Formula)
               Assert.Equal(8.5, ws.Range("D32").Value)
               Assert.Equal(2, Meldungen.Count)

               ' Two OZ pasted at once, the first not in the LV: each cell keeps its own colour.
               ws.Range("E4").Value = "9.9.99."
               ws.Range("F4").Value = "1.2.20."
               Quittiere(DialogResult.OK)
               ' The change event is raised by reflection for E4:F4 together, so a single change
               ' carries both cells. E4, with the OZ that is not in the LV, must turn red (3),
               ' while F4 stays black (1).
               GetType(Excel.Workbook).GetMethod("RaiseSheetChange", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                   Invoke(App.ActiveWorkbook, {ws, ws.Range("E4:F4")})
               Assert.Equal({3, 1}, {ws.Range("E4").Font.ColorIndex, ws.Range("F4").Font.ColorIndex})
           End Sub)
    End Sub

    <Fact>
    Public Sub NeuesBlattIstEineKopieDesErstenMitVerweisenAufDessenKopf()
        Im(Sub()
               NeuesProjekt("Neublatt")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' Sheet 1 gets an OZ that must not carry over. The new sheet's D4 stays empty,
               ' while its header cell B1 refers to sheet 1's B1 and shows the project name. No
               ' message is raised.
               CType(wb.Sheets(1), Excel.Worksheet).Range("D4").TypeIn("1.2.10.")
               Klick("neuesblatt")
               Assert.Equal("1,2", Blattnamen(wb))
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Assert.Equal("2", ws.Name)
               Assert.Equal("=IF('1'!B1:B1<>"""",'1'!B1:B1,"""")", ws.Range("B1").Formula)
               Assert.Equal("Neublatt", ws.Range("B1").Value)
               Assert.Equal("Haus A", ws.Range("J1").Value)
               Assert.Null(ws.Range("D4").Value)
               Assert.Empty(Meldungen)
           End Sub)
    End Sub

    <Fact>
    Public Sub BlattLöschenNummeriertNeuUndLässtDasErsteStehen()
        Im(Sub()
               NeuesProjekt("Blattweg")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Klick("neuesblatt")
               Klick("neuesblatt")
               ' There are three sheets. Deleting sheet 2 renames the old sheet 3 to "2". Its D4
               ' value 1.2.20. shows that it is the same sheet.
               CType(wb.Sheets("3"), Excel.Worksheet).Range("D4").TypeIn("1.2.20.")
               CType(wb.Sheets("2"), Excel.Worksheet).Activate()
               Klick("blattloeschen")
               Assert.Equal("1,2", Blattnamen(wb))
               Assert.Equal("1.2.20.", CType(wb.Sheets("2"), Excel.Worksheet).Range("D4").Value)

               ' With sheet 1 active, the delete is refused with exactly one message and both
               ' sheets remain.
               CType(wb.Sheets(1), Excel.Worksheet).Activate()
               Quittiere(DialogResult.OK)
               Klick("blattloeschen")
               Assert.Equal({"Das erste Blatt eines Aufmaßes kann nicht gelöscht werden!"}, Meldungen)
               Assert.Equal("1,2", Blattnamen(wb))
           End Sub)
    End Sub

    <Fact>
    Public Sub BlattKopierenSetztDieKopieAnDieGewählteNummer()
        Im(Sub()
               NeuesProjekt("Blattkopie")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ws.Range("D4").TypeIn("1.2.10.")
               ws.Range("D8").TypeIn("2,5")
               Dim angeboten As New List(Of String)
               ' With only sheet 1 present, the copy dialog offers just "2" as the target number.
               ' Choosing it with quantities copied gives a sheet 2 with sheet 1's D4 and D8, and
               ' its D33 adds both sheets' 2.5 to 5.0.
               Antworte(Of frmBlattKopieren)(Sub(f)
                                                 angeboten.AddRange(f.cbxAuswahl.Items.Cast(Of String))
                                                 f.cbxAuswahl.SelectedItem = "2"
                                                 f.cbxMengenKopieren.Checked = True
                                                 f.Button1.PerformClick()
                                             End Sub)
               Klick("blattkopieren")
               Assert.Equal({"2"}, angeboten)
               Assert.Equal("1,2", Blattnamen(wb))
               Dim kopie As Excel.Worksheet = App.ActiveSheet
               Assert.Equal("2", kopie.Name)
               Assert.Equal("1.2.10.", kopie.Range("D4").Value)
               Assert.Equal(2.5, kopie.Range("D8").Value)
               Assert.Equal(5.0, kopie.Range("D33").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub ZwischensummeSummiertDieBlattsummenÜberDieBlätter()
        Im(Sub()
               NeuesProjekt("Zwischensumme")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Dim eins As Excel.Worksheet = App.ActiveSheet
               eins.Range("D4").TypeIn("1.2.10.")
               eins.Range("D8").TypeIn("2,5")
               Klick("neuesblatt")
               Dim zwei As Excel.Worksheet = App.ActiveSheet
               zwei.Range("D4").TypeIn("1.2.10.")
               zwei.Range("D8").TypeIn("4")
               ' Row 32 holds each sheet's own sum and row 33 the running total. Sheet 1 shows its
               ' 2.5, sheet 2 has 4 in D32, and its D33 adds 2.5 + 4 = 6.5.
               Klick("zwischensumme")
               Assert.Equal(2.5, eins.Range("D33").Value)
               Assert.Equal(4.0, zwei.Range("D32").Value)
               Assert.Equal(6.5, zwei.Range("D33").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub DruckvorschauWirdNachDerVorschauZurückgenommen()
        Im(Sub()
               NeuesProjekt("Druck")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ws.Range("D4").TypeIn("1.2.10.")
               ' The print preview must leave the sheet as it was. Afterwards there is still one
               ' sheet, the formula stays in D8, D33 shows 6, no shape is named KommNr…, and the
               ' comment text on D8 remains.
               ws.Range("D8").TypeIn("=2*3")
               ws.Range("D8").Select()
               Kommentar("an der Wand entlang")
               Klick("aufmassdrucken")
               Assert.Empty(Meldungen)
               Assert.Equal("1", Blattnamen(wb))
               Assert.Equal("=2*3", ws.Range("D8").Formula)
               Assert.Equal(6.0, ws.Range("D33").Value)
               Assert.DoesNotContain(ws.Shapes.Cast(Of Excel.Shape), Function(s) s.Name.StartsWith("KommNr"))
               Assert.Equal("an der Wand entlang", ws.Range("D8").Comment.Text())
           End Sub)
    End Sub

    <Fact>
    Public Sub DruckvorschauLässtJedesBlattGeschützt()
        Im(Sub()
               NeuesProjekt("Druckschutz")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Klick("neuesblatt")
               ' Two sheets exist, so the check covers a sheet made by neuesblatt as well as the
               ' first one. Each sheet's name is passed as the assertion's message, so a failure
               ' names the unprotected sheet.
               Klick("aufmassdrucken")
               Assert.Empty(Meldungen)
               Assert.All(wb.Sheets.Cast(Of Excel.Worksheet), Sub(b) Assert.True(b.ProtectContents, b.Name))
           End Sub)
    End Sub

    <Fact>
    Public Sub KommentarWirdEingefügtGeändertUndEntfernt()
        Im(Sub()
               NeuesProjekt("Kommentar")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Dim alt As New List(Of String)
               ws.Range("A8").Select()
               ' Comments on A8 go through three rounds. First a short comment; then a long one,
               ' which comes back with a line feed after "Verteiler, "; then an empty text, which
               ' removes the comment. Meanwhile alt collects what the dialog showed each time:
               ' nothing, the first text, and the long text with CR LF at the break.
               Kommentar("Flur hinten", alt)
               Assert.Equal("Flur hinten", ws.Range("A8").Comment.Text())
               Kommentar("Flur vorn, hinter der Tür links neben dem Verteiler, zweite Dose", alt)
               Assert.Equal("Flur vorn, hinter der Tür links neben dem Verteiler, " & vbLf & "zweite Dose", ws.Range("A8").Comment.Text())
               Kommentar("", alt)
               Assert.Null(ws.Range("A8").Comment)
               Assert.Equal({"", "Flur hinten", "Flur vorn, hinter der Tür links neben dem Verteiler, " & vbCrLf & "zweite Dose"}, alt)
               ' Only position, room number and quantity cells take a comment.
               ws.Range("B8").Select()
               ' With B8 selected, the same click adds no comment.
               Klick("kommentarEinfuegen")
               Assert.Null(ws.Range("B8").Comment)
           End Sub)
    End Sub

    <Fact>
    Public Sub KommentareGehenInDieBemerkungsfelderDerRäume()
        Im(Sub()
               NeuesProjekt("Bemerkung")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ' Before the comments are taken over, C8 already holds "neu" and C9 is empty.
               ' Answering No appends each comment after a '*', so C8 becomes "neu*Flur hinten"
               ' and C9 "*Nische". The comment from D9 lands in C9 of the same row, and the room
               ' number in A8 is kept. Answering Yes then overwrites both fields.
               ws.Range("A8").TypeIn("1.01")
               ws.Range("C8").TypeIn("neu")
               ws.Range("A8").Select()
               Kommentar("Flur hinten")
               ws.Range("D9").Select()
               Kommentar("Nische")
               Quittiere(DialogResult.No)
               Klick("kommentareUebernehmen")
               Assert.Equal("neu*Flur hinten", ws.Range("C8").Value)
               Assert.Equal("*Nische", ws.Range("C9").Value)
               Assert.Equal("1.01", ws.Range("A8").Value)
               Quittiere(DialogResult.Yes)
               Klick("kommentareUebernehmen")
               Assert.Equal("Flur hinten", ws.Range("C8").Value)
               Assert.Equal("Nische", ws.Range("C9").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub SperrenSchreibtDenStatusUndDenForecast()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Sperre")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ws.Range("D4").TypeIn("1.2.10.")
               ws.Range("D8").TypeIn("7,5")
               ' Locking is driven through the toggle's handler directly. Afterwards the label
               ' reads Entsperren, the toggle reports pressed, and the project's Sperre.amxml
               ' records Abgeschlossen as True.
               AddIn.ToggleButtonHandler(Sperren, True)
               Assert.Equal("Entsperren", AddIn.GetToggleButtonLabel(Sperren))
               Assert.True(AddIn.IsButtonToggled(Sperren))
               Assert.Contains("<Abgeschlossen>True</Abgeschlossen>", File.ReadAllText(Path.Combine(ordner, "Sperre.amxml")))
               ' The Forecast is read as a file, past the add-in.
               App.EnableEvents = False
               ' With events off, the add-in does not react to this workbook being opened, and
               ' events are switched back on after it is closed. K3 must hold the 7.5 typed into
               ' D8.
               Dim forecast As Excel.Workbook = App.Workbooks.Open(Path.Combine(ordner, "Forecast_Sperre.xls"))
               Dim fs As Excel.Worksheet = forecast.Sheets(1)
               Assert.Equal("Aufmaß 1", fs.Range("K1").Value)
               Assert.Equal(7.5, fs.Range("K3").Value)
               Assert.Equal(24.0, fs.Range("L3").Value)
               forecast.Close(False)
               App.EnableEvents = True

               ' Unlocking reverses the label and the file entry, and no message is raised at any
               ' point.
               AddIn.ToggleButtonHandler(Sperren, False)
               Assert.Equal("Sperren", AddIn.GetToggleButtonLabel(Sperren))
               Assert.Contains("<Abgeschlossen>False</Abgeschlossen>", File.ReadAllText(Path.Combine(ordner, "Sperre.amxml")))
               Assert.Empty(Meldungen)
           End Sub)
    End Sub

    ' ---- rules the jobs rest on ----

    <Fact>
    Public Sub ForecastZeilenMitFalscherOderDoppelterOZWerdenGemeldet()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Prognose")
               Klick("forecastzeigen")
               ' Below the two positions: one of them again, and an OZ of another format.
               Dim fs As Excel.Worksheet = App.ActiveSheet
               fs.Range("G4").TypeIn("3")
               fs.Range("A5").TypeIn("1.2.20.")
               fs.Range("A6").TypeIn("A.B")
               ' The error list is fetched first and checked only after the save. It holds a
               ' heading line plus one line per bad row: row 5 for the repeated 1.2.20. and row 6
               ' for A.B. G4's 3 is kept all the same.
               Dim fehler As List(Of String) = Fehlerliste()
               App.ActiveWorkbook.Save()
               Assert.Equal(3, fehler.Count)
               Assert.StartsWith("Folgende Forecast-Werte konnten nicht eingelesen werden!", fehler(0))
               Assert.StartsWith("Zeile 5, Position 1.2.20.: ", fehler(1))
               Assert.StartsWith("Zeile 6: Die Ordnungszahl A.B entspricht nicht", fehler(2))
               ' The other rows are read all the same.
               Assert.Equal(3.0, fs.Range("G4").Value)

               ' So is the closed file when the project opens.
               For Each mappe As Excel.Workbook In App.Workbooks.Cast(Of Excel.Workbook).ToList()
                   mappe.Activate()
                   ' Each open workbook is marked as saved before it is closed, so closing it
                   ' raises no save question.
                   mappe.Saved = True
                   mappe.Close()
               Next
               ' With events off, the closed Forecast file is given a repeated 1.2.20. in A5 and
               ' saved. Opening the project's Aufmaß file then reports the heading and one line.
               App.EnableEvents = False
               Dim forecast As Excel.Workbook = App.Workbooks.Open(Path.Combine(ordner, "Forecast_Prognose.xls"))
               CType(forecast.Sheets(1), Excel.Worksheet).Range("A5").Value = "1.2.20."
               forecast.Close(True)
               App.EnableEvents = True
               fehler = Fehlerliste()
               App.Workbooks.Open(Path.Combine(ordner, "Prognose_Aufmaß1.xls"))
               Assert.Equal(2, fehler.Count)
               Assert.StartsWith("Zeile 3, Position 1.2.20.: ", fehler(1))
           End Sub)
    End Sub

    <Fact>
    Public Sub GesperrtesAufmaßVerweigertJedeÄnderung()
        Im(Sub()
               NeuesProjekt("Verweigert")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Dim ws As Excel.Worksheet = App.ActiveSheet
               Klick("neuesblatt")
               AddIn.ToggleButtonHandler(Sperren, True)
               ' Answers are queued, in order, for the dialogs that the refused actions below
               ' bring up: five OK, then one No, then one more OK.
               For i As Integer = 1 To 5
                   Quittiere(DialogResult.OK)
               Next
               Quittiere(DialogResult.No)
               Quittiere(DialogResult.OK)
               ws.Activate()
               ws.Range("D4").Select()
               ' The locked workbook is hit with every change a user could try: both drop-down
               ' choices, a comment, a new sheet, a delete and taking over comments. More dialogs
               ' come up than texts are listed, because repeated texts are kept once.
               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "")
               Wähle(Positionen, "1.2.10. - Kabel NYM-J 3x1,5 verlegen")
               ws.Range("A8").Select()
               Wähle(Räume, "1.01 - Flur")
               Klick("kommentarEinfuegen")
               Klick("neuesblatt")
               CType(wb.Sheets("2"), Excel.Worksheet).Activate()
               Klick("blattloeschen")
               Klick("kommentareUebernehmen")
               ' Meldungen holds each text once.
               Assert.Equal({"Das Aufmaß ist gesperrt und darf nicht verändert werden.",
                             "Das Erstellen neuer Aufmaßblätter ist blockiert, da dieses oder ein neueres Aufmaß gesperrt sind.",
                             "Das Löschen von Blättern ist blockiert, da dieses oder ein neueres Aufmaß gesperrt sind.",
                             "Sollen vorhandene Werte in den Bemerkungsfeldern überschrieben werden? Bei 'Nein' werden die Kommentare mit einem '*' angehangen."},
                            Meldungen)
               ' Nothing got through: D4 and A8 stay empty and the two sheets remain.
               Assert.Null(ws.Range("D4").Value)
               Assert.Null(ws.Range("A8").Value)
               Assert.Equal("1,2", Blattnamen(wb))
               ' The sheets' own protection refuses typing into a quantity.
               Assert.ThrowsAny(Of Exception)(Sub() ws.Range("D8").TypeIn("1"))
               ' A refused sheet copy leaves the workbook protected.
               Antworte(Of frmBlattKopieren)(Sub(f)
                                                 f.cbxAuswahl.SelectedItem = "2"
                                                 f.Button1.PerformClick()
                                             End Sub)
               Quittiere(DialogResult.OK)
               ' The copy is refused too. The workbook structure stays protected and there are
               ' still two sheets. Only after unlocking does D8 take a value.
               Klick("blattkopieren")
               Assert.True(wb.ProtectStructure)
               Assert.Equal("1,2", Blattnamen(wb))
               AddIn.ToggleButtonHandler(Sperren, False)
               ws.Range("D8").TypeIn("1")
               Assert.Equal(1.0, ws.Range("D8").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub OrdnungszahlenWerdenNachDemFormatDesLVGeprüft()
        Im(Sub()
               NeuesProjekt("Format")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ' Without the index point the OZ does not match the LV's; leading zeros do.
               Quittiere(DialogResult.OK)
               ' "1.2.10" lacks the final point, so it does not match and turns red.
               ' "01.02.0010.", with leading zeros, does match 1.2.10.: it stays black and fills
               ' E5.
               ws.Range("D4").TypeIn("1.2.10")
               Assert.Equal(3, ws.Range("D4").Font.ColorIndex)
               ws.Range("E4").TypeIn("01.02.0010.")
               Assert.Equal("Kabel NYM-J 3x1,5 verlegen", ws.Range("E5").Value)
               Assert.Equal(1, ws.Range("E4").Font.ColorIndex)

               ' In the LV workbook the first column takes only OZs of the project's format.
               Klick("lvzeigen")
               Dim lv As Excel.Worksheet = App.ActiveSheet
               Quittiere(DialogResult.OK)
               ' In the LV sheet, "x.y" raises the format message and turns red, while "1.2.30."
               ' is accepted. Together with the message from D4, that makes two messages in all.
               lv.Range("A4").TypeIn("x.y")
               Assert.Equal("Die Ordnungszahl x.y entspricht nicht dem Format 11.22.PPPP.I.", Meldungen.Last)
               Assert.Equal(3, lv.Range("A4").Font.ColorIndex)
               lv.Range("A4").TypeIn("1.2.30.")
               Assert.Equal(1, lv.Range("A4").Font.ColorIndex)
               Assert.Equal(2, Meldungen.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub LVGesamtpreisFolgtAnzahlUndEinzelpreis()
        Im(Sub()
               NeuesProjekt("Preise")
               Klick("lvzeigen")
               Dim lv As Excel.Worksheet = App.ActiveSheet
               ' F2 follows C2 times E2. Typing 4 into C2 gives 12.8, so E2 held 3.2; typing 2
               ' into E2 then gives 4 × 2 = 8. A typed total that differs raises a question: No
               ' keeps 99, Yes sets it back to 8. The question is asked twice but recorded once.
               lv.Range("C2").TypeIn("4")
               ' The value is compared to 9 decimal places, not exactly.
               Assert.Equal(12.8, lv.Range("F2").Value, 9)
               lv.Range("E2").TypeIn("2")
               Assert.Equal(8.0, lv.Range("F2").Value)
               Quittiere(DialogResult.No)
               lv.Range("F2").TypeIn("99")
               Assert.Equal(99.0, lv.Range("F2").Value)
               Quittiere(DialogResult.Yes)
               lv.Range("F2").TypeIn("98")
               Assert.Equal(8.0, lv.Range("F2").Value)
               Assert.Equal("Der eingegebene Gesamtpreis entspricht nicht dem Produkt aus Anzahl und Einzelpreis! Soll die Eingabe auf 8,00 korrigiert werden?", Meldungen.Single)
           End Sub)
    End Sub

    <Fact>
    Public Sub MengenWerdenAlsZahlGespeichertFormelnBleiben()
        Im(Sub()
               NeuesProjekt("Mengen")
               Dim ws As Excel.Worksheet = App.ActiveSheet
               ws.Range("D4").TypeIn("1.2.10.")
               ' Texts (typed with an apostrophe) become numbers in either notation; other text 0.
               ws.Range("D8").TypeIn("'2,5")
               ws.Range("D9").TypeIn("'12.5")
               ws.Range("D10").TypeIn("'drei")
               ws.Range("D11").TypeIn("=1,5*2")
               ' The worked sum is 2.5 + 12.5 + 0 + 3 = 18. Clearing D8 leaves 15.5. The formula's
               ' decimal comma is stored as a point.
               Assert.Equal(2.5, ws.Range("D8").Value)
               Assert.Equal(12.5, ws.Range("D9").Value)
               Assert.Equal(0.0, ws.Range("D10").Value)
               Assert.Equal("=1.5*2", ws.Range("D11").Formula)
               Assert.Equal(18.0, ws.Range("D32").Value)
               ws.Range("D8").TypeIn("")
               Assert.Equal(15.5, ws.Range("D32").Value)
               Assert.Empty(Meldungen)
           End Sub)
    End Sub

    <Fact>
    Public Sub ZwischensummeAddiertGleichePositionenUndÜbergehtUngültige()
        Im(Sub()
               NeuesProjekt("Summen")
               Dim eins As Excel.Worksheet = App.ActiveSheet
               Quittiere(DialogResult.OK)
               ' Each entry is "cell:text" split at the colon. No OZ or quantity here contains a
               ' colon, so every split gives exactly two parts.
               For Each zelle In {"D4:1.2.10.", "E4:1.2.20.", "F4:1.2.10.", "G4:x", "D8:1,004", "D9:1,004", "E8:1", "F8:3", "G8:5"}
                   Dim teile As String() = zelle.Split(":"c)
                   eins.Range(teile(0)).TypeIn(teile(1))
               Next
               Klick("neuesblatt")
               Dim zwei As Excel.Worksheet = App.ActiveSheet
               zwei.Range("E4").TypeIn("1.2.10.")
               zwei.Range("E8").TypeIn("10")
               ' Rounding each quantity first gives 1.00 + 1.00 = 2.0 in D32, where the unrounded
               ' 2.008 would round to 2.01. F33 repeats D's 1.2.10., so it adds up to 2 + 3 = 5,
               ' and G's "x" counts 0.
               Klick("zwischensumme")
               ' Sheet sums round each quantity to two places.
               Assert.Equal(2.0, eins.Range("D32").Value)
               ' The same position twice on a sheet adds up left to right; an OZ of another format counts 0.
               Assert.Equal({2.0, 1.0, 5.0, 0.0}, {"D33", "E33", "F33", "G33"}.Select(Function(a) CDbl(eins.Range(a).Value)))
               ' Sheet 2's E33 carries on from sheet 1's last 1.2.10. column (F33 = 5) and adds
               ' its own 10, giving 15. D33 is 0 because sheet 2 has no OZ in D4.
               Assert.Equal(15.0, zwei.Range("E33").Value)
               Assert.Equal(0.0, zwei.Range("D33").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub BlätterBleibenNachKopierenUndLöschenDurchnummeriert()
        Im(Sub()
               NeuesProjekt("Nummern")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' The sheet numbers are checked through a sequence of steps. The copy of sheet 2 is
               ' made without quantities, so its D8 is empty. A further new sheet makes four
               ' sheets. Deleting the copy turns the old sheet 3 back into "2", still holding its
               ' 3.
               Klick("neuesblatt")
               Dim zwei As Excel.Worksheet = App.ActiveSheet
               zwei.Range("D4").TypeIn("1.2.20.")
               zwei.Range("D8").TypeIn("3")
               ' The copy of sheet 2 goes in as sheet 2, without quantities; the old sheet 2 becomes 3.
               Antworte(Of frmBlattKopieren)(Sub(f)
                                                 f.cbxAuswahl.SelectedItem = "2"
                                                 f.cbxMengenKopieren.Checked = False
                                                 f.Button1.PerformClick()
                                             End Sub)
               Klick("blattkopieren")
               Assert.Equal("1,2,3", Blattnamen(wb))
               Dim kopie As Excel.Worksheet = wb.Sheets("2")
               Assert.Equal("1.2.20.", kopie.Range("D4").Value)
               Assert.Null(kopie.Range("D8").Value)
               Assert.Equal(3.0, CType(wb.Sheets("3"), Excel.Worksheet).Range("D8").Value)
               Klick("neuesblatt")
               Assert.Equal("1,2,3,4", Blattnamen(wb))
               kopie.Activate()
               Klick("blattloeschen")
               Assert.Equal("1,2,3", Blattnamen(wb))
               Assert.Equal(3.0, CType(wb.Sheets("2"), Excel.Worksheet).Range("D8").Value)
           End Sub)
    End Sub

    <Fact>
    Public Sub PositionslisteBlättertNach997Einträgen()
        Im(Sub()
               ' A GAEB 90 LV of 1000 positions 1.2.1. … 1.2.1000., made from the sample's records.
               Dim zeilen As String() = File.ReadAllLines(Datei("lv90.d81"))
               ' The sample's first two lines and its last line are kept as they are. Its third
               ' and fourth lines serve as the template for each position's pair of records.
               Dim lv As New List(Of String)(zeilen.Take(2))
               For i As Integer = 1 To 1000
                   ' Characters 6 to 9 of the third record are replaced by the counter padded to
                   ' four digits, so i = 7 gives "0007". The rest of the record stays the same.
                   lv.Add(zeilen(2).Substring(0, 6) & i.ToString("0000") & zeilen(2).Substring(10))
                   ' The short-text record is padded to the length of the sample's fourth line, so
                   ' every record keeps the sample's width.
                   lv.Add(("25Leuchte " & i).PadRight(zeilen(3).Length))
               Next
               lv.Add(zeilen.Last)
               Dim ordner As String = NeuerOrdner()
               Dim grossesLV As String = Path.Combine(ordner, "gross.d81")
               File.WriteAllLines(grossesLV, lv)
               NeuesProjektOhneRL(grossesLV, "Gross")

               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "")
               ' The first page has 1000 entries: the prompt at index 0, positions 1 to 998 at
               ' indexes 1 to 998, and "weitere Positionen..." at 999.
               Dim seite As List(Of String) = Einträge(Positionen)
               Assert.Equal(1000, seite.Count)
               Assert.Equal("1.2.1. - Leuchte 1", seite(1))
               Assert.Equal("1.2.998. - Leuchte 998", seite(998))
               Assert.Equal("weitere Positionen...", seite(999))
               Wähle(Positionen, "weitere Positionen...")
               ' The second page holds the prompt, the back entry and the two remaining positions.
               ' Choosing the back entry returns to the first page.
               Assert.Equal({"Position wählen", "vorherige Positionen...", "1.2.999. - Leuchte 999", "1.2.1000. - Leuchte 1000"}, Einträge(Positionen))
               Wähle(Positionen, "vorherige Positionen...")
               Assert.Equal("1.2.1. - Leuchte 1", Einträge(Positionen)(1))
               ' The filter narrows the list to matching short texts, from the first page on.
               Wähle(Positionen, "weitere Positionen...")
               ' "Leuchte 99" matches Leuchte 99 and Leuchte 990 to 999, which are eleven
               ' positions, plus the prompt, giving 12. There is no back entry, even though the
               ' second page was showing. The filter is cleared again at the end.
               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "Leuchte 99")
               Assert.Equal(12, Einträge(Positionen).Count)
               AddIn.OnChangePositionsFilter(New Steuerelement("positionsfilter"), "")
           End Sub)
    End Sub
End Class
