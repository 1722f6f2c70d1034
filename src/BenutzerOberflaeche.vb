' Connects an Excel session to the project controller. It listens for every workbook Excel opens,
' and it attaches save, close, activation and cell-change handlers to workbooks that belong to a
' project. Most entry points follow the same steps: refuse to act while a cell is being edited,
' check that the active workbook belongs to the project, switch off Excel events and usually
' screen updating, hand the real work to the shared Projektsteuerung instance, and restore the
' Excel flags in a Finally block. Derived classes supply the MustOverride hooks, which are called
' after imports, activations and closes to refresh the lists and the menu.
Partial Public MustInherit Class BenutzerOberflaeche


#Region "Fehlervermeidung beim Start"
    ''' <summary> Konstruktor versucht Freischaltungsdaten aus Registry zu laden. 
    ''' Wird allerdings Fehlschlagen bei Getrennten Modulen, daher MustInherit um Erben zu erzwingen
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' Field initializers for m_logger and m_freischaltung run before this body, so both are
        ' usable here. On an Excel version below 11 the window is hidden and neither m_Application
        ' nor m_controler is assigned. As a result no WorkbookOpen events arrive, and later calls
        ' through m_controler would meet Nothing. The same holds when any step inside the Try
        ' throws before m_Application is assigned: the error is reported, but the instance stays
        ' without an event source.
        If GlobaleVariablen.g_ExcelApplication.Version < 11 Then
            ' The window is hidden first and the error is sent afterwards; nothing else in the
            ' constructor runs on this path.
            GlobaleVariablen.g_ExcelApplication.Visible = False
            m_logger.SendeNutzerNachricht("Dieses Aufmaßmodul läuft erst ab Excel Version 11.0 (Excel 2003)!", Nachrichtensteuerung.NachrichtenStil.Fehler)


        Else
            ' SchreibeAblaufdatum is called with 7 before the last-start date is recorded. Both
            ' run before IstUnbegrenztFreigeschaltet and IstFreigeschaltet are queried below, so
            ' those queries come after the writes.
            Try

                'setze Ablaufdatum
                m_freischaltung.SchreibeAblaufdatum(7)
                m_freischaltung.SchreibeDatumLetzterStart() 'Damit künstliches vorverlegen des Ablaufdatums verhindert wird
                ' The unlimited flag is cached in a field here and is read again only in
                ' FreischaltenClick.
                m_freigeschaltetUnbegrenzt = m_freischaltung.IstUnbegrenztFreigeschaltet()

                ' The trial-expiry notice appears only when the licence check fails and the user
                ' setting for that notice is on. The line continuation makes the whole message
                ' call the body of this single-line If.
                If (Not m_freischaltung.IstFreigeschaltet()) AndAlso Benutzereinstellungen.GetInstance.TestzeitraumMeldungZeigen Then _
                    m_logger.SendeNutzerNachricht("Der Testzeitraum des EPIC 64Bit Aufmaßmoduls 2.0 ist abgelaufen." &
                                                  " Zum Kauf eines Lizenzschlüssels wenden Sie sich bitte an Ihren " &
                                                  "Software-Vertreiber. Falls diese Meldung nicht mehr angezeigt werden " &
                                                  "soll, deaktivieren Sie die entsprechende Option im Menü unter " &
                                                  "EPIC Einstellungen.", Nachrichtensteuerung.NachrichtenStil.Hinweis)


                ' Assigning the WithEvents field is what connects HandleWorkbookOpen to Excel.
                ' Because it comes after the licence steps, an exception in those steps leaves the
                ' handler unconnected.
                m_Application = GlobaleVariablen.g_ExcelApplication
                ' The controller is created last; every event handler and menu action in the class
                ' calls into this one instance.
                m_controler = New Projektsteuerung


            Catch comEx As System.Runtime.InteropServices.COMException
                ' COM failures from Excel get their own Catch but are handled like other
                ' exceptions: a user message with the full exception text plus a debug exception
                ' entry.
                m_logger.SendeNutzerNachricht("Error accessing Excel: " & comEx.ToString, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(comEx)

            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Error: " & ex.ToString, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            End Try

        End If
    End Sub

#End Region

#Region "Member"

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on HandleWorkbookOpen fires for the application
    ''' stored here. It stays Nothing when the constructor does not reach its assignment.
    ''' </summary>
    Protected WithEvents m_Application As ExcelApplication
    ''' <summary>
    ''' Both this and m_freischaltung come from GetInstance in field initializers, which run before
    ''' the constructor body that already uses them.
    ''' </summary>
    Protected m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance
    ''' <summary>
    ''' Created in the constructor; all workbook-level work is delegated to it, and it stays Nothing
    ''' on the early constructor paths.
    ''' </summary>
    Protected m_controler As Projektsteuerung
    Protected m_freischaltung As Freischaltung = Freischaltung.GetInstance()
    ''' <summary>
    ''' Cached result of IstUnbegrenztFreigeschaltet, set in the constructor and again after the
    ''' unlock dialog.
    ''' </summary>
    Protected m_freigeschaltetUnbegrenzt As Boolean

    ''' <summary>
    ''' Hooks for derived classes. The fill methods are called after LV or room imports and new
    ''' projects. MenüAktualisieren is called after activation, deactivation, closes, settings
    ''' changes and the unlock dialog.
    ''' </summary>
    Protected MustOverride Sub PositionsAuswahlfeldFüllen()
    Protected MustOverride Sub RaumAuswahlfeldFüllen()
    Protected MustOverride Sub AuswahlfelderLöschen()
    Protected MustOverride Sub MenüAktualisieren()
#End Region

#Region "Excel Event Handler"

    ' Handle Excel Ereignisse
    Private Sub HandleWorkbookOpen(ByVal i_wb As Microsoft.Office.Interop.Excel.Workbook) Handles m_Application.WorkbookOpen

        ' Runs for every workbook Excel opens, because it handles the application-level
        ' WorkbookOpen event. Unlicensed sessions leave before the Excel flags are touched.
        ' Otherwise events and screen updating are off for the whole body and are restored in
        ' Finally, including on the Exit Sub paths inside the Try.
        m_logger.SendeDebugNachricht("GUI", "HandleWorkbookOpen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        ' This check sits outside the Try, so its early exit skips the Finally and leaves events,
        ' screen updating and the status display as they were.
        If Not m_freischaltung.IstFreigeschaltet Then
            m_logger.SendeDebugNachricht("GUI", "Nicht freigeschaltet", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Exit Sub
        End If

        ' With events off, workbook operations done by the controller below do not raise nested
        ' events into this class while the open is in progress.
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

        Try

            m_logger.SendeDebugNachricht("GUI", "Prüfe Arbeitsmappe " & i_wb.FullName, Nachrichtensteuerung.NachrichtenStil.Hinweis)

            Dim dateipfad As String = ""

            ' Two cases follow: either the workbook's project is already loaded, or it is not and
            ' a project file has to be found and opened first.
            If m_controler.IstProjektOffen(i_wb) Then

                m_logger.SendeDebugNachricht("GUI", "Projekt ist geöffnet", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                'Projekt schon offen 
                If m_controler.GehörtDateizuProjekt(i_wb) Then
                    'Prüfe ob dazugehörend
                    m_logger.SendeDebugNachricht("GUI", "Datei gehört zu Projekt", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    'Ja, frage ob Aufmaß LV oder Raumliste und füge das Ereignis "pro-aktiv" ein   
                    Select Case m_controler.GetWorkbookTyp(i_wb)

                        ' GetWorkbookTyp picks which controller method registers the workbook with
                        ' the open project. A type outside these four cases registers nothing, but
                        ' the workbook still gets the handlers below.
                        Case Projekt.WorkbookTyp.Aufmaß
                            m_logger.SendeDebugNachricht("GUI", "Datei ist ein Aufmaß", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                            ' Aufmaß
                            m_controler.AufmaßZuProjektÖffnen(i_wb)

                        Case Projekt.WorkbookTyp.LV
                            m_logger.SendeDebugNachricht("GUI", "Datei ist ein LV", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                            ' LV
                            m_controler.LVZuProjektÖffnen(i_wb)

                        Case Projekt.WorkbookTyp.RL
                            m_logger.SendeDebugNachricht("GUI", "Datei ist eine RL", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                            ' RL
                            m_controler.RLZuProjektÖffnen(i_wb)

                        Case Projekt.WorkbookTyp.Forecast
                            m_logger.SendeDebugNachricht("GUI", "Datei ist ein Forecast", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                            ' Forecast--> nur Handle Activate
                            m_controler.ForecastZuProjektÖffnen(i_wb)

                    End Select

                    ' Handlers are attached after registration, so the workbook's save, close,
                    ' change and activation events reach the class only once the controller knows
                    ' the file. EventHandlerHinzufügen removes earlier registrations first, so a
                    ' repeated open does not double them.
                    m_logger.SendeDebugNachricht("GUI", "Datei erhält Ereignisse", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    EventHandlerHinzufügen(i_wb)
                    m_logger.SendeDebugNachricht("GUI", "Datei hat Ereignisse", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                    'kein weiterer Handle Activate notwendig, weil openworkbook automatisch aktivieirt
                Else
                    ' A workbook outside the open project gets only a warning and no handlers, so
                    ' its saves and closes go through Excel unchanged.
                    m_logger.SendeDebugNachricht("GUI", "Datei nicht Teil des Projekts", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    ' Nein, weise auf mangelnde Funktionalität hin 
                    m_logger.SendeNutzerNachricht(Nachrichtensteuerung.WarnungKeineFunktionalität(), Nachrichtensteuerung.NachrichtenStil.Warnung)
                    ' non Aufmaß module work book --> do nothing
                End If

            Else    'Projekt ist noch geschlossen


                ' The project for this workbook is not loaded yet, so a project file has to be
                ' located before anything can be registered.
                m_logger.SendeDebugNachricht("GUI", "Projekt zu Datei ist geschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)


                ' The return value chooses the path, as the log texts show: 0 means no project
                ' file, 1 one file, 2 several files, and -1 an older file format. dateipfad is
                ' passed along to the open step below. A value not listed here has no Case and
                ' also falls through to the open step.
                Select Case m_controler.FindeProjektdatei(i_wb, dateipfad)
                    Case 0


                        m_logger.SendeDebugNachricht("GUI", "Keine Projektdatei gefunden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                        ' Exit Sub inside the Try still runs the Finally, which closes the status
                        ' and switches events and screen updating back on.
                        Exit Sub
                        ' Nein keine "gültige" Projektdatei gefunden.

                    Case 1

                        ' For one match dateipfad is not changed here; DateiÖffnen below receives
                        ' whatever FindeProjektdatei left in it.
                        m_logger.SendeDebugNachricht("GUI", "Projektdatei gefunden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                        'Nur eine Projektdatei gefunden, kann  aber auch schon geöfnet sein!!
                        ' alles unten erledigt


                    Case 2

                        ' With several candidates the user picks one, starting in the workbook's
                        ' own folder. Cancelling ends the handler without opening a project and
                        ' without attaching handlers to the workbook.
                        m_logger.SendeDebugNachricht("GUI", "Mehrere Projektdateien gefunden", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                        'Mehrere Dateien gefunden überlassen wir es dem Benutzer welchen zu wählen 
                        Dim dlg As New System.Windows.Forms.OpenFileDialog

                        dlg.InitialDirectory = i_wb.Path
                        dlg.Filter = "Aufmaß-Projektdateien (*.amxml)|*.amxml|Alle Dateien (*.*)|*.*"
                        dlg.Title = "Aufmaßmodul-Projektdatei auswählen"

                        If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If

                        ' After the dialog closes the Excel window is refreshed, and the chosen
                        ' path then replaces whatever the search left in dateipfad.
                        GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()

                        dateipfad = dlg.FileName
                        'alles unten erledigt

                    Case -1

                        ' Older project files are not opened here. The user is told to use the
                        ' import function, and the handler leaves through the Finally block.
                        m_logger.SendeDebugNachricht("GUI", "Alte Projektdatei gefunden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                        m_logger.SendeNutzerNachricht("Aufmaße, die mit Version 1.2 oder älter erstellt wurden, " &
                                                      "können nicht direkt mit Version 2.0 bearbeitet werden. Bitte " &
                                                      "nutzen Sie die 'Projekt importieren' Funktion!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                        Exit Sub

                End Select


                'Projekt öffnen
                m_logger.SendeDebugNachricht("GUI", "Projekt wird geöffnet", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                ' The status text is set here; the SchließeBerechnungsStatus call in Finally
                ' closes it on every exit from the Try.
                m_logger.AktualisiereBerechnungsStatus("Projekt wird geöffnet")


                'Version 2.0 und höher XML 

                If m_controler.DateiÖffnen(i_wb, dateipfad) = Projektsteuerung.AufmaßÖffnenResultat.OhneEvents Then
                    'Reine Aufnahme da Öffnen aufgrund corrupt abgebrochen wurde! Kein Event weil Dateien fehlen
                    m_logger.SendeDebugNachricht("GUI", "Datei ohne Events geöffnet", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    Exit Sub
                End If

                'Allerletzte Aktion Events anmelden

                m_logger.SendeDebugNachricht("GUI", "Datei erhält Events", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                ' Registration is the last step, after the project has been opened. When
                ' DateiÖffnen reported OhneEvents the handler has already left, and the workbook
                ' gets no handlers.
                EventHandlerHinzufügen(i_wb)
                m_logger.SendeDebugNachricht("GUI", "Öffnen abgeschlossen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            End If
        Catch ex As Exception

            ' A failure is written to debug output twice and also shown to the user; the Finally
            ' block still restores the Excel flags.
            m_logger.SendeDebugNachricht("GUI", "Unbehandelter Fehler: WorkbookOpen Event: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Hinweis)
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: WorkbookOpen Event: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("WorkbookOpen Event", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally

            ' Closing the status and switching events and screen updating back on happen on every
            ' path through the Try, including each Exit Sub case.
            m_logger.SchließeBerechnungsStatus()
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

        End Try


    End Sub

    ''' <summary>
    ''' Attached per workbook by EventHandlerHinzufügen. It saves the active workbook through
    ''' DateiSpeichernSchließen without closing it, passing SaveAsUI so a Save As request opens the
    ''' file name prompt. It then sets cancel so Excel does not run its own save on top. If saving
    ''' throws first, cancel keeps its incoming value and Excel continues with its own save.
    ''' </summary>
    Private Sub HandleWorkbookBeforeSave(ByVal SaveAsUI As Boolean, _
                                          ByRef cancel As Boolean)

        'Ereignisse vorübergehen deaktivieren
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

        Try
            ' The status display opened here is closed in the Finally block together with the
            ' restored Excel flags.
            m_logger.ZeigeBerechnungsStatus()
            m_logger.ZeigeBerechnungsStatus()
            m_logger.SendeDebugNachricht("GUI", "AufmaßBeforeSave Event, Speichern Unter=" & SaveAsUI.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
            ' The workbook saved is the active one, since the handler has no workbook parameter.
            ' blnClosing False keeps the workbook open after the save.
            DateiSpeichernSchließen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, False, True, SaveAsUI)

            'Dies verhindert den automatischen Speichervorgang
            cancel = True

        Catch ex As Exception

            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: WorkbookBeforeSave Event: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("AufmaßBeforeSave Event", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally

            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            m_logger.SchließeBerechnungsStatus()

        End Try

    End Sub

    ''' <summary>
    ''' Also called directly after closes, imports and new workbooks to force a refresh. It reads
    ''' the active workbook and, when that workbook belongs to the project, passes it to the
    ''' controller's HandleWorkbookDeactivate before the derived class refreshes the menu. Events
    ''' are off from the start, but only the menu refresh sits inside the Try whose Finally turns
    ''' them back on.
    ''' </summary>
    Private Sub HandleWorkbookActivate()

        Dim wbOld As Microsoft.Office.Interop.Excel.Workbook = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            ' The controller receives the workbook read at the start of this method, taken before
            ' events were switched off.
            m_controler.HandleWorkbookDeactivate(wbOld)
        End If

        Try
            MenüAktualisieren()

        Catch ex As Exception

            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: HandleWorkbookActivate: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("HandleWorkbookActivate", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True

        End Try

    End Sub

    ''' <summary>
    ''' Only logs and asks the derived class to refresh its menu. WorkbookSchließen and
    ''' Auswertung_Click also call it directly.
    ''' </summary>
    Private Sub HandleWorkbookDeactivate()
        m_logger.SendeDebugNachricht("HandleWorkbookDeactivate", "Deactivate", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        MenüAktualisieren()

    End Sub

    ''' <summary>
    ''' Meldet die Ereignisse einer Projektdatei an. Vorher werden sie abgemeldet, so dass sie auch bei
    ''' mehrfachem Aufruf nur einmal ankommen.
    ''' </summary>
    Private Sub EventHandlerHinzufügen(ByVal i_wb As Microsoft.Office.Interop.Excel.Workbook)
        ' Removing first makes the method idempotent: after any number of calls, each of the five
        ' handlers is attached to this workbook once.
        EventHandlerLöschen(i_wb)
        ' The workbook events are reached through the WorkbookEvents_Event interface of the
        ' interop object, which is why the workbook is cast before the handlers are wired.
        Dim ereignisse As Microsoft.Office.Interop.Excel.WorkbookEvents_Event = CType(i_wb, Microsoft.Office.Interop.Excel.WorkbookEvents_Event)
        AddHandler ereignisse.BeforeSave, AddressOf HandleWorkbookBeforeSave
        AddHandler ereignisse.SheetChange, AddressOf HandleWorkbookSheetChange
        AddHandler ereignisse.BeforeClose, AddressOf HandleWorkbookBeforeClose
        AddHandler ereignisse.Activate, AddressOf HandleWorkbookActivate
        AddHandler ereignisse.Deactivate, AddressOf HandleWorkbookDeactivate
    End Sub

    ''' <summary>
    ''' Keep this list in step with EventHandlerHinzufügen. A handler added there but not removed
    ''' here would end up attached twice after a second registration. DateiSpeichernSchließen also
    ''' calls this to detach a workbook after Save As.
    ''' </summary>
    Private Sub EventHandlerLöschen(ByVal i_wb As Microsoft.Office.Interop.Excel.Workbook)
        Dim ereignisse As Microsoft.Office.Interop.Excel.WorkbookEvents_Event = CType(i_wb, Microsoft.Office.Interop.Excel.WorkbookEvents_Event)
        RemoveHandler ereignisse.BeforeSave, AddressOf HandleWorkbookBeforeSave
        RemoveHandler ereignisse.SheetChange, AddressOf HandleWorkbookSheetChange
        RemoveHandler ereignisse.BeforeClose, AddressOf HandleWorkbookBeforeClose
        RemoveHandler ereignisse.Activate, AddressOf HandleWorkbookActivate
        RemoveHandler ereignisse.Deactivate, AddressOf HandleWorkbookDeactivate
    End Sub


    ''' <summary>
    ''' Handles cell edits in registered workbooks. An edit that leaves the whole target empty
    ''' resets the font color and reports the deletion to the controller. Any other edit is
    ''' validated cell by cell through DateiSheetChange, which sets ColorIndex 3 on rejected cells
    ''' and ColorIndex 1 on accepted ones. Workbook structure protection is lifted for the duration,
    ''' and sheet protection only around color changes when needed.
    ''' </summary>
    Private Sub HandleWorkbookSheetChange(ByVal i_sh As Object, ByVal i_target As Microsoft.Office.Interop.Excel.Range)


        m_logger.SendeDebugNachricht("GUI", "WorkbookSheetChange Event, Zelle: " & i_target.Cells.Address, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        ' Events are off so that cells written during validation or deletion do not raise
        ' SheetChange into this handler again.
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        ' Records whether structure protection was removed here, so only a workbook that was
        ' protected on entry is protected again.
        Dim protectStructure As Boolean = False


        Try
            m_logger.SendeDebugNachricht("GUI", "WorkbookSheetChange Event, Zelle: " & i_target.Cells.Address, Nachrichtensteuerung.NachrichtenStil.Hinweis)


            Dim isMultiCellChange As Boolean

            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet

            ' The workbook is taken from the target's worksheet parent rather than from the event
            ' sender.
            wb = i_target.Worksheet.Parent
            If wb.ProtectStructure Then
                protectStructure = True
                wb.Unprotect()
            End If



            sheet = i_sh

            ' CountA counts the non-empty cells in the target, so 0 means every changed cell is
            ' now empty, as after pressing Delete on a selection. A single remaining value in a
            ' multi-cell target sends the whole range down the validation path instead.
            If GlobaleVariablen.g_ExcelApplication.WorksheetFunction.CountA(i_target) = 0 Then
                'Zelle wurde geleert
                If Not sheet.ProtectionMode Then
                    ' The color is first written directly. Only if Excel refuses the write is the
                    ' sheet unprotected around a second attempt and then protected again.
                    Try
                        i_target.Font.ColorIndex = 1 '---> Zelle eingeben und -Entf drücken
                    Catch
                        sheet.Unprotect()
                        i_target.Font.ColorIndex = 1 '---> Zelle eingeben und -Entf drücken
                        sheet.Protect()
                    End Try
                Else
                    ' With ProtectionMode set, the sheet is unprotected before the change and
                    ' protected again afterwards, without first trying the write.
                    sheet.Unprotect()
                    i_target.Font.ColorIndex = 1
                    sheet.Protect()
                End If

                ' Screen updating is off only around the controller call for deletions; the
                ' validation path below leaves it as it is.
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
                ' DateiSheetChangeLoeschen receives the whole emptied range at once, unlike the
                ' per-cell validation below.
                m_controler.DateiSheetChangeLoeschen(wb, i_sh, i_target)
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            Else
                'Prüfe ob einzelzellige Änderung 
                If i_target.Cells.Count > 1 Then
                    ' The flag tells the controller that a cell belongs to a larger change. For
                    ' example, pasting into A1:B2 gives Count 4 and every call receives True,
                    ' while editing one cell passes False.
                    isMultiCellChange = True
                Else
                    isMultiCellChange = False
                End If


                ' A StopSheetChangeException ends the loop early, and cells not yet visited keep
                ' their previous color. The Catch also resets Excel's cut/copy mode.
                Try

                    ' Every cell is validated on its own, and the Boolean result of
                    ' DateiSheetChange alone decides the font color.
                    For Each cell As Microsoft.Office.Interop.Excel.Range In i_target
                        'Durchlaufe alle Zellen im Bereich und prüfe ob die Eingaben zulässig sind

                        If Not m_controler.DateiSheetChange(wb, i_sh, cell, isMultiCellChange) Then
                            ' The color is tried without touching protection first. The fallback
                            ' unprotects the sheet, sets the color and protects it again.
                            Try
                                'text nicht valide --> färben in rot

                                cell.Font.ColorIndex = 3


                            Catch
                                'Prüfe ob geschützt --> Entschützen und färben in rot
                                sheet.Unprotect()
                                cell.Font.ColorIndex = 3
                                sheet.Protect()

                            End Try

                        Else
                            Try
                                'text valide --> Standardfarbe
                                cell.Font.ColorIndex = 1

                            Catch
                                'Prüfe ob geschützt --> Entschützen und Standardfarbe setzen
                                sheet.Unprotect()
                                cell.Font.ColorIndex = 1
                                sheet.Protect()

                            End Try

                        End If
                    Next cell

                Catch esc As GlobaleVariablen.StopSheetChangeException
                    ' Benutzer hat ENT gedrückt wärend die Makros arbeiten

                    m_Application.CutCopyMode = CType(0, Microsoft.Office.Interop.Excel.XlCutCopyMode)

                End Try


            End If

            ' After the cells are handled, the controller updates the sheet-level error color.
            ' This runs on the deletion path as well.
            m_controler.SheetFehlerFarbeAktualisieren(wb, i_sh)
            sheet = Nothing



            ' Structure protection is put back only when it was on at the start of the handler.
            If protectStructure Then
                wb.Protect()
            End If


        Catch ex As Exception

            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: WorkbookSheetChange Event: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("WorkbookSheetChange Event", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally

            ' Events and screen updating are switched back on whichever path the handler took.
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
        End Try

    End Sub

#End Region

#Region "Hilfsmethoden"
    ''' <summary>
    ''' Asks the controller whether the active workbook's measurement is closed, answering False
    ''' when no workbook is active. AufmassAbschließenClick uses the answer to toggle the state.
    ''' </summary>
    Protected Function IstAufmassAbgeschlossen() As Boolean
        If GlobaleVariablen.g_ExcelApplication.ActiveWorkbook Is Nothing Then Return False 'Sonst steigt Excel aus
        Return m_controler.IstAufmassAbgeschlossen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)
    End Function

    ''' <summary>
    ''' Protected, for use by derived classes. It returns the controller's type for the active
    ''' workbook, or WorkbookTyp.Kein when none is open.
    ''' </summary>
    Protected Function GetWorkbookTyp() As Projekt.WorkbookTyp

        If GlobaleVariablen.g_ExcelApplication.ActiveWorkbook Is Nothing Then _
            Return Projekt.WorkbookTyp.Kein 'Sonst steigt Excel aus

        Return m_controler.GetWorkbookTyp(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)
    End Function
#End Region


#Region "Speichern - Schließen"

    ''' <summary>
    ''' Saves wb through the controller and optionally closes it. With bSaveAsUI the user picks a
    ''' target through Excel's GetSaveAsFilename, whose cancel result reads as the text False, and
    ''' an existing target needs an explicit overwrite confirmation. Without bSaveAsUI,
    ''' DateiSpeichern saves in place. The result is True only when a Save As target was chosen and
    ''' the save ran. A plain save leaves filterString at False and returns False, and cancelling a
    ''' prompt returns False without closing.
    ''' </summary>
    Private Function DateiSpeichernSchließen(ByRef wb As Microsoft.Office.Interop.Excel.Workbook, _
                                             ByVal blnClosing As Boolean, _
                                             Optional ByVal bySave As Boolean = False, _
                                             Optional ByVal bSaveAsUI As Boolean = False _
                                             ) As Boolean
        'Versucht die Datei zu Speichern, Besteht kein Dateipfad öffnet sich der Speichern Unter Dialog
        'Bricht der Benutzer ab, so wird geschlossen ohne zu Speichern, War speicher erfolgreich wird
        'die Datei geschlossen

        Dim filterString As String = "False"
        ' Set once the user confirms overwriting, which ends the loop below.
        Dim replace As Boolean = False

        If bSaveAsUI Then
            ' The first prompt starts from the workbook's full path and offers only the .xls
            ' filter.
            filterString = GlobaleVariablen.g_ExcelApplication.GetSaveAsFilename(wb.FullName, "Microsoft Excel-Arbeitsmappe (*.xls),*.xls", 1, "Speichern unter").ToString()

            ' Cancelling here returns before anything is saved or closed, even when blnClosing is
            ' True.
            If filterString = "False" Then Return False
        End If

        If bSaveAsUI Then
            ' Loops while the chosen file exists and has not been confirmed. Answering No reopens
            ' the prompt from the workbook's name, and cancelling that prompt leaves with the
            ' default result False. Answering Yes sets replace. A newly chosen name that does not
            ' exist also ends the loop.
            While (IO.File.Exists(filterString) AndAlso Not replace)

                If m_logger.ErwarteNutzerAntwort("Die Datei ist bereits vorhanden. Soll die Datei überschrieben werden?", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                    filterString = GlobaleVariablen.g_ExcelApplication.GetSaveAsFilename(wb.Name, "Microsoft Excel-Arbeitsmappe (*.xls),*.xls", 1, "Speichern unter").ToString()
                    If filterString = "False" Then Exit Function
                Else
                    replace = True
                End If

            End While
            ' Excel alerts are suppressed during the controller's save-as and switched on again
            ' right after it.
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False

            ' When the controller reports OhneEvents for the saved copy, the handlers are removed
            ' from wb and the menu is refreshed, so later events of that workbook no longer reach
            ' this class.
            If m_controler.DateiSpeichernUnter(wb, filterString) = Projektsteuerung.AufmaßÖffnenResultat.OhneEvents Then
                EventHandlerLöschen(wb)
                MenüAktualisieren()
            End If

            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True

        Else

            ' Without Save As the controller saves in place, and filterString stays at its initial
            ' text, so the function returns False.
            m_controler.DateiSpeichern(wb)


        End If


        ' Closing follows either kind of save and goes through WorkbookSchließen, which also
        ' updates activation and the menu.
        If blnClosing Then WorkbookSchließen(wb)

        Return filterString <> "False"

    End Function

    ''' <summary>
    ''' Replaces Excel's close for project workbooks. It asks about unsaved changes, saves or closes
    ''' through this class, and sets Cancel to True at the end, so Excel's own close is suppressed
    ''' on the normal path. Cancel is set to False only when an exception occurs, which lets Excel
    ''' continue with its own close. The workbook acted on is the active one, because the handler
    ''' has no workbook parameter.
    ''' </summary>
    Private Sub HandleWorkbookBeforeClose(ByRef Cancel As Boolean)
        'Fragt nach dem Speichern der Datei

        Dim curWb As Microsoft.Office.Interop.Excel.Workbook = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook

        ' When the active workbook is not a project file, the close is cancelled and this method
        ' returns before touching the Excel flags.
        If Not m_controler.GehörtDateizuProjekt(curWb) Then
            'Handle aktivieren nicht notwenig
            Cancel = True
            Exit Sub
        End If
        'Ereignisse vorübergehen deaktivieren
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

        Try
            Dim dateiname As String
            'Ist Datei veränder dann fragen ob speichern

            m_logger.ZeigeBerechnungsStatus()
            ' The full name is kept before any close, because it is added to the recent files list
            ' after the workbook may already be gone.
            dateiname = curWb.FullName
            m_logger.SendeDebugNachricht("GUI", "WorkbookBeforeClose Event " & curWb.FullName, Nachrichtensteuerung.NachrichtenStil.Hinweis)

            ' A workbook Excel reports as saved is closed without a question; otherwise the user
            ' chooses between saving, discarding and cancelling.
            If Not curWb.Saved Then

                'Datei geändert Frage speichern.
                Select Case m_logger.ErwarteNutzerAntwort("Sollen die Änderungen in der Datei " & curWb.Name & " gespeichert werden?", Nachrichtensteuerung.AntwortArt.JaNeinAbbrechen)
                    ' Cancelling leaves the workbook open, and the final Cancel = True stops
                    ' Excel's close as well.
                    Case Nachrichtensteuerung.Antwort.Abbrechen
                        'Tue Nichts

                    Case Nachrichtensteuerung.Antwort.Ja
                        'Speichern prüfen ob Schreibgeschützt
                        If (GetAttr(curWb.FullName) And FileAttribute.ReadOnly) = FileAttribute.ReadOnly Then

                            ' A read-only file on disk, tested through its file attribute, forces
                            ' the Save As path. The workbook closes afterwards unless the user
                            ' cancels a prompt.
                            m_logger.SendeNutzerNachricht("", "Die Datei ist schreibgeschützt und muss unter einem anderen Namen gespeichert werden!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                            DateiSpeichernSchließen(curWb, True, True, True) 'LV ist schreibgeschützt speichern unter
                        Else
                            ' A writable file is saved in place and then closed; bSaveAsUI keeps
                            ' its default False here.
                            DateiSpeichernSchließen(curWb, True)
                        End If

                    Case Nachrichtensteuerung.Antwort.Nein
                        ' Choosing No closes the workbook without saving; WorkbookSchließen hands
                        ' the project side to the controller's DateiSchließen.
                        WorkbookSchließen(curWb)

                End Select
            Else

                ' An unchanged workbook closes directly without a question.
                WorkbookSchließen(curWb)

            End If

            ' Add to MRU if closed manually
            GlobaleVariablen.g_ExcelApplication.RecentFiles.Add(dateiname)
        Catch ex As Exception


            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: WorkbookBeforeClose Event: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("WorkbookBeforeClose Event", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)
            ' Cancel False on error lets Excel close the workbook by itself. Exit Sub runs the
            ' Finally and skips the final Cancel = True.
            Cancel = False
            Exit Sub

        Finally

            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            ' The active menu bar is made visible again after every close attempt that passed the
            ' project check.
            GlobaleVariablen.g_ExcelApplication.CommandBars.ActiveMenuBar.Visible = True


            m_logger.SchließeBerechnungsStatus()

        End Try

        'Muss in einem weiteren Bereich damit der Speichermodulus nicht gestört wird (Deaktivieren)

        Cancel = True
    End Sub

    ''' <summary>
    ''' Closes a project workbook through the controller. The deactivate handler first refreshes the
    ''' menu, and events are off during DateiSchließen so events raised by the close do not reach
    ''' these handlers. Afterwards another open workbook is refreshed through
    ''' HandleWorkbookActivate, or, when none is left, only the menu is refreshed.
    ''' </summary>
    Private Sub WorkbookSchließen(ByVal i_wb As Microsoft.Office.Interop.Excel.Workbook)

        ' Call deactivate handler
        HandleWorkbookDeactivate()

        ' Events are switched off and on around the controller call without a Try, so an exception
        ' in DateiSchließen leaves them off until a caller's Finally restores them.
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False

        'Lösche Eventhandler der einzulöschenden datei
        m_controler.DateiSchließen(i_wb)
        GlobaleVariablen.g_ExcelApplication.EnableEvents = True
        ' Count is read after the close, so 0 means the closed workbook was the last one open.
        If GlobaleVariablen.g_ExcelApplication.Workbooks.Count > 0 Then
            ' Es gibt noch mehr offene dateien: Erzwinge "reaktion"
            HandleWorkbookActivate()
        Else
            ' Keine Dateien mehr offen
            MenüAktualisieren()
        End If

    End Sub

    ''' <summary>
    ''' Opens the project settings for the active workbook through the controller. Afterwards the
    ''' derived class refills the position list and refreshes the menu.
    ''' </summary>
    Protected Sub ProjektEinstellungenClick()
        ' Every menu action starts this way: Eingabeprüfung returns True while Excel is in cell
        ' edit mode, and the action then does nothing.
        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: Einstellungen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            ' Events stay off while the settings dialog and any resulting changes run, and the
            ' Finally block switches them back on.
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try


                m_controler.ProjektEinstellungen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)
                'LV könnten neu Importiert worden sein
                PositionsAuswahlfeldFüllen()
                MenüAktualisieren()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: Projekteinstellungen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht(ex.Message, "Einstellungen Click", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Copies comments into the room field for the active project workbook after asking whether
    ''' existing remark values are overwritten or the comments are appended with a star.
    ''' </summary>
    Protected Sub KommentareInRaumfeldUebernehmenClick()
        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: KommentareInRaumfeldÜbernehmen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            ' Events are off during the question and the copy; the Finally block turns them on
            ' again on every path.
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try

                Dim antwort As Nachrichtensteuerung.Antwort

                ' Füge Kommentar "*Text" in Raumfeld ein, wenn klein, sonst überschreiben 

                antwort = m_logger.ErwarteNutzerAntwort("Sollen vorhandene Werte in den Bemerkungsfeldern überschrieben werden? Bei 'Nein' werden die Kommentare mit einem '*' angehangen.", Nachrichtensteuerung.AntwortArt.JaNeinAbbrechen)

                ' Abbrechen returns from inside the Try, so the Finally still switches events back
                ' on.
                If antwort = Nachrichtensteuerung.Antwort.Abbrechen Then Exit Sub

                ' The overwrite flag True is passed only when the answer's value equals 0. Every
                ' other remaining answer, including Nein, passes False.
                If antwort = 0 Then
                    m_controler.KommentareInRaumfeldUebernehmen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, True)
                Else
                    m_controler.KommentareInRaumfeldUebernehmen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, False)
                End If


                ' The menu is refreshed after the copy, as the other workbook-changing actions do.
                MenüAktualisieren()


            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: KommentareInRaumfeldÜbernehmen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht(ex.Message, "KommentareInRaumfeldÜbernehmen Click", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If
    End Sub

#End Region

#Region "BenutzerAktionen"

    ''' <summary>
    ''' Builds a new project from earlier measurement files chosen in frmImport. It reads the LV and
    ''' the room list from the selected entries, creates a unique project folder and hands
    ''' everything to the controller's ImportiereProjekt. It then attaches handlers to the resulting
    ''' active workbook and lists entries that could not be imported. A stopwatch logs the total
    ''' duration in the Finally block, also after a cancel or an error.
    ''' </summary>
    Protected Sub ProjektImportierenClick()

        If Eingabeprüfung() Then Exit Sub

        Dim klimaStopUhr As New System.Diagnostics.Stopwatch()
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        Dim frm As frmImport = Nothing

        Try

            frm = New frmImport
            Dim resultat As System.Windows.Forms.DialogResult = frm.ShowDialog()

            ' Cancelling the form exits through the Finally block, which disposes the form and
            ' restores the Excel flags.
            If resultat = Windows.Forms.DialogResult.Cancel Then Exit Sub


            ' Screen updating goes off only after the form has closed and the window has been
            ' refreshed, then the status display opens.
            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            m_logger.ZeigeBerechnungsStatus()

            m_logger.AktualisiereBerechnungsStatus("Projekt wird importiert")

            Dim arrAufmaß As String() = frm.GetAufmaßArray
            Dim arrBauvorhaben As String() = frm.GetBauvorhaben
            Dim arrAuftragnehmer As String() = frm.GetAuftragnehmer
            Dim strProjektname As String = frm.GetProjektname
            ' The save path is the chosen folder, a backslash and the project name; for example,
            ' folder C:\Daten and name Bau give C:\Daten\Bau.
            Dim strSpeicherPfad As String = frm.GetSpeicherordner & "\" & strProjektname


            ' An index of -1 means the form selected no file for that part; any other value
            ' indexes into arrAufmaß.
            Dim indexLV As Integer = frm.GetLVAufmaßNrIndex
            Dim indexRL As Integer = frm.GetRLAufmaßNrIndex

            GlobaleVariablen.g_ExcelApplication.GetAltesAufmaßVorlageXML()

            Dim formatter As OZFormatter = frm.GetFormatter
            Dim i As Integer = 1
            Dim suffix As String
            Dim tmpPfad As String = strSpeicherPfad
            ' The base folder is used as is when it does not exist or holds no .amxml file;
            ' otherwise _1, _2 and so on are appended. For example, if C:\Daten\Bau and
            ' C:\Daten\Bau_1 both contain a project file, the loop ends at C:\Daten\Bau_2.
            While System.IO.Directory.Exists(tmpPfad) AndAlso _
                    WorksheetFunktionen. _
                        GetFiles(tmpPfad, ".amxml").Count > 0 'stellt sicher, dass es wirklich kein Projektdirectory ist.

                suffix = "_" & i.ToString
                tmpPfad = strSpeicherPfad & suffix
                i += 1
            End While
            strSpeicherPfad = tmpPfad


            ' The folder is created only when absent, so an existing folder without a project file
            ' is written into as it is.
            If Not System.IO.Directory.Exists(strSpeicherPfad) Then
                System.IO.Directory.CreateDirectory(strSpeicherPfad)

            End If

            'LV Kopieren nach XML Umschreiben

            Dim xmlName As String = strSpeicherPfad & "\" & strProjektname & ".amxml"

            ' The readers add entries they could not import to these lists, which are shown once
            ' the project has been built.
            Dim lvWarnungen As New List(Of String)
            Dim rlWarnungen As New List(Of String)

            Dim pLV As LV
            Dim pRL As RL

            ' Without an LV entry a new LV instance is passed, and likewise a new RL below when no
            ' room list was chosen.
            If indexLV = -1 Then
                pLV = New LV
            Else

                m_logger.AktualisiereBerechnungsStatus("LV wird importiert")

                ' The LV is read from the selected file with the form's formatter; the text LV is
                ' passed as given.
                pLV = LVFabrik.LVEinlesen(arrAufmaß(indexLV), "LV", formatter, lvWarnungen)

            End If

            If indexRL = -1 Then
                pRL = New RL
            Else

                m_logger.AktualisiereBerechnungsStatus("RL wird importiert")

                ' The room list is read with False as the third argument, whereas
                ' NeuesProjektClick passes the header checkbox there.
                pRL = RL.RLEinlesen(arrAufmaß(indexRL), "RL", False, rlWarnungen)
            End If

            ' The status returns to the general import text before the controller builds the
            ' project.
            m_logger.AktualisiereBerechnungsStatus("Projekt wird importiert")


            ' StromkreisImport supplies the template path that is handed on to ImportiereProjekt.
            Dim strProjektVorlagenPfad As String = frm.StromkreisImport

            m_controler.ImportiereProjekt(arrAufmaß, xmlName, arrBauvorhaben, arrAuftragnehmer, formatter, _
                                          pLV, pRL, strProjektVorlagenPfad)

            'Füge Eventhandler hinzu klappt auch beim import vom LV gleich
            EventHandlerHinzufügen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            'Aktualisiere Projekt
            HandleWorkbookActivate()

            ' Warnings are shown after the import is complete and the handlers are in place, with
            ' one list for LV positions and one for rooms.
            If lvWarnungen.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende LV-Positionen konnten nicht importiert werden:", _
                                                          lvWarnungen)

            End If

            If rlWarnungen.Count > 0 Then
                m_logger.SendeNutzerFehlerlisteNachricht("Folgende Räume konnten nicht importiert werden:", _
                                                          rlWarnungen)

            End If


        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: ProjektImportieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: Aufmaß Importieren Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)
        Finally
            ' The form is disposed even on cancel or error; its getters are no longer needed by
            ' this point.
            If frm IsNot Nothing Then frm.Dispose()
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            m_logger.SchließeBerechnungsStatus()

            klimaStopUhr.Stop()
            ' The elapsed milliseconds go to debug output only.
            m_logger.SendeDebugNachricht("Dauer Import: ", klimaStopUhr.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)


        End Try
    End Sub

    ''' <summary>
    ''' Exports the active workbook to an X31 file with fixed options and no options dialog: mitOrd
    ''' is True and the other three flags are False. Unlike most actions, it does not check project
    ''' membership first.
    ''' </summary>
    Protected Sub IxdalinX31ExportClick()

        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: IXDALIN Export X31 Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False


        Try
            'direkter Export ohne Optionen
            Dim mitOrd As Boolean = True
            Dim mitkommentieren As Boolean = False
            Dim mit1979 As Boolean = False
            Dim mitnullen As Boolean = False


            Dim dialogEx31Filename As New Windows.Forms.SaveFileDialog



            dialogEx31Filename.AddExtension = True
            dialogEx31Filename.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
            dialogEx31Filename.Filter = "X31-Datei (*.x31)| *.x31| Alle Dateien(*.*)|*.*"
            dialogEx31Filename.FileName = WorksheetFunktionen. _
                                    EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                ActiveWorkbook.Name) & ".x31"

            ' Cancelling exits inside the Try, and the Finally block switches events and screen
            ' updating back on.
            If dialogEx31Filename.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            Dim filename As String = dialogEx31Filename.FileName

            ' Screen updating goes off only after the file dialog has closed and the window has
            ' been refreshed.
            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            m_logger.ZeigeBerechnungsStatus()

            ' The flags are passed in the order mit1979, mitkommentieren, mitOrd, mitnullen, which
            ' differs from the order they are declared in above.
            m_controler.ExportiereIxdalinX31(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                           filename, mit1979, mitkommentieren, mitOrd, mitnullen)

        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: IXDALIN X31Export: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: IXDALIN Export X31 Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            m_logger.SchließeBerechnungsStatus()
        End Try


    End Sub

    ''' <summary>
    ''' Imports an X31 file into the active workbook. There is no project membership check, and
    ''' screen updating is switched off only after the file dialog.
    ''' </summary>
    Protected Sub IxdalinX31ImportClick()

        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: IXDALIN Import X31 Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False

        Try
            Dim dialogIx31Filename As New Windows.Forms.OpenFileDialog

            dialogIx31Filename.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
            dialogIx31Filename.Filter = "X31-Datei (*.x31)| *.x31| Alle Dateien(*.*)|*.*"

            If dialogIx31Filename.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            m_logger.ZeigeBerechnungsStatus()

            ' The controller receives the active workbook and the chosen path; the status display
            ' opened just before is closed in Finally.
            m_controler.ImportiereIxdalinX31(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, dialogIx31Filename.FileName)

        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: IXDALIN X31Import: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: IXDALIN Import X31 Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            m_logger.SchließeBerechnungsStatus()
        End Try

    End Sub
    ''' <summary>
    ''' Runs the controller's evaluation for the active project workbook with events, alerts and
    ''' screen updating off. It then calls HandleWorkbookDeactivate to refresh the menu.
    ''' </summary>
    Protected Sub Auswertung_Click()

        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: RaumweiseAuswertung Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                m_logger.ZeigeBerechnungsStatus()

                m_controler.Auswertung(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

                ' The deactivate handler is used here only for its menu refresh after the
                ' evaluation.
                HandleWorkbookDeactivate()
            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: Auswertung: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Auswertung " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                m_logger.SchließeBerechnungsStatus()

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Imports measurement sheets from another .xls file into the active project workbook. Choosing
    ''' the active workbook's own file is refused before anything is imported.
    ''' </summary>
    Protected Sub AufmaßBlätterImportierenClick()

        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: AufmaßBlätterImportieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                Dim dlg As New System.Windows.Forms.OpenFileDialog

                dlg.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dlg.Filter = "Excel-Dateien (*.xls)|*.xls" & _
                             "| Alle Dateien (*.*)|*.*"
                dlg.FilterIndex = 1

                If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                ' Importing sheets from the file that is already the active workbook is refused.
                ' The comparison is made on the full path text, with slashes as backslashes.
                If dlg.FileName.Replace("/", "\") = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.FullName Then
                    m_logger.SendeNutzerNachricht("Die ausgewählte Datei ist das aktuelle Aufmaß. Nutzen Sie die Funktion ""Blatt kopieren"", um Blätter aus dem aktuellen Aufmaß erneut einzufügen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Exit Sub
                End If

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                m_logger.ZeigeBerechnungsStatus()

                ' The controller receives the active workbook as the target and the chosen path as
                ' the source.
                m_controler.ImportiereAufmaßBlätter(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                                    dlg.FileName)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: AufmaßBlätterImportieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: AufmaßBlätterImportieren " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                m_logger.SchließeBerechnungsStatus()
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            End Try

        End If


    End Sub


    ''' <summary>
    ''' Reads a DA11 or DA11E file, the two extensions allowed by the first filter, into the active
    ''' project workbook through DAImportieren.
    ''' </summary>
    Protected Sub DA11ImportierenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: DA11Importieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                Dim dlg As New System.Windows.Forms.OpenFileDialog

                dlg.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dlg.Filter = "DA11/DA11E (*.d11, *.d1e)| *.d11;*.d1e| Alle Dateien (*.*)|*.*"
                dlg.FilterIndex = 1

                If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                m_logger.ZeigeBerechnungsStatus()

                m_controler.DAImportieren(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, dlg.FileName)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: DA11 Importieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: DA11 Importieren " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                m_logger.SchließeBerechnungsStatus()
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Does not check project membership and leaves Excel events and screen updating unchanged.
    ''' </summary>
    Protected Sub InfoClick()
        'öffnet das Über dialogfeld.
        If Eingabeprüfung() Then Exit Sub
        m_logger.SendeDebugNachricht("GUI", "Menü: Info Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim früberdialog As New frmÜber
        ' The expiry text comes straight from GetAblaufDatum, prefixed with bis and a space.
        früberdialog.lblAblaufdatum.Text = "bis " & Freischaltung.GetInstance().GetAblaufDatum()
        Dim MyAssemblyName As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName()
        früberdialog.lblVersion.Text = "64Bit Version " & MyAssemblyName.Version.Major.ToString & "." & MyAssemblyName.Version.Minor.ToString & "." & MyAssemblyName.Version.Build.ToString

        früberdialog.ShowDialog()

    End Sub

    Protected Sub FreischaltenClick()
        'öffnet den Freischaltungsdialog

        If Eingabeprüfung() Then Exit Sub
        Dim frFreischaltung As New frmFreischaltung
        frFreischaltung.ShowDialog()
        ' After the dialog closes, the cached unlimited flag is read again and the menu refreshed,
        ' so the derived class can show the new licence state.
        m_freigeschaltetUnbegrenzt = m_freischaltung.IstUnbegrenztFreigeschaltet()
        MenüAktualisieren()

    End Sub

    ''' <summary>
    ''' Copies LV positions from the current selection into the project. A selection that is not a
    ''' Range makes DirectCast throw, and the Catch reports that.
    ''' </summary>
    Protected Sub LVPositionenÜbernehmenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "LVPositionenÜbernehmenClick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            Try


                m_logger.ZeigeBerechnungsStatus()

                ' A False result from the controller exits without showing the measurement; the
                ' Finally block still restores the flags.
                If Not m_controler.LVPositionenÜbernehmen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, DirectCast(GlobaleVariablen.g_ExcelApplication.Selection, Microsoft.Office.Interop.Excel.Range)) Then Exit Sub


                'Aufmaß anzeigen, da dies nicht mehr automatisch stattfindet
                AMAnzeigenClick()
                ' AMAnzeigenClick runs while events are still off. HandleWorkbookActivate then
                ' refreshes the menu and already switches events back on before the outer Finally
                ' does the same.
                HandleWorkbookActivate()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: LVPositionenÜbernehmen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "LVPositionenÜbernehmenClick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

                m_logger.SchließeBerechnungsStatus()

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same flow as LVPositionenÜbernehmenClick, but for rooms. The controller's result is not
    ''' checked, so the measurement is shown afterwards unless an exception occurs.
    ''' </summary>
    Protected Sub RäumeÜbernehmenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "RäumeÜbernehmenClick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            Try
                m_logger.ZeigeBerechnungsStatus()

                m_controler.RäumeÜbernehmen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, DirectCast(GlobaleVariablen.g_ExcelApplication.Selection, Microsoft.Office.Interop.Excel.Range))
                'Aufmaß anzeigen, da dies nicht mehr automatisch stattfindet
                AMAnzeigenClick()
                HandleWorkbookActivate()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: RäumeÜbernehmen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "RäumeÜbernehmenClick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Opens the controller's print preview for the active project workbook with events and screen
    ''' updating off.
    ''' </summary>
    Protected Sub AufmaßDruckenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Aufmaß Drucken Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                m_logger.ZeigeBerechnungsStatus()
                m_controler.AufmaßDruckvorschau(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: AufmaßDrucken: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Aufmaß Drucken Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally


                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Imports an LV from a text file into the active project workbook and refills the position
    ''' list. Alerts are off here as well, unlike in the GAEB import below.
    ''' </summary>
    Protected Sub LVImportierenTextClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: LV Text Importieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False

            Try

                Dim dlg As New System.Windows.Forms.OpenFileDialog

                dlg.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dlg.Filter = "Text-Dateien (*.txt)| *.txt| Alle Dateien (*.*)|*.*"
                dlg.FilterIndex = 1

                If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                m_logger.ZeigeBerechnungsStatus()

                m_controler.LVImportierenText(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, dlg.FileName)

                ' The position list is refilled only after a successful import; on an exception
                ' the Catch runs instead.
                PositionsAuswahlfeldFüllen()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: TextLVImportieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: LV Text Importieren Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
                m_logger.SchließeBerechnungsStatus()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Imports an LV from a file with one of the listed D, P or X extensions and refills the
    ''' position list afterwards.
    ''' </summary>
    Protected Sub LVImportierenGAEBClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: LV GAEB Importieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                Dim dlg As New System.Windows.Forms.OpenFileDialog

                dlg.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dlg.Filter = "GAEB81/83/84/85/86-Dateien (*.D81;*.D83;*.D84;*.D85;*.D86;*.P81;*.P83;*.P84;*.P85;*.P86;*.X81;*.X83;*.X84;*.X85;*.X86)" & _
                             "| *.D81;*.D83;*.D84;*.D85;*.D86;*.P81;*.P83;*.P84;*.P85;*.P86;*.X81;*.X83;*.X84;*.X85;*.X86" & _
                             "| Alle Dateien (*.*)|*.*"
                dlg.FilterIndex = 1

                If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                m_logger.ZeigeBerechnungsStatus()

                m_controler.LVImportierenGAEB(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, dlg.FileName)

                PositionsAuswahlfeldFüllen()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: GAEBLVImportieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: LV GAEB Importieren Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Imports a room list from an Excel file into the project and refills the room list of the
    ''' derived class.
    ''' </summary>
    Protected Sub RLImportClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: RL Excel Importieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                Dim dlg As New System.Windows.Forms.OpenFileDialog

                dlg.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dlg.Filter = "Excel-Dateien (*.xls)| *.xls| Alle Dateien (*.*)|*.*"
                dlg.FilterIndex = 1

                If dlg.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                m_logger.ZeigeBerechnungsStatus()

                m_controler.RLImportieren(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, dlg.FileName)

                RaumAuswahlfeldFüllen()

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: RLImport: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: RL Excel Importieren Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Exports the active project workbook to a .d12 file. Unlike the DA11 path, there is no mask
    ''' length limit and no options dialog.
    ''' </summary>
    Protected Sub ExportDA12Click()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: Export DA12 Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try
                'Hole Dateiname via Dialog

                Dim dialogDA11Filename As New Windows.Forms.SaveFileDialog

                ' The proposed file name is the workbook name passed through EntferneDateiEndung,
                ' followed by .d12, in the workbook's own folder.
                dialogDA11Filename.AddExtension = True
                dialogDA11Filename.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dialogDA11Filename.Filter = "DA12-Datei (*.d12)| *.d12| Alle Dateien(*.*)|*.*"
                dialogDA11Filename.FileName = WorksheetFunktionen. _
                                        EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                    ActiveWorkbook.Name) & ".d12"

                If dialogDA11Filename.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If
                Dim filename As String = dialogDA11Filename.FileName

                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
                m_logger.ZeigeBerechnungsStatus()

                m_controler.ExportiereDA12(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, filename)

            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: DA12Export: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Export DA12 Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Toggles the closed state of the active workbook's measurement: a closed one becomes open and
    ''' an open one becomes closed. The membership check sits inside the Try, so leaving on a
    ''' workbook outside the project still runs the Finally.
    ''' </summary>
    Protected Sub AufmassAbschließenClick()

        If Eingabeprüfung() Then Exit Sub
        Try
            If Not m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then Exit Sub

            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False

            If IstAufmassAbgeschlossen() Then
                m_controler.SetzeAufmassAbgeschlossen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, False)
            Else
                m_controler.SetzeAufmassAbgeschlossen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, True)
            End If


        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: AufmaßAbschließen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: AufmaßAbschließen Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally

            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
            m_logger.SchließeBerechnungsStatus()
        End Try


    End Sub

    ''' <summary>
    ''' Exports to X31 after the options dialog from GetX31ExportOptionen and a file dialog. mit2009
    ''' starts True and mitformel False. A confirmed dialog sets all four flags, and any other
    ''' dialog result leaves the action.
    ''' </summary>
    Protected Sub ExportX31Click(ByVal i_mitraum As Boolean)
        If Eingabeprüfung() Then Exit Sub


        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: Export X31 Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try
                Dim mit2009 As Boolean = True
                Dim mitnullen As Boolean
                Dim mitformel As Boolean = False
                Dim mitkommentieren As Boolean


                ' GetX31ExportOptionen takes the flags in the order 2009, zeros, formula, comment,
                ' while ExportiereX31 below expects comment, formula, 2009, zeros. Keep both
                ' orders in mind when changing either call.
                If Not GetX31ExportOptionen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, mit2009, mitnullen, mitformel, mitkommentieren) Then Exit Sub
                Dim dialogEx31Filename As New Windows.Forms.SaveFileDialog

                dialogEx31Filename.AddExtension = True
                dialogEx31Filename.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path
                dialogEx31Filename.Filter = "X31-Datei (*.x31)| *.x31| Alle Dateien(*.*)|*.*"
                dialogEx31Filename.FileName = WorksheetFunktionen. _
                                        EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                    ActiveWorkbook.Name) & ".x31"

                If dialogEx31Filename.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    Exit Sub
                End If

                Dim filename As String = dialogEx31Filename.FileName
                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
                m_logger.ZeigeBerechnungsStatus()

                m_controler.ExportiereX31(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                           filename, mitkommentieren, mitformel, mit2009, mitnullen)

            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: X31Export: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Export X31 Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Entry point for DA11: i_DA11 is True and i_da11S keeps its default False.
    ''' </summary>
    Protected Sub ExportDA11Click(ByRef i_mitRaum As Boolean)
        ExportDA11OderDA11E(True, i_mitRaum)
    End Sub

    ''' <summary>
    ''' Shared export for DA11, DA11E and DA11S. i_da11S takes precedence over i_DA11 for the file
    ''' filter and the controller call, and it also skips the mask length check and the options
    ''' dialog. The remaining steps are the room layout check, the options, the file name and the
    ''' matching export call.
    ''' </summary>
    Private Sub ExportDA11OderDA11E(ByVal i_DA11 As Boolean, ByVal i_mitRaum As Boolean, Optional ByRef i_da11S As Boolean = False)
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Export DA11(e) Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try

                'Beim Export in DA11(e) darf die Maskenlänge nicht größer als 9 sein
                If Not i_da11S AndAlso m_controler.AktuellerFormatter(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook).
                                                    GetShortMaskStringGAEB.Length > 9 Then
                    ' For example, a short mask string of 10 characters stops here with the hint
                    ' to use DA12, while one of 9 characters passes.
                    m_logger.SendeNutzerNachricht("Die Maske der Ordnungszahlen hat mehr als 9 Stellen und kann daher nicht in DA11 " &
                                                  "oder DA11e exportiert werden! Bitte nutzen Sie das DA12-Format!",
                                                  Nachrichtensteuerung.NachrichtenStil.Fehler)
                    Exit Sub
                End If

                If i_mitRaum Then


                    ' With rooms requested, ExportMitRäumenMöglich has to accept the current
                    ' layout; otherwise the user is told to use the short form and nothing is
                    ' exported. DA11S always requests rooms, so it goes through this check too.
                    If Not DA11ExporteurAbstrakt.ExportMitRäumenMöglich(m_controler.AktuellesLayout(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)) Then
                        Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Das Layout des Aufmaßes lässt einen Export mit Räumen nicht zu. " &
                                                                              "Verwenden Sie stattdessen den Export in Kurzform.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                        Exit Sub
                    End If


                End If

                'Abfrage Optionen für DA11
                Dim i_2009 As Boolean = True
                ' These defaults are what DA11S exports with, because the options dialog is
                ' skipped for it: both 2009 and zeros are True.
                Dim i_nullen As Boolean = True
                Dim i_kommentar As Boolean = False

                Dim i_formel As Boolean = False


                If Not i_da11S AndAlso Not GetDA11ExportOptionen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, i_2009, i_nullen, i_kommentar, i_formel, i_mitRaum) _
                    Then Exit Sub


                'Ausgabedatei ermitteln
                Dim FileDialog As New Windows.Forms.SaveFileDialog

                FileDialog.AddExtension = True
                FileDialog.InitialDirectory = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook.Path

                ' Filter and extension follow the same precedence as the export call below: DA11S
                ' first, then DA11, otherwise DA11E.
                If i_da11S Then
                    FileDialog.Filter = "DA11S-Datei (*.d1S)| *.d1S| Alle Dateien(*.*)|*.*"

                    FileDialog.FileName = WorksheetFunktionen. _
                                            EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                        ActiveWorkbook.Name) & ".d1S"
                ElseIf i_DA11 Then
                    FileDialog.Filter = "DA11-Datei (*.d11)| *.d11| Alle Dateien(*.*)|*.*"

                    FileDialog.FileName = WorksheetFunktionen. _
                                            EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                        ActiveWorkbook.Name) & ".d11"

                Else
                    FileDialog.Filter = "DA11e-Datei (*.d1e)| *.d1e| Alle Dateien(*.*)|*.*"

                    FileDialog.FileName = WorksheetFunktionen. _
                                            EntferneDateiEndung(GlobaleVariablen.g_ExcelApplication. _
                                                                        ActiveWorkbook.Name) & ".d1e"

                End If

                ' Cancelling the file dialog exits inside the Try, and the Finally block restores
                ' events and screen updating.
                If FileDialog.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
                GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()


                Dim strDateiname As String = FileDialog.FileName

                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
                m_logger.ZeigeBerechnungsStatus()

                ' ExportiereDA11S receives no room, comment or formula flags, and DA11E receives
                ' no formula flag.
                If i_da11S Then
                    m_controler.ExportiereDA11S(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                                 strDateiname, i_2009, i_nullen)
                ElseIf i_DA11 Then
                    m_controler.ExportiereDA11(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                                 strDateiname, i_mitRaum, i_2009, i_nullen, i_kommentar, i_formel)
                Else
                    m_controler.ExportiereDA11E(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook, _
                                                strDateiname, i_mitRaum, i_2009, i_nullen, i_kommentar)
                End If

            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: DA11(e/S)Export: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Export DA11(e/S) Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Entry point for DA11E: i_DA11 False selects the .d1e branch.
    ''' </summary>
    Protected Sub ExportDA11EClick(ByRef i_mitRaum As Boolean)
        ExportDA11OderDA11E(False, i_mitRaum)
    End Sub

    Protected Sub ExportDA11SClick()
        ' DA11S always exports with rooms, so the layout check applies, while the mask length
        ' check and the options dialog are skipped.
        ExportDA11OderDA11E(True, True, True)
    End Sub

    ''' <summary>
    ''' Adds a new sheet to the active project workbook through the controller, with events and
    ''' screen updating off.
    ''' </summary>
    Protected Sub NeuesBlattClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            Try
                m_logger.SendeDebugNachricht("GUI", "Menü: Neues Blatt Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                m_controler.NeuesBlatt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)


            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: NeuesBlatt: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Neues Blatt: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)

                m_logger.SendeDebugException(ex)

            Finally


                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hands the active workbook, its active sheet and the current selection to the controller's
    ''' KommentarEinfuegen.
    ''' </summary>
    Protected Sub KommentarEinfuegenClick()

        If Eingabeprüfung() Then Exit Sub


        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Zellenkommentar Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook
            ' Workbook, sheet and selection are read before events are switched off and before the
            ' Try begins.
            Dim sh As Microsoft.Office.Interop.Excel.Worksheet = CType(wb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            Dim rg As Microsoft.Office.Interop.Excel.Range = DirectCast(GlobaleVariablen.g_ExcelApplication.Selection, Microsoft.Office.Interop.Excel.Range)

            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try


                m_logger.SendeDebugNachricht("GUI", "Menü: Zellenkommentar Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                m_controler.KommentarEinfuegen(wb, sh, rg)
            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: Zellenkommentar: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Zellenkommentar: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)
            Finally
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Deletes a sheet of the active project workbook through the controller, which decides which
    ''' sheet is affected.
    ''' </summary>
    Protected Sub BlattLoeschenClick()

        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Blatt loeschen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                m_logger.SendeDebugNachricht("GUI", "Menü: Blatt loeschen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                m_controler.BlattLoeschen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: BlattLöschen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Blatt loeschen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)
            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Copies a sheet within the active project workbook through the controller.
    ''' AufmaßBlätterImportierenClick points users to this action when they pick the active file.
    ''' </summary>
    Protected Sub BlattKopierenClick()

        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

            m_logger.SendeDebugNachricht("GUI", "Menü: Blatt kopieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

            Try

                m_logger.SendeDebugNachricht("GUI", "Menü: Blatt kopieren Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                m_controler.BlattKopieren(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)


            Catch ex As Exception
                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: BlattKopieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Blatt kopieren: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally

                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If

    End Sub

#End Region

#Region "Hilfsklassen"

    ''' <summary>
    ''' Returns True while Excel's IsEditing reports cell edit mode, after asking the user to finish
    ''' the entry first. Every menu action treats True as a reason to do nothing.
    ''' </summary>
    Private Function Eingabeprüfung() As Boolean

        If GlobaleVariablen.g_ExcelApplication.IsEditing Then
            ' Prüfe "Eingabemodus" wenn aktiv nichts tun und Meldung ausgeben
            m_logger.SendeNutzerNachricht("Bitte beenden Sie erst die Eingabe!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Inserts a subtotal into the active project workbook through the controller, with the status
    ''' display shown during the work.
    ''' </summary>
    Protected Sub ZwischensummeClick()

        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Zwischensumme Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            Try
                m_logger.ZeigeBerechnungsStatus()

                m_controler.Zwischensumme(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: Zwischensumme: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Zwischensumme Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            Finally
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Creates a new measurement workbook from the active one. Unless a user setting for special
    ''' comments is on, the user has to confirm that the current measurement will be closed. The
    ''' workbook returned by NeuesAufmaß then gets handlers, and HandleWorkbookActivate refreshes
    ''' the menu.
    ''' </summary>
    Protected Sub NeuesAufmaßClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Neues Aufmaß Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            Try

                m_logger.ZeigeBerechnungsStatus()

                Dim i_wb As Microsoft.Office.Interop.Excel.Workbook = GlobaleVariablen.g_ExcelApplication.ActiveWorkbook

                'Bei Siemens-Kommentaren nicht fragen, ob aktuelles Aufmaß abgeschlossen werden soll
                If Not Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso _
                        m_logger.ErwarteNutzerAntwort("Beim Erstellen eines neuen Aufmaßes wird das aktuelle Aufmaß abgeschlossen. Möchten Sie fortfahren?", Nachrichtensteuerung.AntwortArt.JaNein) _
                            = Nachrichtensteuerung.Antwort.Nein Then

                    ' Answering Nein leaves from inside the Try; the Finally block switches events
                    ' back on and closes the status display.
                    Exit Sub

                End If

                ' Handlers go to the newly returned workbook, not to i_wb, which already had them.
                Dim o_wb As Microsoft.Office.Interop.Excel.Workbook = m_controler.NeuesAufmaß(i_wb)
                'Events für das neue Aufmaß anmelden
                EventHandlerHinzufügen(o_wb)
                HandleWorkbookActivate()
            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: NeuesAufmaß: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Neues Aufmaß Klick: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)


            Finally
                GlobaleVariablen.g_ExcelApplication.EnableEvents = True
                m_logger.SchließeBerechnungsStatus()

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Switches to the LV of the active project workbook. The display actions leave Excel events
    ''' and screen updating untouched.
    ''' </summary>
    Protected Sub LVAnzeigenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: LV Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            Try

                m_controler.LVAnzeigen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: LVAnzeigen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: LV Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Shows the measurement of the active project workbook. The take-over actions call it while
    ''' they still have events switched off.
    ''' </summary>
    Protected Sub AMAnzeigenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: AM Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Try

                m_controler.AMAnzeigen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: AufmaßAnzeigen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: AM Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Shows the room list of the active project workbook through the controller.
    ''' </summary>
    Protected Sub RLAnzeigenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: RL Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Try

                m_controler.RLAnzeigen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: RLAnzeigen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: RL Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Shows the forecast of the active project workbook through the controller.
    ''' </summary>
    Protected Sub ForecastAnzeigenClick()
        If Eingabeprüfung() Then Exit Sub

        If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then
            m_logger.SendeDebugNachricht("GUI", "Menü: Forecast Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Try

                m_controler.ForecastAnzeigen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)

            Catch ex As Exception

                m_logger.SendeNutzerNachricht("Unbehandelter Fehler: ForecastAnzeigen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugNachricht("GUI", "Menü: Forecast Anzeigen Klick", Nachrichtensteuerung.NachrichtenStil.Fehler)
                m_logger.SendeDebugException(ex)

            End Try

        End If
    End Sub


    ''' <summary>
    ''' Builds a new project from frmNeuesProjekt. It reads an optional room list, takes the
    ''' dialog's LV or a new one, derives a file-safe name and a unique folder, and resolves the
    ''' layout template. The controller then creates the workbook, both lists are refilled and
    ''' handlers are attached. The dialog is constructed with the controller and the application
    ''' before events are switched off.
    ''' </summary>
    Protected Sub NeuesProjektClick()
        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: Neues Projekt Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim dlgNeuesProjekt As New frmNeuesProjekt(m_controler, GlobaleVariablen.g_ExcelApplication)
        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
        Try

            ' Cancelling exits through the Finally block, which closes the status display and
            ' restores the Excel flags.
            If dlgNeuesProjekt.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            ' Screen updating is switched on around BildschirmRefresh after the dialog closes, and
            ' switched off again once the status display is shown.
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

            GlobaleVariablen.g_ExcelApplication.BildschirmRefresh()

            With dlgNeuesProjekt
                Dim projektname As String
                Dim pRL As New RL, warningsList As New List(Of String)
                Dim strPfad As String = .Ordner
                Dim pLV As LV
                Dim strXMLPfad As String
                Dim formatter As OZFormatter = .OZFormatter
                Dim layoutstring As String = .AufmaßLayoutString
                Dim rabatt As Double = .Rabatt

                m_logger.ZeigeBerechnungsStatus()

                GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False


                ' The room list is read only when a path was entered. The header checkbox supplies
                ' the third argument, and rows that failed are listed right away.
                If Not dlgNeuesProjekt.txtRL.Text = "" Then
                    m_logger.AktualisiereBerechnungsStatus("Raumliste wird eingelesen")

                    'Raumliste aus dialog einlesen wenn gegeben

                    pRL = RL.RLEinlesen(.txtRL.Text, "", .cbxÜberschriften.Checked, warningsList)
                    If warningsList.Count > 0 Then
                        m_logger.SendeNutzerFehlerlisteNachricht( _
                            "Folgende Räume konnten nicht importiert werden! ", warningsList)

                    End If
                End If

                m_logger.AktualisiereBerechnungsStatus("Projekt wird erstellt")

                ' Without an LV from the dialog, a new LV instance is passed to the controller.
                If dlgNeuesProjekt.LV Is Nothing Then
                    pLV = New LV
                Else
                    pLV = dlgNeuesProjekt.LV
                End If

                ' An empty name becomes Projekt. Otherwise each of / \ * ? < > | : and the double
                ' quote in the trimmed name is replaced by an underscore, so Halle 3/Nord? becomes
                ' Halle 3_Nord_.
                If Not .txtProjektname.Text = "" Then

                    projektname = .txtProjektname.Text.Trim()

                    'Scheinbar gibt es im Dateinamen keinen Slash, aber sicher ists sicher
                    projektname = projektname.Replace("/", "_"). _
                                              Replace("\", "_"). _
                                              Replace("*", "_"). _
                                              Replace("?", "_"). _
                                              Replace("<", "_"). _
                                              Replace(">", "_"). _
                                              Replace("|", "_"). _
                                              Replace(":", "_"). _
                                              Replace("""", "_")

                Else
                    projektname = "Projekt"
                End If

                'Überprüfung ob Ordner Existiert
                strXMLPfad = strPfad.TrimEnd("\"c) & "\" & projektname

                Dim suffix As String
                Dim tmpPfad As String


                ' The folder is the chosen Ordner, with trailing backslashes removed, joined
                ' to the project name. For example, Ordner "D:\Projekte\" and name "Halle 3" give
                ' "D:\Projekte\Halle 3". If that folder holds an .amxml file, the next candidates
                ' are "Halle 3_1", "Halle 3_2" and so on.
                Dim i As Integer = 1
                tmpPfad = strXMLPfad
                While System.IO.Directory.Exists(tmpPfad) AndAlso _
                        WorksheetFunktionen. _
                            GetFiles(tmpPfad, ".amxml").Count > 0 'stellt sicher, dass es wirklich kein Projektdirectory ist.

                    suffix = "_" & i.ToString
                    tmpPfad = strXMLPfad & suffix
                    i += 1
                End While
                strXMLPfad = tmpPfad


                ' The folder is created only when absent, so a chosen folder without a project
                ' file is reused as it is.
                If Not System.IO.Directory.Exists(strXMLPfad) Then
                    System.IO.Directory.CreateDirectory(strXMLPfad)

                End If


                ' The file takes the unsuffixed name inside the possibly suffixed folder; for
                ' example, folder Halle 3_1 holds Halle 3.amxml.
                strXMLPfad &= "\" & projektname & ".amxml"


                ' The layout path is the template folder from GetVorlagenPfad, the layout chosen
                ' in the combo box and .xml. It replaces the value read from AufmaßLayoutString
                ' above.
                layoutstring = GlobaleVariablen.g_ExcelApplication.GetVorlagenPfad() & dlgNeuesProjekt.cbxLayout.SelectedItem.ToString & ".xml"


                ' wb starts as Nothing, and the handlers below are attached to whatever wb holds
                ' after NeuesProjekt returns.
                Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
                'Erzeuge Projekt
                m_controler.NeuesProjekt(wb, strXMLPfad, {dlgNeuesProjekt.BV1, dlgNeuesProjekt.BV2}, { _
                                         dlgNeuesProjekt.AN1, dlgNeuesProjekt.AN2}, formatter, layoutstring, pLV, pRL, _
                                         dlgNeuesProjekt.Startblatt, rabatt)

                ' Both lists are refilled before the handlers are added and before the activation
                ' refresh runs.
                PositionsAuswahlfeldFüllen()
                RaumAuswahlfeldFüllen()

                EventHandlerHinzufügen(wb)
                HandleWorkbookActivate()

            End With

        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: NeuesProjekt: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: Neues Projekt: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)

        Finally
            m_logger.SchließeBerechnungsStatus()


            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True

        End Try
    End Sub


    ''' <summary>
    ''' Shows the program options. When the decimal places for quantities or prices were changed,
    ''' the change is applied to the active workbook if it belongs to the project. Events and screen
    ''' updating are switched off only after the dialog has closed.
    ''' </summary>
    Protected Sub EPICEinstellungenClick()
        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: EPIC Einstellungen Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Try
            Dim dlgEinstellungen As New frmProgrammOptionen
            dlgEinstellungen.ShowDialog()

            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False
            GlobaleVariablen.g_ExcelApplication.EnableEvents = False

            ' Wenn Nachkommastellen geändert wurden
            If dlgEinstellungen.NachkommaMengenGeändert() Then
                ' Each change is applied only to the active workbook, and only when it belongs to
                ' the project; other open project files are not touched here.
                If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

                    m_controler.NachkommastellenMengenÄndern(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)


                End If
            End If
            If dlgEinstellungen.NachkommaPreiseGeändert() Then
                If m_controler.GehörtDateizuProjekt(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook) Then

                    m_controler.NachkommastellenPreiseÄndern(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)
                End If
            End If


        Catch ex As Exception

            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: EPICEinstellungen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht(ex.Message, "EPIC Einstellungen Click", Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)


        Finally
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True

        End Try
    End Sub


    ''' <summary>
    ''' Creates a site measurement from the active workbook without a project membership check, then
    ''' refreshes through HandleWorkbookActivate.
    ''' </summary>
    Protected Sub BaustellenaufmaßErstellen()
        If Eingabeprüfung() Then Exit Sub

        m_logger.SendeDebugNachricht("GUI", "Menü: Baustellenaufmaß Klick", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        GlobaleVariablen.g_ExcelApplication.EnableEvents = False
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

        Try
            m_controler.BaustellenAufmaßErstellen(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook)
            HandleWorkbookActivate()
        Catch ex As Exception
            m_logger.SendeNutzerNachricht("Unbehandelter Fehler: Baustellenaufmaß erstellen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugNachricht("GUI", "Menü: Baustellenaufmaß Klick", Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)
        Finally
            GlobaleVariablen.g_ExcelApplication.EnableEvents = True
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
            m_logger.SchließeBerechnungsStatus()
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Shows frmDA11 and copies its choices into the ByRef flags. It returns False when the dialog
    ''' ends with anything but OK. The comment checkbox is visible and preset only when the
    ''' special-comments user setting is on, and formulas are disabled without rooms. The standard
    ''' choice is offered only when the formatter's short mask equals one fixed string; for other
    ''' masks that group is disabled and i_2009 is forced True.
    ''' </summary>
    Private Function GetDA11ExportOptionen(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, _
                                           ByRef i_2009 As Boolean, _
                                           ByRef i_nullen As Boolean, _
                                           ByRef i_kommentar As Boolean, _
                                           ByRef i_formel As Boolean, _
                                           ByRef i_mitRaum As Boolean) As Boolean

        Dim frmDA11 As New frmDA11()

        If Benutzereinstellungen.GetInstance.KommentareSiemens Then
            frmDA11.cbxKommentare.Visible = True
            frmDA11.cbxKommentare.Checked = True
            frmDA11.rbnLeerzeichen.Checked = True
        Else
            frmDA11.cbxKommentare.Visible = False
            frmDA11.cbxKommentare.Checked = False
            frmDA11.rbnLeerzeichen.Checked = False
        End If

        If Not i_mitRaum Then frmDA11.cbxFormeln.Enabled = False 'Formeln nicht vorhanden beim Export ohne Räume
        If m_controler.AktuellerFormatter(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook).GetShortMaskStringGAEB = "1122PPPPI" Then


            ' With the fixed mask, i_2009 is False only when rbt1979 was checked at OK; a
            ' cancelled dialog changes no flag.
            Select Case frmDA11.ShowDialog()
                Case Windows.Forms.DialogResult.OK
                    If frmDA11.rbt1979.Checked Then
                        i_2009 = False
                    Else
                        i_2009 = True
                    End If

                Case Else
                    Return False
            End Select


        Else
            ' For other masks i_2009 is set before the dialog opens, so it is already True even
            ' when the dialog is then cancelled.
            frmDA11.gbxREBNorm.Enabled = False
            i_2009 = True

            Select Case frmDA11.ShowDialog()
                Case Windows.Forms.DialogResult.OK

                Case Else
                    Return False
            End Select

        End If

        ' After OK, the zeros, comment and formula flags are read from the controls on both
        ' branches, so callers always receive defined values when True is returned.
        If frmDA11.rbnNullen.Checked Then
            i_nullen = True
        Else
            i_nullen = False
        End If

        If frmDA11.cbxKommentare.Checked Then
            i_kommentar = True
        Else
            i_kommentar = False
        End If

        If frmDA11.cbxFormeln.Checked Then
            i_formel = True
        Else
            i_formel = False
        End If


        Return True

    End Function


    ''' <summary>
    ''' Reuses frmDA11 for X31. The title and the group caption are changed, and formulas and the
    ''' zeros group are enabled regardless of rooms. The remaining logic matches
    ''' GetDA11ExportOptionen, with formula and comment swapped in the parameter order.
    ''' </summary>
    Private Function GetX31ExportOptionen(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, _
                                           ByRef i_2009 As Boolean, _
                                           ByRef i_nullen As Boolean, _
                                           ByRef i_formel As Boolean, _
                                           ByRef i_kommentar As Boolean) As Boolean

        Dim frmDA11 As New frmDA11()

        If Benutzereinstellungen.GetInstance.KommentareSiemens Then
            frmDA11.cbxKommentare.Visible = True
            frmDA11.cbxKommentare.Checked = True
            frmDA11.rbnLeerzeichen.Checked = True
        Else
            frmDA11.cbxKommentare.Visible = False
            frmDA11.cbxKommentare.Checked = False
            frmDA11.rbnLeerzeichen.Checked = False
        End If


        ' Enabled explicitly, because X31 offers formulas and zeros without the room condition
        ' that applies to DA11.
        frmDA11.cbxFormeln.Enabled = True
        frmDA11.gbxNullen.Enabled = True
        frmDA11.Text = "X31-Export Optionen"
        frmDA11.gbxREBNorm.Text = "Datei erzeugen nach"

        If m_controler.AktuellerFormatter(GlobaleVariablen.g_ExcelApplication.ActiveWorkbook).GetShortMaskStringGAEB = "1122PPPPI" Then


            Select Case frmDA11.ShowDialog()
                Case Windows.Forms.DialogResult.OK
                    If frmDA11.rbt1979.Checked Then
                        i_2009 = False
                    Else
                        i_2009 = True
                    End If

                Case Else
                    Return False
            End Select


        Else
            ' For other masks the standard group is disabled and i_2009 is forced True before the
            ' dialog, as in the DA11 variant.
            frmDA11.gbxREBNorm.Enabled = False
            i_2009 = True

            Select Case frmDA11.ShowDialog()
                Case Windows.Forms.DialogResult.OK

                Case Else
                    Return False
            End Select

        End If

        If frmDA11.rbnNullen.Checked Then
            i_nullen = True
        Else
            i_nullen = False
        End If

        ' Formula and comment are read after the zeros option, matching the parameter order, so a
        ' True result always comes with all four flags set.
        If frmDA11.cbxFormeln.Checked Then
            i_formel = True
        Else
            i_formel = False
        End If

        If frmDA11.cbxKommentare.Checked Then
            i_kommentar = True
        Else
            i_kommentar = False
        End If

        Return True

    End Function

End Class
