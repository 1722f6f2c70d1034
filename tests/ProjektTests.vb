Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The project jobs (J02, J04–J10) as a user runs them, then the rules they rest on.
''' </summary>
Public Class ProjektTests
    Inherits Umgebung

    <Fact>
    Public Sub NeuesProjektLegtDieDateienAnUndÖffnetDasErsteAufmaß()
        Im(Sub()
               ' The head of sheet 1 shows the project name in B1, AN1 in F1 and BV1 in J1, the
               ' values NeuesProjekt entered.
               Dim ordner As String = NeuesProjekt("Schule")
               Assert.Empty(Meldungen)
               For Each dateiname In {"Schule.amxml", "LV_Schule.xls", "RL_Schule.xls", "Forecast_Schule.xls"}
                   Assert.True(File.Exists(Path.Combine(ordner, dateiname)), dateiname)
               Next
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("Schule_Aufmaß1.xls", wb.Name)
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               Assert.Equal("Schule", ws.Range("B1").Value)
               Assert.Equal("B-4711", ws.Range("F1").Value)
               Assert.Equal("Haus A", ws.Range("J1").Value)
               ' The new Aufmaß belongs to the project, so the ribbon shows its groups.
               Assert.True(Sichtbar("Aufmass.Group"))
               Assert.True(Sichtbar("Projekt.Group"))
               ' Schließe closes every open workbook of the folder without saving, so no project
               ' workbook stays open.
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub NachDemNeustartÖffnetEineProjektdateiIhrProjekt()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Bahnhof")
               ' Closing the last file drops the project, as a restart of the window does.
               App.ActiveWorkbook.Close()
               Assert.Equal(0, Offen(ordner).Count)
               ' Opening the file again must find the project file in its folder and bring back
               ' both ribbon groups without a message.
               Dim wb As Excel.Workbook = App.Workbooks.Open(Path.Combine(ordner, "Bahnhof_Aufmaß1.xls"))
               Assert.Empty(Meldungen)
               Assert.True(Sichtbar("Projekt.Group"))
               Assert.True(Sichtbar("Aufmass.Group"))
               ' Its events are joined: closing the changed file goes through the project.
               Quittiere(DialogResult.No)
               wb.Close()
               Assert.Contains("Sollen die Änderungen in der Datei Bahnhof_Aufmaß1.xls gespeichert werden?", Meldungen)
               Assert.Equal(0, Offen(ordner).Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub SpeichernLäuftÜberDasProjekt()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Rathaus")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' Typed into D8 so the workbook is unsaved; Save then goes through the project and
               ' leaves a .amxml.bak beside the project file.
               CType(CType(wb.Sheets(1), Excel.Worksheet).Cells(8, 4), Excel.Range).TypeIn("5")
               wb.Save()
               Assert.True(wb.Saved)
               Assert.True(File.Exists(Path.Combine(ordner, "Rathaus.amxml.bak")))
               ' Save As into the project folder under a new name, added to the project: typed as a
               ' path of this system, then as a bare name (in the folder the dialog opens in).
               For Each eingabe In {Path.Combine(ordner, "Rathaus_Nachtrag.xls"), "Rathaus_Zweit.xls"}
                   Dim name As String = Path.GetFileName(eingabe)
                   ' The Save As dialog is answered with the path, and Yes accepts adding the file
                   ' to the project.
                   AntworteEingabe("Speichern unter", eingabe)
                   Quittiere(DialogResult.Yes)
                   ' SaveAsByUser returns False here although the file is saved and renamed.
                   Assert.False(wb.SaveAsByUser())
                   Assert.Contains("Soll die Datei unter dem Namen " & name & " dem Projekt hinzugefügt werden?", Meldungen)
                   Assert.Equal(name, wb.Name)
                   Assert.True(File.Exists(Path.Combine(ordner, name)))
                   Dim amxml As String = File.ReadAllText(Path.Combine(ordner, "Rathaus.amxml"))
                   Assert.Contains("<Datei>" & name & "</Datei>", amxml)
                   ' The entry is renamed, not added: in the second pass the same entry goes from
                   ' Rathaus_Nachtrag.xls to Rathaus_Zweit.xls.
                   Assert.DoesNotContain("<Datei>Rathaus_Aufmaß1.xls</Datei>", amxml)
               Next
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub SpeichernInEinenAnderenOrdnerNimmtDieMappeAusDemProjekt()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Museum")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' The LV is opened so a project workbook stays open once the Aufmaß leaves the
               ' project; wb is activated again before Save As.
               Klick("lvzeigen")
               wb.Activate()
               AntworteEingabe("Speichern unter", Path.Combine(NeuerOrdner(), "Museum_Kopie.xls"))
               ' Yes confirms saving outside the project folder.
               Quittiere(DialogResult.Yes)
               wb.SaveAsByUser()
               Assert.Contains("Da die Datei in einem anderen Ordner gespeichert wird, bleibt sie nicht Teil des Projekts! Soll der Vorgang fortgesetzt werden?", Meldungen)
               ' Closing the LV, the project's last open workbook, releases the project.
               Schließe(ordner)
               Dim amxml As String = Path.Combine(ordner, "Museum.amxml")
               ' AN1 is changed on disk; reading B-0815 in F1 after reopening shows the project
               ' was released and read anew.
               File.WriteAllText(amxml, File.ReadAllText(amxml).Replace("<AN1>B-4711</AN1>", "<AN1>B-0815</AN1>"))
               wb = App.Workbooks.Open(Path.Combine(ordner, "Museum_Aufmaß1.xls"))
               Assert.Equal("B-0815", CType(wb.Sheets(1), Excel.Worksheet).Range("F1").Value)
               Schließe(ordner)
               ' The copy left the project and lies elsewhere, so Offen misses it and it is closed
               ' by name.
               App.Workbooks("Museum_Kopie.xls").Close(False)
           End Sub)
    End Sub

    <Fact>
    Public Sub SchließenFragtNachDemSpeichernUndGibtDasProjektFrei()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Kirche")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               ' Typed into D8 so closing asks about saving; Yes saves, and D8 reads 5 when the
               ' file is opened again.
               CType(CType(wb.Sheets(1), Excel.Worksheet).Cells(8, 4), Excel.Range).TypeIn("5")
               Quittiere(DialogResult.Yes)
               wb.Close()
               Assert.Contains("Sollen die Änderungen in der Datei Kirche_Aufmaß1.xls gespeichert werden?", Meldungen)
               Assert.Equal(0, Offen(ordner).Count)
               ' The project is dropped: opening again reads the project file anew.
               Dim amxml As String = Path.Combine(ordner, "Kirche.amxml")
               File.WriteAllText(amxml, File.ReadAllText(amxml).Replace("<AN1>B-4711</AN1>", "<AN1>B-0815</AN1>"))
               wb = App.Workbooks.Open(Path.Combine(ordner, "Kirche_Aufmaß1.xls"))
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               Assert.Equal(5.0, ws.Range("D8").Value)
               Assert.Equal("B-0815", ws.Range("F1").Value)
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub DerWechselZwischenDenMappenErneuertDasBand()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Museum")
               Dim aufmaß As Excel.Workbook = App.ActiveWorkbook
               Klick("lvzeigen")
               Dim lv As Excel.Workbook = App.ActiveWorkbook
               ' Loaded through RibbonOnLoad, the counting band receives the add-in's Invalidate
               ' calls; Erneuert is read before and after each activation.
               Dim band As New ZählendesBand
               AddIn.RibbonOnLoad(band)
               aufmaß.Activate()
               ' Activating the Aufmaß shows its group and hides the LV group; activating the LV
               ' must raise the count again and swap them.
               Assert.True(band.Erneuert > 0)
               Assert.True(Sichtbar("Aufmass.Group"))
               Assert.False(Sichtbar("LV.Group"))
               Dim erneuert As Integer = band.Erneuert
               lv.Activate()
               Assert.True(band.Erneuert > erneuert)
               Assert.True(Sichtbar("LV.Group"))
               Assert.False(Sichtbar("Aufmass.Group"))
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub ProjekteinstellungenÄndernAuftragnehmerBaustelleUndStartblatt()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Hafen")
               Dim ws As Excel.Worksheet = App.ActiveWorkbook.Sheets(1)
               Antworte(Of frmProjektEigenschaften)(Sub(f)
                                                        f.txtAN1.Text = "C-1"
                                                        f.txtBV1.Text = "Haus B"
                                                        ' Start sheet 1001 renames the first sheet to 1001;
                                                        ' all three values are also written to the project
                                                        ' file.
                                                        f.nudStartBlatt.Value = 1001
                                                        f.btnOK.PerformClick()
                                                    End Sub)
               Klick("projekteinstellungen")
               Assert.Equal("C-1", ws.Range("F1").Value)
               Assert.Equal("Haus B", ws.Range("J1").Value)
               Assert.Equal("1001", ws.Name)
               Dim amxml As String = File.ReadAllText(Path.Combine(ordner, "Hafen.amxml"))
               Assert.Contains("<AN1>C-1</AN1>", amxml)
               Assert.Contains("<BV1>Haus B</BV1>", amxml)
               Assert.Contains("<Startblatt>1001</Startblatt>", amxml)
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub NeuesAufmaßFolgtAufDasLetzte()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Schwimmbad")
               ' neuesblatt gives Aufmaß 1 a second sheet before the new Aufmaß is made.
               Klick("neuesblatt")
               Klick("neuesaufmass")
               Dim wb As Excel.Workbook = App.ActiveWorkbook
               Assert.Equal("Schwimmbad_Aufmaß2.xls", wb.Name)
               Dim ws As Excel.Worksheet = wb.Sheets(1)
               ' Aufmaß 1 has sheets 1 and 2, so this one starts at sheet 3.
               Assert.Equal("3", ws.Name)
               ' M1 holds the Aufmaß number, 2 here, as a Double.
               Assert.Equal(2.0, ws.Range("M1").Value)
               Assert.Equal("Schwimmbad", ws.Range("B1").Value)
               Assert.Contains("<Datei>Schwimmbad_Aufmaß2.xls</Datei>", File.ReadAllText(Path.Combine(ordner, "Schwimmbad.amxml")))
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub DieNavigationZeigtDieMappenDesProjekts()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Turnhalle")
               Klick("lvzeigen")
               Assert.Equal("LV_Turnhalle.xls", App.ActiveWorkbook.Name)
               Klick("rlzeigen")
               Assert.Equal("RL_Turnhalle.xls", App.ActiveWorkbook.Name)
               Klick("forecastzeigen")
               Assert.Equal("Forecast_Turnhalle.xls", App.ActiveWorkbook.Name)
               Klick("amzeigen")
               Assert.Equal("Turnhalle_Aufmaß1.xls", App.ActiveWorkbook.Name)
               Assert.Empty(Meldungen)
               Schließe(ordner)
           End Sub)
    End Sub

#Region "Regeln"

    <Fact>
    Public Sub OhneSpeicherortBleibtDerDialogOffen()
        Im(Sub()
               ' An empty default folder leaves the dialog without a location, so OK shows the
               ' message instead of creating a project.
               Benutzereinstellungen.GetInstance().StandardOrdner = ""
               Dim mappen As Integer = App.Workbooks.Count
               Antworte(Of frmNeuesProjekt)(Sub(f)
                                                ' OK answers the message, and the inner answer is
                                                ' queued before OK is pressed, since the form is
                                                ' answered again while still open.
                                                Quittiere(DialogResult.OK)
                                                ' Still open after the message: the user cancels it.
                                                Antworte(Of frmNeuesProjekt)(Sub(g) g.btnCancel.PerformClick())
                                                f.btnOK.PerformClick()
                                            End Sub)
               Klick("neuesprojekt")
               Assert.Equal({"Bitte geben Sie einen Speicherort für das Projekt an!"}, Meldungen)
               ' No workbook was opened, so the count matches the one taken before.
               Assert.Equal(mappen, App.Workbooks.Count)
           End Sub)
    End Sub

    <Fact>
    Public Sub DerProjektnameWirdBereinigtUndEinBelegterOrdnerBekommtEinSuffix()
        Im(Sub()
               ' Leading and trailing spaces are dropped and '/' and ':' become '_', giving Halle
               ' 3_A_B for the folder and the files.
               NeuesProjekt(" Halle 3/A:B ")
               Dim ordner As String = Benutzereinstellungen.GetInstance().StandardOrdner
               Assert.True(File.Exists(Path.Combine(ordner, "Halle 3_A_B", "Halle 3_A_B.amxml")))
               Schließe(Path.Combine(ordner, "Halle 3_A_B"))
               ' The same name again in the same folder: the folder holds a project, so _1.
               Antworte(Of frmNeuesProjekt)(Sub(f)
                                                ' The file choice for btnLV is queued first, so the
                                                ' LV comes from lv90.d81.
                                                Antworte(Datei("lv90.d81"))
                                                f.btnLV.PerformClick()
                                                f.txtAN2.Text = "Halle 3/A:B"
                                                f.ValidateChildren()
                                                f.btnOK.PerformClick()
                                            End Sub)
               Klick("neuesprojekt")
               Assert.Empty(Meldungen)
               ' Only the folder gets the suffix _1; the project file and the Aufmaß keep the
               ' cleaned name.
               Assert.True(File.Exists(Path.Combine(ordner, "Halle 3_A_B_1", "Halle 3_A_B.amxml")))
               Assert.Equal("Halle 3_A_B_Aufmaß1.xls", App.ActiveWorkbook.Name)
               Assert.True(File.Exists(Path.Combine(ordner, "Halle 3_A_B_1", "Halle 3_A_B_Aufmaß1.xls")))
               Schließe(Path.Combine(ordner, "Halle 3_A_B_1"))
           End Sub)
    End Sub

    <Fact>
    Public Sub EineFremdeMappeImProjektordnerWirdGewarnt()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Post")
               ' A workbook saved into the project folder but never added to the project.
               Dim fremd As Excel.Workbook = App.Workbooks.Add()
               fremd.SaveAs(Path.Combine(ordner, "Notizen.xls"))
               fremd.Close()
               Dim warnung As String = "In diesem Ordner gibt es ein EPIC-Aufmaßmodul-Projekt, die geöffnete Datei ist jedoch nicht Teil des Projekts und verfügt über keine EPIC-Funktionalität!"
               ' With the project open, and with it closed (read from its file).
               For Each projektOffen In {True, False}
                   ' In the second pass no project workbook is open when Notizen.xls opens.
                   If Not projektOffen Then Schließe(ordner)
                   ' OK answers the warning, the only message expected in each pass; Meldungen is
                   ' cleared after each.
                   Quittiere(DialogResult.OK)
                   fremd = App.Workbooks.Open(Path.Combine(ordner, "Notizen.xls"))
                   Assert.Equal({warnung}, Meldungen)
                   Assert.False(Sichtbar("Projekt.Group"))
                   fremd.Close()
                   Meldungen.Clear()
               Next
           End Sub)
    End Sub

    <Fact>
    Public Sub DieProjektdateiWirdVollständigZurückgelesen()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Zoo")
               Antworte(Of frmProjektEigenschaften)(Sub(f)
                                                        ' A discount that is no number is refused and reset.
                                                        f.txtRabatt.Text = "zehn"
                                                        Quittiere(DialogResult.OK)
                                                        f.ValidateChildren()
                                                        Assert.Equal("0,00", f.txtRabatt.Text)
                                                        f.txtRabatt.Text = "12.5"
                                                        f.ValidateChildren()
                                                        f.btnOK.PerformClick()
                                                    End Sub)
               Klick("projekteinstellungen")
               Assert.Equal({"Der Projektrabatt muss numerisch sein."}, Meldungen)
               ' A second Aufmaß, so the read-back list has two entries.
               Klick("neuesaufmass")
               Dim prj As Projekt = Projekt.XmlDeserialize(Path.Combine(ordner, "Zoo.amxml"))
               Assert.Equal({"Zoo", "B-4711", "Zoo", "Haus A", "Meier"}, {prj.ProjektName, prj.AN1, prj.AN2, prj.BV1, prj.BV2})
               ' Startblatt stays at 1 and Rabatt reads 12.5, the value typed with a point.
               Assert.Equal(1, prj.Startblatt)
               Assert.Equal(12.5, prj.Rabatt)
               Assert.Equal({"Zoo_Aufmaß1.xls", "Zoo_Aufmaß2.xls"}, prj.GetAufmaßeArray.Select(Function(a) a.GetDateiname))
               Assert.Equal({"LV_Zoo.xls", "RL_Zoo.xls", "Forecast_Zoo.xls"},
                            {prj.GetLVName, prj.GetRLName, Path.GetFileName(prj.GetForecastPfad.Replace("\", "/"))})
               Assert.Equal("Layout klassisch", prj.GetLayout.Vorlage)
               Assert.Equal("1122PPPPI", prj.GetFormatter.GetMaskStringGAEB)
               Schließe(ordner)
           End Sub)
    End Sub

    <Fact>
    Public Sub DieAufmaßlisteDerProjekteinstellungen()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Markt")
               Dim fremd As String = Path.Combine(NeuerOrdner(), "Fremd.xls")
               File.Copy(Path.Combine(ordner, "Markt_Aufmaß1.xls"), fremd)
               Dim nummern As New List(Of String)
               Antworte(Of frmProjektEigenschaften)(Sub(f)
                                                        ' The only Aufmaß stays.
                                                        Quittiere(DialogResult.OK)
                                                        ' Deleting the only Aufmaß is refused with a message
                                                        ' answered by OK.
                                                        f.itemLöschen.PerformClick()
                                                        ' A file from elsewhere is copied in after it, as Aufmaß 2.
                                                        Antworte(fremd)
                                                        Quittiere(DialogResult.OK)
                                                        ' The file lies outside the project folder, so it is
                                                        ' copied in after the existing entry; OK answers the
                                                        ' copy notice.
                                                        f.itemEinfügenDanach.PerformClick()
                                                        ' Renamed, then Aufmaß 1 leaves the project and it moves up.
                                                        f.dgvTabelle.ClearSelection()
                                                        ' Row 1, the copied file, is renamed to Zwei.xls;
                                                        ' then row 0 is deleted, allowed now that two
                                                        ' entries exist.
                                                        f.dgvTabelle.Rows(1).Selected = True
                                                        AntworteEingabe("Datei umbenennen", "Zwei.xls")
                                                        f.itemUmbenennen.PerformClick()
                                                        f.dgvTabelle.ClearSelection()
                                                        f.dgvTabelle.Rows(0).Selected = True
                                                        f.itemLöschen.PerformClick()
                                                        For Each zeile As DataGridViewRow In f.dgvTabelle.Rows
                                                            ' Columns 0 and 1 are number and file name; the one
                                                            ' entry left is renumbered to 1.
                                                            nummern.Add(zeile.Cells(0).Value & " " & zeile.Cells(1).Value)
                                                        Next
                                                        ' Cancel closes the form, yet the asserts below find
                                                        ' the changes in the project file and on disk.
                                                        f.btnCancel.PerformClick()
                                                    End Sub)
               Klick("projekteinstellungen")
               Assert.Equal({"Dieses Aufmaß ist das einzige Aufmaß im Projekt und kann nicht gelöscht werden!",
                             "Die gewählte Datei befindet sich in einem anderen Ordner und wird jetzt in den Projektordner kopiert!"}, Meldungen)
               Assert.Equal({"1 Zwei.xls"}, nummern)
               Dim amxml As String = File.ReadAllText(Path.Combine(ordner, "Markt.amxml"))
               ' Line endings are unified first, so the expected fragment with vbLf matches a file
               ' written with CRLF.
               Assert.Contains("<Nummer>1</Nummer>" & vbLf & "      <Datum />" & vbLf & "      <Datei>Zwei.xls</Datei>", amxml.Replace(vbCrLf, vbLf))
               Assert.DoesNotContain("Markt_Aufmaß1.xls", amxml)
               Assert.True(File.Exists(Path.Combine(ordner, "Zwei.xls")))
               Assert.False(File.Exists(Path.Combine(ordner, "Fremd.xls")))
               ' Aufmaß 1 left the project but stays on disk.
               Assert.True(File.Exists(Path.Combine(ordner, "Markt_Aufmaß1.xls")))
           End Sub)
    End Sub

    <Fact>
    Public Sub OhneForecastUndOhneAufmaßMeldetDieNavigation()
        Im(Sub()
               Dim ordner As String = NeuesProjekt("Kino")
               Schließe(ordner)
               ' A project file as written without the setting KommentareSiemens: no Forecast.
               Dim amxml As String = Path.Combine(ordner, "Kino.amxml")
               Dim text As String = File.ReadAllText(amxml)
               ' anfang is where <Forecast> starts; the removed length runs to the end of
               ' </Forecast>, its index plus 11 characters minus anfang.
               Dim anfang As Integer = text.IndexOf("<Forecast>")
               File.WriteAllText(amxml, text.Remove(anfang, text.IndexOf("</Forecast>") + "</Forecast>".Length - anfang))
               ' Only the LV is opened, so no Aufmaß is open and the Forecast entry is gone.
               App.Workbooks.Open(Path.Combine(ordner, "LV_Kino.xls"))
               Quittiere(DialogResult.OK)
               Klick("forecastzeigen")
               ' Each message is answered with OK, and the LV stays the active workbook.
               Quittiere(DialogResult.OK)
               Klick("amzeigen")
               Assert.Equal({"Zu diesem Projekt gibt es keinen Forecast.", "Es ist noch kein Aufmaß zum Projekt geöffnet!"}, Meldungen)
               Assert.Equal("LV_Kino.xls", App.ActiveWorkbook.Name)
               Schließe(ordner)
           End Sub)
    End Sub

#End Region

    Private Shared Function Sichtbar(ByVal id As String) As Boolean
        ' Asks the add-in's visibility callback about the control with this id.
        Return AddIn.HandleControlsVisible(New Steuerelement(id))
    End Function

    ''' <summary>The open workbooks of a project folder.</summary>
    Private Shared Function Offen(ByVal ordner As String) As List(Of Excel.Workbook)
        ' wb.Path is compared in backslash form, so a folder given with '/' still matches.
        Dim pfad As String = ordner.Replace("/", "\")
        ' An exact folder match: workbooks in subfolders or elsewhere are left out.
        Return App.Workbooks.Cast(Of Excel.Workbook).Where(Function(wb) wb.Path = pfad).ToList()
    End Function

    ''' <summary>Closes the project's workbooks one by one as the user does, without saving.</summary>
    Private Shared Sub Schließe(ByVal ordner As String)
        ' Offen's list is built before the loop, so closing workbooks does not change what is
        ' iterated.
        For Each wb In Offen(ordner)
            ' Activate and then Saved = True, so each close runs as the user's would and never
            ' prompts.
            wb.Activate()
            wb.Saved = True
            wb.Close()
        Next
    End Sub

    ''' <summary>A ribbon that counts how often the add-in asks to redraw it.</summary>
    Private Class ZählendesBand
        Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI
        ''' <summary>
        ''' Counts Invalidate calls only; the per-control and tab calls do nothing.
        ''' </summary>
        Public Erneuert As Integer
        Public Sub Invalidate() Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.Invalidate
            Erneuert += 1
        End Sub
        Public Sub InvalidateControl(ControlID As String) Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.InvalidateControl
        End Sub
        Public Sub InvalidateControlMso(ControlID As String) Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.InvalidateControlMso
        End Sub
        Public Sub ActivateTab(ControlID As String) Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.ActivateTab
        End Sub
        Public Sub ActivateTabMso(ControlID As String) Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.ActivateTabMso
        End Sub
        Public Sub ActivateTabQ(ControlID As String, Namespc As String) Implements AufmassAddIn.OfficeCom.ComImport.IRibbonUI.ActivateTabQ
        End Sub
    End Class
End Class
