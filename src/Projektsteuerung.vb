Imports Microsoft.Office.Interop

''' <summary>
''' Routes commands from an Excel workbook to the project registered for that workbook's folder. All
''' workbooks in one folder share one project. A workbook whose folder is unregistered, or which the
''' project does not list, has no project, and most commands then throw.
''' </summary>
Public Class Projektsteuerung

    ''' <summary>
    ''' Result type shared by DateiÖffnen and DateiSpeichernUnter, even though DateiSpeichernUnter
    ''' is about saving. Each path of those two functions ends in one of the two members, and the
    ''' caller decides from that value how to go on.
    ''' </summary>
    Enum AufmaßÖffnenResultat
        ''' <summary>
        ''' MitEvents is the first member, so its value is 0. That is also what a function of this
        ''' type returns when it reaches End Function without a Return, as DateiSpeichernUnter does
        ''' when there is no project or after a save under the same name.
        ''' </summary>
        MitEvents
        OhneEvents

    End Enum

    ''' <summary>
    ''' The key is the workbook folder as returned by Workbook.Path, compared exactly, so there is
    ''' one project per folder.
    ''' </summary>
    Private projekte As Hashtable = New Hashtable 'Pfadname, Projekt
    ''' <summary>
    ''' Message hub used in three ways here: debug log lines, user messages, and the yes/no dialogs
    ''' of ErwarteNutzerAntwort whose answers steer DateiSpeichernUnter. The X31 import and export
    ''' also push progress text to it through AktualisiereBerechnungsStatus.
    ''' </summary>
    Private logger As Nachrichtensteuerung

    ''' <summary>
    ''' The instance is fetched once and kept for the life of this object. The project table starts
    ''' empty. Only DateiÖffnen and NeuesProjekt add entries to it, and DateiSchließen is the only
    ''' place that removes them.
    ''' </summary>
    Public Sub New()
        logger = Nachrichtensteuerung.GetInstance

    End Sub

    ''' <summary>
    ''' A True result does not mean the commands below will work. They go through GetProjekt, which
    ''' still returns Nothing for a workbook the registered project does not list, and most of them
    ''' then throw.
    ''' </summary>
    Public Function IstProjektOffen(ByRef i_wb As Excel.Workbook) As Boolean
        ' Checks only the folder, not whether the project lists this workbook.
        ' GehörtDateizuProjekt checks both.
        Return projekte.Contains(i_wb.Path)
    End Function

    ''' <summary>
    ''' Unlike most commands, a missing project here produces only an error-level debug message and
    ''' no exception. i_value defaults to True and is passed on unchanged, so the project decides
    ''' what False means.
    ''' </summary>
    Public Sub SetzeAufmassAbgeschlossen(ByRef i_wb As Excel.Workbook, Optional ByRef i_value As Boolean = True)
        Dim prj As Projekt = GetProjekt(i_wb)


        If prj Is Nothing Then

            logger.SendeDebugNachricht("Projektsteuerung", "SetzeAufmassAbgeschlossen, Projekt NICHT vorhanden", Nachrichtensteuerung.NachrichtenStil.Fehler)
        Else

            prj.SetzeAufmassAbgeschlossen(i_wb, i_value)
        End If
    End Sub

    ''' <summary>
    ''' Returns False for a workbook outside any project, where the function ends without Return,
    ''' and for every type other than Aufmaß.
    ''' </summary>
    Public Function IstAufmassAbgeschlossen(ByRef i_wb As Excel.Workbook) As Boolean
        Dim prj As Projekt = GetProjekt(i_wb)

        If prj Is Nothing Then

            logger.SendeDebugNachricht("Projektsteuerung", "IstAufmassAbgeschlossen, Projekt NICHT vorhanden", Nachrichtensteuerung.NachrichtenStil.Fehler)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "IstAufmassAbgeschlossen, Projekt vorhanden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            ' The type is checked before the project is asked, so the project's
            ' IstAufmassAbgeschlossen is only ever called for Aufmaß workbooks. LV, RL, Forecast
            ' and any other type give False without that call.
            If (prj.GetWorkbookTyp(i_wb) <> Projekt.WorkbookTyp.Aufmaß) Then
                Return False
            End If
            Return prj.IstAufmassAbgeschlossen(i_wb)

        End If
    End Function

    ''' <summary>
    ''' Gives the same answer as testing GetProjekt(i_wb) IsNot Nothing: the folder must be
    ''' registered and the project must list the workbook. Any exception while reading Path or
    ''' asking the project becomes False rather than being passed on.
    ''' </summary>
    Public Function GehörtDateizuProjekt(ByRef i_wb As Excel.Workbook) As Boolean
        Try
            Dim pfadname As String = i_wb.Path


            If (projekte.Contains(pfadname)) Then
                If DirectCast(projekte.Item(pfadname), Projekt).EnthältDatei(i_wb) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Return codes: 0 means no .amxml file in the workbook's folder. 1 means exactly one, with its
    ''' path written to i_projektdateipfad. 2 means several, and the path is left unchanged.
    ''' </summary>
    Public Function FindeProjektdatei(ByRef i_wb As Excel.Workbook, ByRef i_projektdateipfad As String) As Integer

        Dim listProjektdateien As List(Of String)

        ' Only the folder of the workbook is passed, together with the extension ".amxml". The
        ' count of the returned list alone picks the return code. With exactly one file, its entry
        ' is copied into the ByRef argument.
        listProjektdateien = WorksheetFunktionen.GetFiles(i_wb.Path, ".amxml")

        If (listProjektdateien.Count > 1) Then
            logger.SendeDebugNachricht("Projektsteuerung AufmaßÖffnen", "Mehrere XML-Dateien gefunden, Abbruch!", Nachrichtensteuerung.NachrichtenStil.Warnung)
            Return 2

        ElseIf (listProjektdateien.Count = 1) Then
            ' i_projektdateipfad is the only output besides the return code. The caller may read
            ' it only when the result is 1, because on 0 as well as on 2 it still holds whatever
            ' the caller passed in.
            i_projektdateipfad = listProjektdateien.Item(0)
            Return 1

        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Central lookup for all commands. Returns Nothing when the folder is unregistered, when the
    ''' project does not list the workbook, or when an exception occurs.
    ''' </summary>
    Private Function GetProjekt(ByRef i_wb As Excel.Workbook) As Projekt
        Try
            Dim pfadname As String = i_wb.Path


            ' Contains is tested before Item, so Item is only read for a key that exists. The
            ' DirectCast relies on the table holding only Projekt values, which holds because
            ' DateiÖffnen and NeuesProjekt add nothing else.
            If (projekte.Contains(pfadname)) Then
                Dim prj As Projekt = DirectCast(projekte.Item(pfadname), Projekt)
                ' A registered folder may also hold workbooks the project does not list.
                ' EnthältDatei filters those out, so they get Nothing even though IstProjektOffen
                ' reports True for them.
                If prj.EnthältDatei(i_wb) Then
                    Return prj
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' ProjektEinstellungen and KommentareInRaumfeldUebernehmen do nothing at all when there is no
    ''' project: no message and no exception, in contrast to the commands further down that throw.
    ''' </summary>
    Public Sub ProjektEinstellungen(ByRef i_wb As Excel.Workbook)
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.Projekteinstellungen(i_wb)

        End If
    End Sub

    ''' <summary>
    ''' ueberschreiben is forwarded unchanged; this method only resolves the project for i_wb.
    ''' </summary>
    Public Sub KommentareInRaumfeldUebernehmen(ByRef i_wb As Excel.Workbook, ueberschreiben As Boolean)
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.KommentareInRaumfeldUebernehmen(i_wb, ueberschreiben)

        End If
    End Sub

    ''' <summary>
    ''' Maps a missing project to WorkbookTyp.Kein instead of throwing. Callers can therefore use
    ''' this on any workbook, including ones in unregistered folders, and branch on the result.
    ''' </summary>
    Public Function GetWorkbookTyp(ByRef i_wb As Excel.Workbook) As Projekt.WorkbookTyp

        Dim prj As Projekt = GetProjekt(i_wb)

        If IsNothing(prj) Then
            Return Projekt.WorkbookTyp.Kein
        Else
            Return prj.GetWorkbookTyp(i_wb)
        End If

    End Function

    ''' <summary>
    ''' The type is looked up here and passed along with the workbook, so SpeichereDatei receives
    ''' both. DateiSpeichernUnter makes the same pair of calls for a save under the unchanged name.
    ''' Without a project nothing is saved, and the failure shows only in the debug log.
    ''' </summary>
    Public Sub DateiSpeichern(ByRef i_wb As Excel.Workbook)
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then

            Dim typ As Projekt.WorkbookTyp = prj.GetWorkbookTyp(i_wb)
            logger.SendeDebugNachricht("Projektsteuerung", typ.ToString & " speichern, Projekt vorhanden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.SpeichereDatei(i_wb, typ)

        Else

            logger.SendeDebugNachricht("Projektsteuerung", "Datei speichern, Projekt NICHT vorhanden", Nachrichtensteuerung.NachrichtenStil.Fehler)
        End If
    End Sub

    ''' <summary>
    ''' Same folder and name gives a plain project save. Same folder with a new name lets the user
    ''' decide whether the copy joins the project. Another folder takes the workbook out of the
    ''' project after confirmation. OhneEvents is returned exactly where SaveAs was called here.
    ''' </summary>
    Public Function DateiSpeichernUnter(ByRef i_wb As Excel.Workbook, ByVal speichername As String) As Projektsteuerung.AufmaßÖffnenResultat

        ' The project is looked up first, but the path split below runs in every case. A
        ' speichername without any backslash makes LastIndexOf return -1, and Substring(0, -1)
        ' then throws, even when there is no project.
        Dim prj As Projekt = GetProjekt(i_wb)

        ' Workbook.Path gives the folder without a trailing backslash, the same form newpath gets
        ' from the cut below, so the two compare directly. The comparison is a plain string test,
        ' so two different spellings of one folder count as different folders.
        Dim oldpath As String = i_wb.Path
        ' The folder is everything before the last backslash, and the file name everything after
        ' it.
        Dim newpath As String = speichername.Substring(0, speichername.LastIndexOf("\"))

        Dim oldfilename As String = i_wb.Name
        ' Example: "C:\Bau\Aufmaß2.xlsx" has length 19 and its last backslash at index 6. newpath
        ' is therefore "C:\Bau", and newfilename starts at index 7 with length 19 - 6 - 1 = 12,
        ' giving "Aufmaß2.xlsx".
        Dim newfilename As String = speichername.Substring(speichername.LastIndexOf("\") + 1, speichername.Length - speichername.LastIndexOf("\") - 1)

        ' Without a project nothing is saved, and the function ends with the default result
        ' MitEvents.
        If prj Is Nothing Then

            logger.SendeDebugNachricht("Projektsteuerung", "Datei speichern unter, Projekt NICHT vorhanden", Nachrichtensteuerung.NachrichtenStil.Fehler)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Datei speichern unter, Projekt vorhanden", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            Dim typ As Projekt.WorkbookTyp = prj.GetWorkbookTyp(i_wb)
            logger.SendeDebugNachricht("Projektsteuerung", typ.ToString & " Datei speichern unter", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            ' Three outcomes follow: same folder and same name, same folder with a new name, and a
            ' different folder. Only the last two ask the user, and only the different-folder case
            ' warns that the workbook leaves the project.
            If (oldpath = newpath) Then
                If (oldfilename = newfilename) Then
                    ' Handled like DateiSpeichern. Afterwards the code falls out of the If blocks,
                    ' and the function returns MitEvents by default.
                    prj.SpeichereDatei(i_wb, typ)
                Else

                    ' Ja keeps the copy in the project, Nein saves it outside the project, and
                    ' Abbrechen saves nothing. An answer that matches none of the three cases
                    ' leaves the Select and also ends with the default MitEvents.
                    Dim antwort2 As Nachrichtensteuerung.Antwort = logger.ErwarteNutzerAntwort("Soll die Datei unter dem Namen " & newfilename & " dem Projekt hinzugefügt werden?", Nachrichtensteuerung.AntwortArt.JaNeinAbbrechen)
                    Select Case antwort2
                        Case Nachrichtensteuerung.Antwort.Ja
                            ' Only the bare file name is passed, since the folder equals the
                            ' current one.
                            prj.SpeichereDateiUnter(i_wb, newfilename, typ)
                            Return AufmaßÖffnenResultat.MitEvents
                        Case Nachrichtensteuerung.Antwort.Nein
                            ' The workbook is taken out of the project before it is saved under
                            ' the new name.
                            prj.SchließeDatei(i_wb, True)
                            i_wb.SaveAs(speichername, Excel.XlWindowState.xlNormal)
                            Return AufmaßÖffnenResultat.OhneEvents
                        Case Nachrichtensteuerung.Antwort.Abbrechen
                            ' Cancelling returns the same value as the Ja branch. The result alone
                            ' therefore does not tell a caller whether the project saved the copy
                            ' or nothing was saved.
                            Return AufmaßÖffnenResultat.MitEvents
                    End Select
                End If
            Else

                ' The warning comes before any change, so answering Nein leaves the workbook in
                ' the project and unsaved.
                Dim antwort As Nachrichtensteuerung.Antwort = logger.ErwarteNutzerAntwort("Da die Datei in einem anderen Ordner gespeichert wird, bleibt sie nicht Teil des Projekts! Soll der Vorgang fortgesetzt werden?", Nachrichtensteuerung.AntwortArt.JaNein)
                ' Any answer other than Nein continues with the save.
                If (antwort = Nachrichtensteuerung.Antwort.Nein) Then
                    Return AufmaßÖffnenResultat.MitEvents
                Else
                    ' True is passed here, as in the Nein branch above, while DateiSchließen
                    ' passes False. The Boolean that SchließeDatei returns is not looked at on
                    ' this path, so the table entry for the folder stays even if this was its last
                    ' workbook.
                    prj.SchließeDatei(i_wb, True)
                    i_wb.SaveAs(speichername, Excel.XlWindowState.xlNormal)
                    Return AufmaßÖffnenResultat.OhneEvents
                End If

            End If

        End If
    End Function

    ''' <summary>
    ''' The six getters below share one rule: for a workbook without a project they return Nothing
    ''' instead of throwing. Every caller must check the result before using the path or object.
    ''' </summary>
    Public Function AktuellerRLPfad(ByRef i_wb As Excel.Workbook) As String

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetRLPfad
        Else
            Return Nothing
        End If
    End Function

    Public Function AktuellerLVPfad(ByRef i_wb As Excel.Workbook) As String

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetLVPfad
        Else
            Return Nothing
        End If
    End Function

    Public Function AktuellesLV(ByRef i_wb As Excel.Workbook) As LV

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetLV
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The same layout object is what DateiÖffnen and AufmaßZuProjektÖffnen hand to each new
    ''' AufmaßOffen.
    ''' </summary>
    Public Function AktuellesLayout(ByRef i_wb As Excel.Workbook) As AufmaßLayout

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetLayout
        Else
            Return Nothing
        End If
    End Function

    Public Function AktuelleRL(ByRef i_wb As Excel.Workbook) As RL
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetRL
        Else
            Return Nothing
        End If
    End Function

    Public Function AktuellerFormatter(ByRef i_wb As Excel.Workbook) As OZFormatter
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.GetFormatter
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The project's Boolean is passed straight back, with i_many and the range forwarded
    ''' unchanged. No exception is raised for an unknown workbook.
    ''' </summary>
    Public Function DateiSheetChange(ByRef i_wb As Excel.Workbook, i_sh As Excel.Worksheet, i_target As Excel.Range, i_many As Boolean) As Boolean
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.DateiSheetChange(i_wb, i_sh, i_target, i_many)
        Else
            logger.SendeDebugNachricht("Projektsteuerung DateiSheetChange", "Projekt ist unbekannt", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' With no project, the change is reported to the caller as True.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same fallback as DateiSheetChange: True for an unknown workbook. The debug line also uses
    ''' the DateiSheetChange label, so log entries from both methods look alike.
    ''' </summary>
    Public Function DateiSheetChangeLoeschen(ByRef i_wb As Excel.Workbook, i_sh As Excel.Worksheet, i_target As Excel.Range) As Boolean
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            Return prj.DateiSheetChangeLoeschen(i_wb, i_sh, i_target)
        Else
            logger.SendeDebugNachricht("Projektsteuerung DateiSheetChange", "Projekt ist unbekannt", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return True
        End If
    End Function


    ''' <summary>
    ''' With no project this throws rather than returning quietly, as do most commands below.
    ''' </summary>
    Public Sub Raumauswahl(ByRef i_wb As Excel.Workbook, ByRef i_sh As Excel.Worksheet, i_target As Excel.Range, ByRef i_raum As String)
        ' i_raum is ByRef and handed to the project as it is. The exception message carries the
        ' workbook name, so the failing file can be identified.
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.Raumauswahl(i_wb, i_sh, i_target, i_raum)
        Else
            Throw New Exception("Raumauswahl " & i_wb.Name & " nicht möglich, Projekt nicht gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as Raumauswahl, with the position string in place of the room. A missing
    ''' project throws.
    ''' </summary>
    Public Sub Positionsauswahl(ByRef i_wb As Excel.Workbook, ByRef i_sh As Excel.Worksheet, i_target As Excel.Range, ByRef i_position As String)
        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.Positionsauswahl(i_wb, i_sh, i_target, i_position)
        Else
            Throw New Exception("Positionsauswahl " & i_wb.Name & " nicht möglich, Projekt nicht gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' The project entry is dropped only when SchließeDatei reports no further workbooks and the LV
    ''' and RL are closed. When the user setting checked below is on, the forecast must be closed as
    ''' well. An unknown project throws.
    ''' </summary>
    Public Sub DateiSchließen(ByRef i_wb As Excel.Workbook)

        ' The path is read before closing, while the workbook can still be asked for it.
        Dim pfadname As String = i_wb.Path
        Dim prj As Projekt = GetProjekt(i_wb)
        Dim application As Excel.Application = i_wb.Application

        logger.SendeDebugNachricht("Projektsteuerung", "Datei " & i_wb.Name & " schließen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        ' An unknown workbook goes to the Else branch below, which logs and throws. Callers that
        ' close arbitrary workbooks need to check GehörtDateizuProjekt first or catch the
        ' exception.
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "Projekt ist offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)


            ' False means other workbooks of the project are still open, so the entry stays.
            If prj.SchließeDatei(i_wb, False) Then

                ' With the setting on, three open flags are checked. With it off, only LV and RL
                ' are checked, and ForecastOffen is not consulted, so an open forecast does not
                ' keep the entry alive.
                If (Benutzereinstellungen.GetInstance.KommentareSiemens) Then

                    If Not prj.LVOffen AndAlso Not prj.RLOffen AndAlso Not prj.ForecastOffen Then

                        ' Removing the entry lets a later DateiÖffnen for this folder call
                        ' Hashtable.Add again without a duplicate-key error. That call then
                        ' deserializes a fresh project from the file.
                        projekte.Remove(pfadname)

                        logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "Das war die letzte geöffnete Datei zum Projekt", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                    Else

                        logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "RL, Forecast und/oder LV zum Projekt sind offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    End If

                Else

                    If Not prj.LVOffen AndAlso Not prj.RLOffen Then

                        projekte.Remove(pfadname)

                        logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "Das war die letzte geöffnete Datei zum Projekt", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                    Else

                        logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "RL und/oder LV zum Projekt sind offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                    End If

                End If
            Else
                ' Nothing is removed here. The next workbook of this folder to close repeats the
                ' same check.
                logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "Weitere Dateien zum Projekt sind offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            End If

        Else
            logger.SendeDebugNachricht("Projektsteuerung DateiSchließen", "Projekt ist unbekannt", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Projekt schließen: Projekt ist unbekannt.")

        End If

    End Sub

    ''' <summary>
    ''' Works only for a workbook whose project is already registered; otherwise the method returns
    ''' silently without opening anything. The AufmaßOffen wrapper is built from the workbook and
    ''' the project's layout, the same way as in DateiÖffnen.
    ''' </summary>
    Public Sub AufmaßZuProjektÖffnen(ByRef i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung AufmaßÖffnen", "Aufmaß " & i_wb.Name & " öffnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)

        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung AufmaßÖffnen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)


            prj.OeffneAufmass(New AufmaßOffen(i_wb, prj.GetLayout))

        End If
    End Sub

    ''' <summary>
    ''' The three refresh methods do nothing without a project. i_wb only selects which project
    ''' refreshes; the refresh calls themselves take no workbook.
    ''' </summary>
    Public Sub LVAktualisieren(ByRef i_wb As Excel.Workbook)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung LVAktualisieren", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

            prj.LVAktualisieren()
        End If
    End Sub

    Public Sub RLAktualisieren(ByRef i_wb As Excel.Workbook)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung RLAktualisieren", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.RLAktualisieren()
        End If
    End Sub

    Public Sub ForecastAktualisieren(ByRef i_wb As Excel.Workbook)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ForecastAktualisieren", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ForecastAktualisieren()
        End If
    End Sub

    ''' <summary>
    ''' The project is registered before dispatching because the handlers below find it through
    ''' GetProjekt. Hashtable.Add throws if the folder is already registered, so this applies only
    ''' to folders not yet in the table.
    ''' </summary>
    Public Function DateiÖffnen(ByRef i_wb As Excel.Workbook, i_projektdatei As String) As Projektsteuerung.AufmaßÖffnenResultat


        Dim prj As Projekt = Nothing

        logger.SendeDebugNachricht("Projektsteuerung", "Aufmaß " & i_wb.Name & " öffnen mit Projektdatei " & i_projektdatei, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        ' When the project file does not list this workbook, nothing is registered, the user gets
        ' a warning and OhneEvents is returned.
        If Projekt.EnthältProjektDatei(i_projektdatei, i_wb) Then
            ' The project is read fresh from the file on every call, so nothing from an earlier
            ' Projekt object for this folder is reused.
            prj = Projekt.XmlDeserialize(i_projektdatei)
            ' Keyed by the workbook's folder, which is how GetProjekt looks it up. NeuesProjekt
            ' keys by prj.Pfadname instead, so a project made there is found only for workbooks
            ' whose Path equals that string.
            projekte.Add(i_wb.Path, prj)

            ' There is no Case Else. A type not listed here, such as Kein, still leaves the
            ' project registered but opens nothing for this workbook.
            Select Case prj.GetWorkbookTyp(i_wb)
                Case Projekt.WorkbookTyp.Aufmaß
                    prj.OeffneAufmass(New AufmaßOffen(i_wb, prj.GetLayout))
                Case Projekt.WorkbookTyp.LV
                    LVZuProjektÖffnen(i_wb)
                Case Projekt.WorkbookTyp.RL
                    RLZuProjektÖffnen(i_wb)
                Case Projekt.WorkbookTyp.Forecast
                    ForecastZuProjektÖffnen(i_wb)

            End Select
            ' All three refreshes run whatever type of workbook was opened.
            LVAktualisieren(i_wb)
            RLAktualisieren(i_wb)
            ForecastAktualisieren(i_wb)

            Return AufmaßÖffnenResultat.MitEvents
        Else
            ' Nothing is registered on this path, so every later command for this workbook finds
            ' no project: GetWorkbookTyp gives Kein and most commands throw.
            logger.SendeNutzerNachricht(Nachrichtensteuerung.WarnungKeineFunktionalität, Nachrichtensteuerung.NachrichtenStil.Warnung)
            Return AufmaßÖffnenResultat.OhneEvents
        End If

    End Function

    ''' <summary>
    ''' i_AN and i_BV need at least two entries each, and only the first two are used. The project
    ''' is registered under its own Pfadname after the first Aufmaß is created.
    ''' </summary>
    Public Function NeuesProjekt(ByRef i_wb As Excel.Workbook, ByRef i_strProjektdatei As String, ByRef i_BV() As String, ByRef i_AN() As String, ByRef i_formatter As OZFormatter, ByRef i_vorlage As String, ByRef i_lv As LV, ByRef i_rl As RL, ByRef i_startblatt As Integer, ByRef i_rabatt As Double) As Projekt
        logger.SendeDebugNachricht("Projektsteuerung", "Neues Projekt " & i_strProjektdatei & " erstellen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim prj As New Projekt(i_strProjektdatei, i_formatter, i_vorlage, i_lv, i_rl, i_rabatt)
        ' Arrays shorter than two entries throw here, before NeuesAufmaß and before Add, so the
        ' table stays unchanged.
        prj.AN1 = i_AN(0)
        prj.AN2 = i_AN(1)
        prj.BV1 = i_BV(0)
        prj.BV2 = i_BV(1)
        prj.Startblatt = i_startblatt

        ' Runs before the Add below, so if creating the Aufmaß throws, the project never enters
        ' the table.
        prj.NeuesAufmaß(i_wb)

        ' Hashtable.Add throws ArgumentException when Pfadname is already a key. A second project
        ' for a registered folder therefore fails at this point, after its first Aufmaß has
        ' already been created.
        projekte.Add(prj.Pfadname, prj)

        Return prj


    End Function

    ''' <summary>
    ''' wb, not i_wb, is handed on, so the result is whatever prj.NeuesAufmaß leaves in it. i_wb
    ''' only selects the project.
    ''' </summary>
    Public Function NeuesAufmaß(ByRef i_wb As Excel.Workbook) As Excel.Workbook
        Dim wb As Excel.Workbook = Nothing
        logger.SendeDebugNachricht("Projektsteuerung", "Neues Aufmaß zu " & i_wb.Name & " erstellen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.NeuesAufmaß(wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Neues Aufmaß zu " & i_wb.Name & " erstellen, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' The exception follows an error-level debug message. wb stays Nothing and is never
            ' returned on this path.
            Throw New Exception("Neues Aufmaß zu " & i_wb.Name & " erstellen nicht möglich, kein Projekt gefunden.")
        End If
        Return wb
    End Function

    ''' <summary>
    ''' NeuesBlatt, KommentarEinfuegen, BlattLoeschen, BlattKopieren and Zwischensumme follow one
    ''' pattern: a debug message, the lookup, then either the project call or a second, error-level
    ''' message followed by an exception naming the workbook.
    ''' </summary>
    Public Sub NeuesBlatt(ByRef i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung", "Neues Blatt zu " & i_wb.Name & " erstellen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.NeuesBlatt(i_wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Neues Blatt zu " & i_wb.Name & " erstellen, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Neues Blatt zu " & i_wb.Name & " erstellen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub

    ''' <summary>
    ''' The sheet and the selection are handed on unchanged.
    ''' </summary>
    Public Sub KommentarEinfuegen(ByRef i_wb As Excel.Workbook, ByRef i_sh As Excel.Worksheet, ByRef i_sel As Excel.Range)
        logger.SendeDebugNachricht("Projektsteuerung", "Kommentar in " & i_wb.Name & " einfügen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.KommentarEinfuegen(i_wb, i_sh, i_sel)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Kommentar in  " & i_wb.Name & " einfügen, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Kommentar in  " & i_wb.Name & " einfügen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub

    Public Sub BlattLoeschen(ByRef i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung", "Blatt zu " & i_wb.Name & " löschen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.BlattLoeschen(i_wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Blatt zu " & i_wb.Name & " löschen, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Blatt zu " & i_wb.Name & " löschen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub

    Public Sub BlattKopieren(ByRef i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung", "Blatt zu " & i_wb.Name & " kopieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.BlattKopieren(i_wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Blatt zu " & i_wb.Name & " kopieren, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Blatt zu " & i_wb.Name & " kopieren nicht möglich, kein Projekt gefunden.")
        End If

    End Sub


    ''' <summary>
    ''' No workbook exists yet. wb starts as Nothing and goes ByRef through NeuesProjekt before it
    ''' is passed to ImportiereAufmaße. Start sheet 1 and discount 0 are fixed for imports.
    ''' </summary>
    Public Sub ImportiereProjekt(i_dateien() As String, i_projektdatei As String, i_BV() As String, i_AN() As String, i_formatter As OZFormatter, i_lv As LV, i_rl As RL, i_stromkreisimport As Boolean)

        Dim wb As Excel.Workbook = Nothing

        Dim vorlage As String

        ' The flag chooses the template here and is also passed to ImportiereAufmaße below, so
        ' both steps work with the same kind of import.
        If i_stromkreisimport Then
            vorlage = GlobaleVariablen.g_ExcelApplication.GetStromkreisAufmaßVorlageXML
        Else
            vorlage = GlobaleVariablen.g_ExcelApplication.GetAltesAufmaßVorlageXML
        End If

        Dim prj As Projekt = NeuesProjekt(wb, i_projektdatei, i_BV, i_AN, i_formatter, vorlage, i_lv, i_rl, 1, 0)
        logger.SendeDebugNachricht("Projektsteuerung", "ImportiereProjekt", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        ' wb is read after NeuesProjekt returns. Whatever NeuesProjekt and its NeuesAufmaß leave
        ' in the ByRef variable is the workbook the imported files go into.
        prj.ImportiereAufmaße(i_dateien, wb, i_stromkreisimport)
    End Sub

    Public Sub Zwischensumme(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung", "Zwischensumme in " & i_wb.Name & " berechnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.Zwischensumme(i_wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Zwischensumme in " & i_wb.Name & " berechnen, kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Zwischensumme in " & i_wb.Name & " berechnen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub


    ''' <summary>
    ''' i_importFilename serves twice: its file-name part looks for an already open workbook, and
    ''' the full path opens the file when none is found.
    ''' </summary>
    Public Sub ImportiereAufmaßBlätter(ByRef i_wb As Excel.Workbook, ByRef i_importFilename As String)
        logger.SendeDebugNachricht("Projektsteuerung", "Zwischensumme in " & i_wb.Name & " berechnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)

        If prj IsNot Nothing Then
            ' Taskbar entries are hidden while the import file is open and shown again afterwards.
            GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = False
            Dim import As Excel.Workbook
            Dim fileAlreadyOpen As Boolean
            ' A workbook already open under the same file name is used whatever folder it came
            ' from. Since fileAlreadyOpen then stays False, that workbook is left open after the
            ' import.
            Try
                ' The indexer throws when no open workbook has this name, and the file is then
                ' opened read-only.
                import = GlobaleVariablen.g_ExcelApplication.Workbooks(WorksheetFunktionen.ExtrahiereDateiName(i_importFilename))
            Catch ex As Exception
                import = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(i_importFilename, , True)
                ' Set only when the file was opened here, so only that copy is closed, without
                ' saving.
                fileAlreadyOpen = True
            End Try

            ' Import errors are shown to the user and not rethrown, so the close and the taskbar
            ' reset still run.
            Try

                ' The project receives both workbooks as objects, so the file name is no longer
                ' needed past this point.
                prj.ImportiereAufmaßBlätter(i_wb, import)
            Catch ex As Exception
                logger.SendeNutzerNachricht("Der Import ist fehlgeschlagen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)

            End Try
            If fileAlreadyOpen Then
                import.Close(False)
            End If
            GlobaleVariablen.g_ExcelApplication.ShowWindowsInTaskBar = True

        Else
            logger.SendeDebugNachricht("Projektsteuerung", "ImportiereAufmaßBlätter in " & i_wb.Name & ", kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("ImportiereAufmaßBlätter in " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If


    End Sub

    ''' <summary>
    ''' The LV imports, the DA import and RLImportieren pass the file path unchanged to the project.
    ''' Their messages name the file, not the workbook.
    ''' </summary>
    Public Sub LVImportierenGAEB(i_wb As Excel.Workbook, i_datei As String)

        logger.SendeDebugNachricht("Projektsteuerung", "LV importieren GAEB " & i_datei, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.LVImportierenGAEB(i_wb, i_datei)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "LV importieren GAEB " & i_datei & " kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("LV importieren GAEB " & i_datei & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub LVImportierenText(i_wb As Excel.Workbook, i_datei As String)

        logger.SendeDebugNachricht("Projektsteuerung", "LV importieren Text " & i_datei, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.LVImportierenText(i_wb, i_datei)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "LV importieren Text " & i_datei & " kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("LV importieren Text " & i_datei & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub DAImportieren(i_wb As Excel.Workbook, i_datei As String)

        logger.SendeDebugNachricht("Projektsteuerung", "Aufmaß aus DA importieren " & i_datei, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.DAImportieren(i_wb, i_datei)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "Aufmaß aus DA importieren " & i_datei & " kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Aufmaß aus DA importieren " & i_datei & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub


    Public Sub AufmaßDruckvorschau(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung", "AufmaßDrucken " & i_wb.Name, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.AufmaßDruckvorschau(i_wb)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "AufmaßDrucken " & i_wb.Name & ", kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Aufmaß " & i_wb.Name & " drucken nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub RLImportieren(i_wb As Excel.Workbook, i_datei As String)

        logger.SendeDebugNachricht("Projektsteuerung", "RL importieren " & i_datei, Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            prj.RLImportieren(i_wb, i_datei)
        Else
            logger.SendeDebugNachricht("Projektsteuerung", "RL importieren " & i_datei & " kein Projekt gefunden", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("RL importieren " & i_datei & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' The three ...ZuProjektÖffnen methods take i_wb ByVal and throw when no project is found.
    ''' DateiÖffnen calls them right after registering the project.
    ''' </summary>
    Public Sub LVZuProjektÖffnen(ByVal i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung LVZuProjektÖffnen", "LV " & i_wb.Name & " öffnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung LVZuProjektÖffnen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.HandleLVÖffnen(i_wb)
        Else
            Throw New Exception("LV zu Projekt " & i_wb.Name & " öffnen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub

    Public Sub RLZuProjektÖffnen(ByVal i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung RLZuProjektÖffnen", "RL " & i_wb.Name & " öffnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung RLZuProjektÖffnen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.HandleRLÖffnen(i_wb)
        Else
            Throw New Exception("RL zu Projekt " & i_wb.Name & " öffnen nicht möglich, kein Projekt gefunden.")
        End If

    End Sub

    Public Sub ForecastZuProjektÖffnen(ByVal i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung ForecastZuProjektÖffnen", "RL " & i_wb.Name & " öffnen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ForecastZuProjektÖffnen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.HandleForecastÖffnen(i_wb)
        Else
            Throw New Exception("Forecast zu Projekt " & i_wb.Name & " öffnen nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' AMAnzeigen, LVAnzeigen, ForecastAnzeigen and RLAnzeigen pass nothing from the workbook to
    ''' the project. i_wb only chooses which project is asked to show its part.
    ''' </summary>
    Public Sub AMAnzeigen(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung AMAnzeigen", "Aufmaß zu " & i_wb.Name & " anzeigen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung AMAnzeigen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.AMAnzeigen()
        Else
            Throw New Exception("Aufmaß zu Projekt " & i_wb.Name & " anzeigen nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub LVAnzeigen(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung LVAnzeigen", "LV zu " & i_wb.Name & " anzeigen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung LVAnzeigen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.LVAnzeigen()
        Else
            Throw New Exception("LV zu Projekt " & i_wb.Name & " anzeigen nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub ForecastAnzeigen(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung ForecastAnzeigen", "Forecast zu " & i_wb.Name & " anzeigen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ForecastAnzeigen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ForecastAnzeigen()
        Else
            Throw New Exception("Forecast zu Projekt " & i_wb.Name & " anzeigen nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub RLAnzeigen(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung RLAnzeigen", "RL zu " & i_wb.Name & " anzeigen", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung RLAnzeigen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.RLAnzeigen()
        Else
            Throw New Exception("RL zu Projekt " & i_wb.Name & " anzeigen nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' All export options go to the project unchanged, in the order of this signature. This class
    ''' only resolves the project and throws when there is none.
    ''' </summary>
    Public Sub ExportiereDA11(ByRef i_wb As Excel.Workbook, i_dateiname As String, i_mitraum As Boolean, i_2009 As Boolean, i_nullen As Boolean, i_kommentar As Boolean, i_formel As Boolean)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ExportiereDA11(i_wb, i_dateiname, i_mitraum, i_2009, i_nullen, i_kommentar, i_formel)
        Else
            Throw New Exception("Aufmaß " & i_wb.Name & " in DA11 exportieren nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' DA11S takes only the 2009 and zero flags, DA11E leaves out the formula flag, and DA12 takes
    ''' just the file name.
    ''' </summary>
    Public Sub ExportiereDA11S(ByRef i_wb As Excel.Workbook, i_dateiname As String, i_2009 As Boolean, i_nullen As Boolean)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11S", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ExportiereDA11S(i_wb, i_dateiname, i_2009, i_nullen)
        Else
            Throw New Exception("Aufmaß " & i_wb.Name & " in DA11S exportieren nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub ExportiereDA11E(ByRef i_wb As Excel.Workbook, i_dateiname As String, i_mitraum As Boolean, i_2009 As Boolean, i_nullen As Boolean, i_kommentar As Boolean)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11E", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ExportiereDA11E", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ExportiereDA11E(i_wb, i_dateiname, i_mitraum, i_2009, i_nullen, i_kommentar)
        Else
            Throw New Exception("Aufmaß " & i_wb.Name & " in DA11E exportieren nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub ExportiereDA12(ByRef i_wb As Excel.Workbook, i_dateiname As String)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereDA12", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ExportiereDA12", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ExportiereDA12(i_wb, i_dateiname)
        Else
            Throw New Exception("Aufmaß " & i_wb.Name & " in DA12 exportieren nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' The order of the four flags differs from ExportiereDA11: kommentar and formel come first
    ''' here, then 2009 and nullen, and they are forwarded in that same order.
    ''' </summary>
    Public Sub ExportiereX31(ByRef i_wb As Excel.Workbook, i_dateiname As String, i_kommentar As Boolean, i_formel As Boolean, i_2009 As Boolean, i_nullen As Boolean)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereX31", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung ExportiereX31", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.ExportiereX31(i_wb, i_dateiname, i_kommentar, i_formel, i_2009, i_nullen)
        Else
            Throw New Exception("Aufmaß " & i_wb.Name & " in X31 exportieren nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' Reads an X31 file of the form ExportiereIxdalinX31 writes back into the Aufmaßblatt sheets:
    ''' the sheet number of each takeoff row picks the sheet, the item number the column (row 11,
    ''' columns I to Y), the location the row (column C, rows 14 to 46), where the quantity goes.
    ''' </summary>
    Public Sub ImportiereIxdalinX31(ByRef i_wb As Excel.Workbook, i_dateiname As String)
        logger.SendeDebugNachricht("Projektsteuerung ImportiereIxdalinX31", i_dateiname & " nach " & i_wb.Name & " importieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        ' Unlike the commands above, this import needs no registered project. It works directly on
        ' the sheets of i_wb.
        logger.AktualisiereBerechnungsStatus("Aufmaß wird importiert")

        Dim blätter As New List(Of Excel.Worksheet)
        ' Sheets are collected in workbook order. The sheet number in each Row counts from 1 over
        ' this list, matching the export, which counts matching sheets from 0 and writes the
        ' counter plus one.
        For Each ws As Excel.Worksheet In i_wb.Sheets
            If ws.Name.Contains("Aufmaßblatt") Then blätter.Add(ws)
        Next

        Dim doc As New System.Xml.XmlDocument
        ' Load reads the whole file into memory. It throws on a missing file or malformed XML
        ' before any cell is changed.
        doc.Load(i_dateiname)
        Dim ns As New System.Xml.XmlNamespaceManager(doc.NameTable)
        ' The prefix g exists only for these queries. Elements in any other namespace are not
        ' matched, so a file in a different namespace imports nothing.
        ns.AddNamespace("g", "http://www.gaeb.de/GAEB_DA_XML/DA31/3.2")

        For Each item As System.Xml.XmlElement In doc.SelectNodes("//g:Item", ns)
            ' The component number is the RNoPart of every enclosing BoQCtgy and of the item.
            Dim teile As New List(Of String)
            ' SelectNodes returns the nodes in document order, outermost first. Example: a BoQCtgy
            ' with RNoPart "01" containing a BoQCtgy "2" containing an Item "3" gives the parts
            ' "01", "2", "3" and the number "01.2.3".
            For Each teil As System.Xml.XmlElement In item.SelectNodes("ancestor-or-self::*[@RNoPart]", ns)
                teile.Add(teil.GetAttribute("RNoPart"))
            Next
            Dim bauteil As String = String.Join(".", teile)

            ' Each QDetermItem is one quantity. Several under one item all go into the same
            ' column, on rows chosen by their locations.
            For Each qdeterm As System.Xml.XmlElement In item.SelectNodes("g:QtyDeterm/g:QDetermItem", ns)
                Dim row As String = qdeterm.SelectSingleNode("g:QTakeoff/@Row", ns).Value
                ' The quantity starts at offset 31 and ends before the first "=". Example:
                ' "12,50=" from offset 31 leaves "12,50", which CDbl reads with the current
                ' culture as 12.5 where the comma is the decimal separator.
                Dim menge As Double = CDbl(row.Substring(31).Split("="c)(0).Trim)
                ' The four characters from offset 69 are the sheet number. Example: "0002" gives 2
                ' and thus blätter(1), the second sheet whose name contains "Aufmaßblatt". A
                ' number beyond the list throws.
                Dim ws As Excel.Worksheet = blätter(CInt(row.Substring(69, 4)) - 1)
                Dim ortKnoten As System.Xml.XmlNode = qdeterm.SelectSingleNode("g:CtlgAssign/g:CtlgCode", ns)
                Dim ort As String = ""
                ' Without a CtlgCode the location is the empty string, so the quantity goes into a
                ' row whose column C is empty.
                If ortKnoten IsNot Nothing Then ort = ortKnoten.InnerText

                ' The column of this component number, else the first one without a number.
                Dim spalte As Integer = 0
                For s As Integer = 9 To 25
                    If WorksheetFunktionen.GetCellValueAsString(ws, 11, s).TrimEnd("."c) = bauteil Then
                        spalte = s
                        Exit For
                    End If
                Next
                If spalte = 0 Then
                    ' The number is written into the first empty header cell, so later items with
                    ' the same number find this column in the first loop.
                    For s As Integer = 9 To 25
                        If WorksheetFunktionen.GetCellValueAsString(ws, 11, s) = "" Then
                            spalte = s
                            ws.Cells(11, spalte).Value = bauteil
                            Exit For
                        End If
                    Next
                End If

                ' The first row of this location with the column still free, else a row without
                ' location whose column is free.
                Dim zeile As Integer = 0
                ' Example: two quantities for location "R1" in the same column. The first takes
                ' the row already labelled R1. The second finds that cell filled, falls to the
                ' second loop, takes an empty row and writes R1 into its column C.
                For z As Integer = 14 To 46
                    If WorksheetFunktionen.GetCellValueAsString(ws, z, 3) = ort And WorksheetFunktionen.GetCellValueAsString(ws, z, spalte) = "" Then
                        zeile = z
                        Exit For
                    End If
                Next
                If zeile = 0 Then
                    For z As Integer = 14 To 46
                        If WorksheetFunktionen.GetCellValueAsString(ws, z, 3) = "" And WorksheetFunktionen.GetCellValueAsString(ws, z, spalte) = "" Then
                            zeile = z
                            ws.Cells(zeile, 3).Value = ort
                            Exit For
                        End If
                    Next
                End If

                ' The quantity is stored as a number, not text. Both loops only pick a row whose
                ' cell in this column is still empty.
                ws.Cells(zeile, spalte).Value = menge
            Next
        Next

    End Sub

    ''' <summary>
    ''' Like the import, this export reads the sheets directly and needs no registered project. It
    ''' first gathers every column of every Aufmaßblatt, then writes one nested structure per
    ''' component number in sorted order.
    ''' </summary>
    Public Sub ExportiereIxdalinX31(ByRef i_wb As Excel.Workbook, i_dateiname As String, i_kommentar As Boolean, i_formel As Boolean, i_2009 As Boolean, i_nullen As Boolean)
        logger.SendeDebugNachricht("Projektsteuerung ExportiereIxdalinX31", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)


        logger.AktualisiereBerechnungsStatus("Aufmaß wird exportiert")

        Dim ws As Excel.Worksheet
        Dim zeile As Integer = 0
        Dim source_planungsebene As String = ""
        Dim source_ort As String = ""
        Dim source_nt As String = ""
        Dim bauteile_array As New List(Of String)

        ' Holds one Object() of 36 slots per column and sheet. Each slot is itself a four-element
        ' record for one row of that column.
        Dim bauteile_list As New List(Of Object)

        ' Column letters for the takeoff row. Index 0 to 25 maps to A to Z, which is why
        ' currentRow wraps to 0 once it passes 25.
        Dim booleanArray As String() = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z".Split(",")
        ' One running row counter per Aufmaßblatt, indexed by the sheet counter zeilenIndex. The
        ' upper bound Sheets.Count leaves room even if every sheet matches.
        Dim countArray(i_wb.Sheets.Count) As Integer
        ' Counts matching sheets only, starting at 0. It is stored in each record and later turned
        ' into the four-digit sheet number.
        Dim zeilenIndex As Integer = 0
        Dim spaltenIndex As Integer = 0

        ' Only sheets whose name contains "Aufmaßblatt" are read. Their order in the workbook
        ' gives the sheet counter stored with each record.
        For Each ws In i_wb.Sheets
            ' The status and debug lines are sent for every sheet, including sheets that are then
            ' skipped.
            logger.AktualisiereBerechnungsStatus("Daten aus Ixdalin Aufmaß, Blatt " & ws.Name & " lesen")
            logger.SendeDebugNachricht("Projektsteuerung ExportiereIxdalinX31 BLATT", "Daten aus Ixdalin Aufmaß, Blatt " & ws.Name & " lesen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            If ws.Name.Contains("Aufmaßblatt") Then
                Dim source_maÜ As String = WorksheetFunktionen.GetCellValueAsString(ws, 4, 3)
                Dim source_pgr As String = WorksheetFunktionen.GetCellValueAsString(ws, 6, 3)
                Dim source_lfd_nr As String = WorksheetFunktionen.GetCellValueAsString(ws, 8, 3)
                Dim source_text As String = WorksheetFunktionen.GetCellValueAsString(ws, 9, 4)
                source_planungsebene = WorksheetFunktionen.GetCellValueAsString(ws, 4, 4)
                source_ort = WorksheetFunktionen.GetCellValueAsString(ws, 5, 4)
                source_nt = WorksheetFunktionen.GetCellValueAsString(ws, 6, 4)
                Dim source_gv As String = WorksheetFunktionen.GetCellValueAsString(ws, 8, 4)
                Dim source_kurztext As String = WorksheetFunktionen.GetCellValueAsString(ws, 9, 5)
                Dim source_menge As String = WorksheetFunktionen.GetCellValueAsString(ws, 4, 7)

                ' Each zeile from 9 to 25 becomes one entry in bauteile_list, so every matching
                ' sheet adds 17 entries, empty ones included.
                For zeile = 9 To 25
                    Dim positionsArray(35) As Object
                    'Ort (3) Text (7) Menge (9)
                    For spaltenIndex = 11 To 46
                        ' Record layout: 0 becomes the CtlgCode, 2 is the value for this zeile, 3
                        ' is the sheet counter.
                        Dim positionsWert(3) As Object
                        ' WorksheetFunktionen takes the row first and the column second, as in the
                        ' import. Slot 0 is column C (the location) and slot 1 is column G of row
                        ' spaltenIndex. Slot 2 is the cell of that row in column zeile.
                        positionsWert(0) = WorksheetFunktionen.GetCellValueAsString(ws, spaltenIndex, 3)
                        positionsWert(1) = WorksheetFunktionen.GetCellValueAsString(ws, spaltenIndex, 7)
                        positionsWert(2) = WorksheetFunktionen.GetCellValueAsStringNT(ws, spaltenIndex, zeile)
                        positionsWert(3) = zeilenIndex
                        ' spaltenIndex 11 to 46 fills slots 0 to 35. Slot 0 holds the component
                        ' number that keys the export. Slots 3 to 35 are written as quantity
                        ' lines.
                        positionsArray(spaltenIndex - 11) = positionsWert

                    Next

                    ' The column is added even when all its cells are empty. Such entries have an
                    ' empty slot 0 value and are skipped in both later passes.
                    bauteile_list.Add(positionsArray)
                Next
                ' Sets this sheet's row counter to 0 before the sheet counter moves on.
                countArray.SetValue(0, zeilenIndex)
                zeilenIndex += 1
            End If
        Next

        Dim bauteile As String()

        ' ReDim gives Count + 1 slots. Unfilled slots stay Nothing, sort to the front and are
        ' skipped when the body is written.
        ReDim bauteile(bauteile_list.Count)
        Dim bauteilArray As String()
        ' An empty array means no level template exists yet, so the first component number becomes
        ' it.
        ReDim bauteilArray(-1)

        Dim teilebauteil As Integer = 0

        For Each item In bauteile_list

            ' Slot 0, element 2 is the header cell in row 11 of this column, which holds the
            ' component number.
            Dim bauteil_string As String = DirectCast(DirectCast(item, Object()).GetValue(0), Object()).GetValue(2).ToString
            If bauteil_string IsNot "" Then

                ' A trailing dot is dropped so "1.2." and "1.2" split into the same levels.
                If bauteil_string.Length > 0 And bauteil_string.Chars(bauteil_string.Length - 1) = "." Then

                    bauteil_string = bauteil_string.Substring(0, bauteil_string.Length - 1)

                End If

                ' Example: "1.10.3" splits into "1", "10" and "3".
                Dim teileBauteil_array As String() = bauteil_string.Split(".")

                ' Duplicates are kept, so a number used in several columns or sheets appears
                ' several times in bauteile. Each occurrence is processed once, and consecutive
                ' equal numbers end up in one shared Item element.
                bauteile.SetValue(bauteil_string, teilebauteil)
                teilebauteil += 1

                ' bauteilArray holds, per level, the longest segment seen so far. Only its lengths
                ' are used, as the BoQBkdn Length values. Example: "1.10.3" and "02.4.3" give
                ' lengths 2, 2, 1.
                If bauteilArray.Length - 1 < 0 Or Not IsArray(bauteilArray) Then

                    ' The first number's parts become the template. Each later number is read at
                    ' every template level, so it needs at least as many levels. Extra levels
                    ' beyond the template do not change the lengths.
                    bauteilArray = teileBauteil_array

                Else

                    For index As Integer = 0 To bauteilArray.Length - 1

                        If bauteilArray.ElementAt(index).ToString().Length < teileBauteil_array.ElementAt(index).ToString().Length Then

                            bauteilArray.SetValue(teileBauteil_array.ElementAt(index).ToString(), index)

                        End If
                    Next

                End If

            End If
        Next


        Dim settings As New System.Xml.XmlWriterSettings()

        settings.Indent = True

        ' XmlWriter.Create replaces an existing file of that name. With Indent set, each element
        ' goes on its own line.
        Dim writer As Xml.XmlWriter = System.Xml.XmlWriter.Create(i_dateiname, settings)
        ' The major, minor and build numbers of the running assembly's version form the program
        ' version written into ProgSystem.
        Dim asmName As System.Reflection.AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName

        writer.WriteStartElement("GAEB", "http://www.gaeb.de/GAEB_DA_XML/DA31/3.2")

        ' ToShortDateString must give day, month and year separated by dots. They are reordered
        ' below into year-month-day.
        Dim dateString As String() = DateTime.Now.ToShortDateString.Split(".")
        ' Version and VersDate are fixed text. Date and Time come from the system clock at export
        ' time.
        writer.WriteStartElement("GAEBInfo")
        writer.WriteElementString("Version", "3.2")
        writer.WriteElementString("VersDate", "2013-10")
        writer.WriteElementString("Date", dateString.GetValue(2).ToString & "-" & dateString.GetValue(1).ToString & "-" & dateString.GetValue(0).ToString)
        ' ToLongTimeString follows the current culture, like the date above.
        writer.WriteElementString("Time", DateTime.Now.ToLongTimeString)
        writer.WriteElementString("ProgSystem", "EPIC 64Bit Aufmaßmodul " & asmName.Version.Major.ToString & "." & asmName.Version.Minor.ToString & "." & asmName.Version.Build.ToString)
        writer.WriteElementString("ProgName", "EPIC Aufmaßmodul Ixdalin X31 Export")
        writer.WriteEndElement()
        writer.WriteStartElement("QtyDeterm")
        writer.WriteStartElement("QtyDetermInfo")
        writer.WriteElementString("MethodDescription", "REB23003-2009")
        writer.WriteStartElement("Creator")
        writer.WriteElementString("Name1", "k.A.")
        writer.WriteElementString("Street", "k.A.")
        writer.WriteElementString("PCode", "k.A.")
        writer.WriteElementString("City", "k.A.")
        writer.WriteEndElement() 'Creator 
        writer.WriteStartElement("Profiler")
        writer.WriteElementString("Name1", "k.A.")
        writer.WriteElementString("Street", "k.A.")
        writer.WriteElementString("PCode", "k.A.")
        writer.WriteElementString("City", "k.A.")
        writer.WriteEndElement() 'Profiler
        writer.WriteEndElement() 'QtyDetermInfo
        writer.WriteElementString("DP", "31")
        writer.WriteStartElement("OWN")
        writer.WriteStartElement("Address")
        ' Name1, Street and City carry header values of the last Aufmaßblatt read, because those
        ' variables are overwritten for every matching sheet.
        writer.WriteElementString("Name1", source_planungsebene)
        writer.WriteElementString("Street", source_ort)
        writer.WriteElementString("PCode", "k.A.")
        writer.WriteElementString("City", source_nt)
        writer.WriteEndElement() 'Address
        writer.WriteEndElement() 'OWN

        writer.WriteStartElement("BoQ")
        ' The BoQ gets a fixed ID, while each BoQCtgy and Item below gets an ID built from a new
        ' GUID.
        writer.WriteAttributeString("ID", "ID0000")
        'Zusammengefasste Bauteile Mengenermittlugn nach REB 23003-2009
        For bauteilzeile = 0 To bauteilArray.Length - 1
            Dim bauteilBKDKind As String = "BoQLevel"
            If bauteilzeile + 1 = bauteilArray.Length Then

                bauteilBKDKind = "Item"
            End If
            writer.WriteStartElement("BoQBkdn")
            writer.WriteElementString("Type", bauteilBKDKind)
            writer.WriteElementString("Length", bauteilArray.GetValue(bauteilzeile).ToString.Length.ToString)
            writer.WriteElementString("Num", "Yes")
            writer.WriteEndElement() 'BoQBkdn
        Next
        writer.WriteStartElement("BoQBkdn")
        writer.WriteElementString("Type", "Index")
        writer.WriteElementString("Length", "1")
        writer.WriteElementString("Num", "No")
        writer.WriteElementString("Alignment", "left")
        writer.WriteEndElement() 'BoQBkdn
        ' Every CtlgAssign below points to this single catalogue with CtlgID 1. Its codes are the
        ' location texts from column C.
        writer.WriteStartElement("Ctlg")
        writer.WriteElementString("CtlgID", "1")
        writer.WriteElementString("CtlgType", "locality")
        writer.WriteElementString("CtlgName", "Localities")
        writer.WriteEndElement() 'Ctlg
        writer.WriteStartElement("BoQBody")

        ' Array.Sort compares strings, not numbers, so "10.1" sorts before "9.1". Nothing slots
        ' sort first and are skipped below.
        System.Array.Sort(bauteile) 'Bauteilebene nach RBBAU alphanummerisch sortieren
        ' Carries over from one item to the next. 1 means the last level handled by a pass was a
        ' BoQCtgy, 0 means an Item. While it is 1, every deeper level also opens or closes, even
        ' if its part is unchanged.
        Dim boqctgyindex As Integer = 0
        ' Equal numbers sit next to each other after the sort. Each pass takes one of them from
        ' bauteile_list.
        For bauteilcounter = 0 To bauteile.Length - 1
            If Not IsNothing(bauteile.GetValue(bauteilcounter)) Then
                If bauteile.GetValue(bauteilcounter).ToString IsNot "" Then

                    ' These variables are declared without initial values inside the loop, so
                    ' Visual Basic keeps their values from one pass to the next.
                    ' lastOrderedPositions depends on this to hold the previous item's parts when
                    ' the next pass begins.
                    Dim orderedPositions As String()
                    Dim nextOrderedPositions As String()
                    Dim lastOrderedPositions As String()
                    Dim foundPositions As Object()
                    Dim foundNextPositions As Object()

                    ' Takes the first remaining entry with the current number and removes it. A
                    ' number that occurs in several rows or sheets therefore takes the next such
                    ' entry on its next pass.
                    For Each item As Object() In bauteile_list

                        Dim bauteil_string As String = DirectCast(DirectCast(item, Object()).GetValue(0), Object()).GetValue(2).ToString


                        If bauteil_string IsNot "" Then

                            If bauteil_string.Chars(bauteil_string.Length - 1) = "." Then

                                bauteil_string = bauteil_string.Substring(0, bauteil_string.Length - 1)

                            End If

                            If bauteil_string = bauteile.GetValue(bauteilcounter).ToString Then

                                foundPositions = item
                                ' Every path leaves this loop right after Remove, so the
                                ' enumerator is never advanced over the changed list.
                                bauteile_list.Remove(item)

                                ' The last sorted slot has no following number, so the lookahead
                                ' is skipped.
                                If bauteile.Length <= bauteilcounter + 1 Then

                                    Exit For

                                Else

                                    ' Looks ahead for an entry with the next sorted number. Its
                                    ' levels decide which elements close after this item. If
                                    ' several match, the last one wins.
                                    For Each nextItem As Object() In bauteile_list

                                        Dim nextBauteil_string As String = DirectCast(DirectCast(nextItem, Object()).GetValue(0), Object()).GetValue(2).ToString
                                        If nextBauteil_string IsNot "" Then

                                            If nextBauteil_string.Chars(nextBauteil_string.Length - 1) = "." Then

                                                nextBauteil_string = nextBauteil_string.Substring(0, nextBauteil_string.Length - 1)

                                            End If

                                            If nextBauteil_string = bauteile.GetValue(bauteilcounter + 1).ToString Then

                                                foundNextPositions = nextItem

                                            End If

                                        End If

                                    Next

                                    Exit For

                                End If
                            End If

                        End If

                    Next

                    ' The found entry's number is trimmed and split the same way as in the first
                    ' pass, so its parts line up with the template levels.
                    Dim positionBauteil_string As String = DirectCast(foundPositions.GetValue(0), Object()).GetValue(2).ToString
                    If positionBauteil_string.Chars(positionBauteil_string.Length - 1) = "." Then

                        positionBauteil_string = positionBauteil_string.Substring(0, positionBauteil_string.Length - 1)

                    End If
                    orderedPositions = positionBauteil_string.Split(".")

                    If Not IsNothing(foundNextPositions) Then

                        Dim nextPositionBauteil_string As String = DirectCast(foundNextPositions.GetValue(0), Object()).GetValue(2).ToString

                        If nextPositionBauteil_string.Chars(nextPositionBauteil_string.Length - 1) = "." Then

                            nextPositionBauteil_string = nextPositionBauteil_string.Substring(0, nextPositionBauteil_string.Length - 1)

                        End If

                        nextOrderedPositions = nextPositionBauteil_string.Split(".")

                    End If

                    ' Opening pass. A level opens a new element when it differs from the previous
                    ' item's number, or when a higher level has just opened one (boqctgyindex =
                    ' 1). Levels above the last become BoQCtgy with a BoQBody, and the last level
                    ' becomes an Item with QtyDeterm.
                    For index As Integer = 0 To bauteilArray.Length - 1
                        ' A fresh GUID is made for every level on every pass, even when that level
                        ' opens no element.
                        Dim myGuid As Guid = Guid.NewGuid()
                        ' The ID suffix is the first group of a new GUID, eight hex digits.
                        Dim myGuidString As String = myGuid.ToString().Split("-").GetValue(0).ToString()

                        ' Example with template lengths 2 and 1 and the numbers "1.1" then "1.2".
                        ' The first item opens BoQCtgy "1" with its BoQBody and Itemlist, then
                        ' Item "1". The second finds level 0 unchanged and the flag at 0, so it
                        ' opens only Item "2".
                        If bauteilArray.Length - 1 = index Then

                            If IsNothing(lastOrderedPositions) Then

                                boqctgyindex = 0

                                writer.WriteStartElement("Item")
                                writer.WriteAttributeString("ID", "ID" & myGuidString)
                                writer.WriteAttributeString("RNoPart", Trim(orderedPositions.GetValue(index).ToString))
                                writer.WriteStartElement("QtyDeterm")
                                'Bauteile auflisten 


                            Else

                                If boqctgyindex = 1 Or lastOrderedPositions.GetValue(index).ToString <> orderedPositions.GetValue(index).ToString Then
                                    boqctgyindex = 0
                                    writer.WriteStartElement("Item")
                                    writer.WriteAttributeString("ID", "ID" & myGuidString)
                                    writer.WriteAttributeString("RNoPart", Trim(orderedPositions.GetValue(index).ToString))
                                    writer.WriteStartElement("QtyDeterm")
                                    'Bauteile auflisten
                                End If
                            End If
                        Else
                            If IsNothing(lastOrderedPositions) Then
                                ' The flag is set before the element is written, so the next,
                                ' deeper level in this pass opens too, even if its part equals the
                                ' previous item's.
                                boqctgyindex = 1
                                writer.WriteStartElement("BoQCtgy") 'einsortierung Bauteile sicherheitsleuchten
                                writer.WriteAttributeString("ID", "ID" & myGuidString)
                                writer.WriteAttributeString("RNoPart", Trim(orderedPositions.GetValue(index).ToString))
                                writer.WriteStartElement("BoQBody")
                                ' The Itemlist sits inside the BoQBody of the second-to-last level
                                ' and wraps the items below it.
                                If bauteilArray.Length - 2 = index Then
                                    writer.WriteStartElement("Itemlist")
                                End If
                            Else
                                If boqctgyindex = 1 Or lastOrderedPositions.GetValue(index).ToString <> orderedPositions.GetValue(index).ToString Then
                                    boqctgyindex = 1
                                    writer.WriteStartElement("BoQCtgy") 'einsortierung Bauteile sicherheitsleuchten
                                    writer.WriteAttributeString("ID", "ID" & myGuidString)
                                    writer.WriteAttributeString("RNoPart", Trim(orderedPositions.GetValue(index).ToString))
                                    writer.WriteStartElement("BoQBody")
                                    If bauteilArray.Length - 2 = index Then
                                        writer.WriteStartElement("Itemlist")
                                    End If
                                End If
                            End If

                        End If

                    Next
                    ' The sheet counter stored with the record selects that sheet's running row
                    ' counter.
                    Dim foundFieldPositionsCtgy As Integer = DirectCast(foundPositions.GetValue(0), Object()).GetValue(3)
                    ' Example: if sheet counter 1 already had three items written, each with at
                    ' most ten quantity lines, countArray(1) is 3 here. Its first quantity line
                    ' then gets the letter D.
                    Dim currentRow As Integer = countArray.GetValue(foundFieldPositionsCtgy)
                    Dim positionrownumber As Integer = 0
                    ' Slots 3 to 35 of the found entry are the quantity lines. Each one with a
                    ' value becomes a QDetermItem.
                    For rowIndex As Integer = 3 To 35

                        Dim positionZeile As Object() = foundPositions.GetValue(rowIndex)

                        Dim rowTemp1 As String
                        ' Fixed-width blank row filled at set positions: 29 to 30 the constant
                        ' "91", from 31 the quantity with two decimals followed by "=", 69 to 72
                        ' the four-digit sheet number, 73 the column letter, 74 a single-digit row
                        ' number.
                        rowTemp1 = "                                                                                "

                        ' Empty cells are skipped and do not advance positionrownumber, so the row
                        ' numbers within one item run without gaps.
                        If DirectCast(foundPositions.GetValue(rowIndex), Object()).GetValue(2).ToString IsNot "" Then
                            ' The row number stays a single digit. Once positionrownumber passes 9
                            ' it drops by a multiple of 9 and the row counter advances. Example:
                            ' 10 becomes 1 and currentRow goes up by one.
                            If positionrownumber > 9 Then

                                positionrownumber -= positionrownumber \ 9 * 9
                                currentRow += 1


                            End If
                            ' Keeps the index within the 26 letters A to Z of booleanArray.
                            If currentRow > 25 Then
                                currentRow = 0
                            End If

                            ' The sheet number is the 1-based sheet counter padded to four digits:
                            ' counter 0 gives "0001", 11 gives "0012", 149 gives "0150".
                            Dim counterString As String = "000" & (foundFieldPositionsCtgy + 1).ToString()

                            If foundFieldPositionsCtgy + 1 > 9 Then

                                counterString = "00" & (foundFieldPositionsCtgy + 1).ToString()

                            End If
                            If foundFieldPositionsCtgy + 1 > 99 Then

                                counterString = "0" & (foundFieldPositionsCtgy + 1).ToString()

                            End If
                            If foundFieldPositionsCtgy + 1 > 999 Then

                                counterString = (foundFieldPositionsCtgy + 1).ToString()

                            End If


                            rowTemp1 = rowTemp1.Substring(0, 29) & "91" & rowTemp1.Substring(31)
                            ' The formatted quantity plus its "=" overwrite exactly as many blanks
                            ' as they have characters, so the row keeps its length. FormatNumber
                            ' uses the current culture's decimal separator.
                            rowTemp1 = rowTemp1.Substring(0, 31) & FormatNumber(CDbl(positionZeile.GetValue(2).ToString), 2) & "=" & rowTemp1.Substring(31 + FormatNumber(CDbl(positionZeile.GetValue(2).ToString), 2).Length + 1)
                            ' The sheet number sits at offsets 69 to 72, where
                            ' ImportiereIxdalinX31 reads it back with Substring(69, 4).
                            rowTemp1 = rowTemp1.Substring(0, 69) & counterString & rowTemp1.Substring(73)
                            ' The letter at offset 73 comes from this sheet's running counter.
                            rowTemp1 = rowTemp1.Substring(0, 73) & booleanArray.GetValue(currentRow).ToString() & rowTemp1.Substring(74)
                            ' positionrownumber is 0 to 9 here, so a single character is inserted
                            ' and the row keeps its length. Example: the first quantity line of an
                            ' item gets 0, the tenth gets 9.
                            rowTemp1 = rowTemp1.Substring(0, 74) & positionrownumber & rowTemp1.Substring(75)

                            writer.WriteStartElement("QDetermItem")
                            writer.WriteStartElement("QTakeoff")
                            writer.WriteAttributeString("Row", rowTemp1)

                            writer.WriteEndElement() 'QTakeoff
                            writer.WriteStartElement("CtlgAssign")
                            writer.WriteElementString("CtlgID", "1")
                            ' The location from column C of that row becomes the catalogue code.
                            ' The import uses it to find the row again.
                            writer.WriteElementString("CtlgCode", positionZeile.GetValue(0).ToString)
                            writer.WriteEndElement() 'CtlgAssign
                            writer.WriteEndElement() 'QDetermItem

                            positionrownumber += 1

                        End If
                    Next
                    ' Closing pass, mirroring the opening pass against the next item's number. A
                    ' level closes when it differs from the next item or when a higher level has
                    ' closed. With no next item, every level closes.
                    For index As Integer = 0 To bauteilArray.Length - 1

                        ' WriteEndElement always closes the innermost open element, so only the
                        ' number of calls in this pass matters. Level 0, which runs first, still
                        ' ends the deepest open elements first.
                        If bauteilArray.Length - 1 = index Then

                            If IsNothing(nextOrderedPositions) Then

                                boqctgyindex = 0
                                writer.WriteEndElement() 'QtyDeterm
                                ' Closes the Item opened above.
                                writer.WriteEndElement()

                            Else

                                If orderedPositions.GetValue(index).ToString <> nextOrderedPositions.GetValue(index).ToString Or boqctgyindex = 1 Then
                                    boqctgyindex = 0
                                    writer.WriteEndElement() 'QtyDeterm
                                    writer.WriteEndElement()
                                End If
                            End If
                        Else
                            If IsNothing(nextOrderedPositions) Then
                                boqctgyindex = 1
                                If bauteilArray.Length - 2 = index Then
                                    writer.WriteEndElement() 'End Itemlist
                                End If
                                ' Closes this level's BoQBody and BoQCtgy.
                                writer.WriteEndElement()
                                writer.WriteEndElement()
                            Else
                                ' Example: "1.2" followed by "2.1". Level 0 differs, giving three
                                ' ends and flag 1. Level 1 then closes two more because of the
                                ' flag. That makes five in all, matching the BoQCtgy, BoQBody,
                                ' Itemlist, Item and QtyDeterm still open for that branch.
                                If orderedPositions.GetValue(index).ToString <> nextOrderedPositions.GetValue(index).ToString Or boqctgyindex = 1 Then
                                    boqctgyindex = 1
                                    If bauteilArray.Length - 2 = index Then
                                        writer.WriteEndElement() 'End Itemlist
                                    End If
                                    writer.WriteEndElement()
                                    writer.WriteEndElement()
                                End If
                            End If

                        End If
                    Next
                    ' The current number becomes the reference for the next item's opening pass,
                    ' and this sheet's row counter moves on by one.
                    lastOrderedPositions = orderedPositions
                    currentRow += 1
                    ' The stored value includes the one added for this item, so the next item of
                    ' the same sheet starts on the following letter.
                    countArray.SetValue(currentRow, foundFieldPositionsCtgy)


                End If
            End If
        Next
        ' The GAEB root element is left open here. XmlWriter.Close writes its end tag.
        writer.WriteEndElement() 'BoQBody 
        writer.WriteEndElement() 'BoQ
        writer.WriteEndElement() 'QtyDeterm

        ' Flush writes any buffered output. Close then ends every element still open, including
        ' GAEB, and releases the file.
        writer.Flush()
        writer.Close()


    End Sub


    ''' <summary>
    ''' The project's Boolean is returned as is. An unknown workbook throws instead of returning
    ''' False.
    ''' </summary>
    Public Function LVPositionenÜbernehmen(i_wb As Excel.Workbook, i_selection As Excel.Range) As Boolean
        logger.SendeDebugNachricht("Projektsteuerung LVPositionenÜbernehmen", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung LVPositionenÜbernehmen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Return prj.LVPositionenÜbernehmen(i_wb, i_selection)
        Else
            Throw New Exception("LV Positionen übernehmen " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If

    End Function

    ''' <summary>
    ''' Same pattern as LVPositionenÜbernehmen, for the room list: the project's Boolean is
    ''' returned, and an unknown workbook throws.
    ''' </summary>
    Public Function RäumeÜbernehmen(i_wb As Excel.Workbook, i_selection As Excel.Range) As Boolean
        logger.SendeDebugNachricht("Projektsteuerung RäumeÜbernehmen", "Aufmaß zu " & i_wb.Name & " exportieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung RäumeÜbernehmen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Return prj.RäumeÜbernehmen(i_wb, i_selection)
        Else
            Throw New Exception("RL Räume übernehmen " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If

    End Function

    ''' <summary>
    ''' Throws for any workbook without a project. A handler that receives deactivation for every
    ''' open workbook has to filter with GehörtDateizuProjekt or catch the exception.
    ''' </summary>
    Public Sub HandleWorkbookDeactivate(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung HandleWorkbookDeactivate", "Aufmaß " & i_wb.Name & " deaktivieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung HandleWorkbookDeactivate", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.HandleWorkbookDeactivate(i_wb)
        Else
            Throw New Exception("Projektsteuerung HandleWorkbookDeactivate " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' i_wb is forwarded to Auswertung. BaustellenAufmaßErstellen and the two Nachkommastellen
    ''' methods below, by contrast, call the project without any workbook.
    ''' </summary>
    Public Sub Auswertung(ByRef i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung AuswertungGesamt", "Aufmaß " & i_wb.Name & " deaktivieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung AuswertungGesamt", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.Auswertung(i_wb)
        Else
            Throw New Exception("Projektsteuerung AuswertungGesamt " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub BaustellenAufmaßErstellen(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung BaustellenAufmaßErstellen", "Aufmaß " & i_wb.Name & " deaktivieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung BaustellenAufmaßErstellen", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.BaustellenAufmaßErstellen()
        Else
            Throw New Exception("Projektsteuerung BaustellenAufmaßErstellen " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub NachkommastellenMengenÄndern(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung NachkommastellenMengenÄndern", "Aufmaß " & i_wb.Name & " deaktivieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung NachkommastellenMengenÄndern", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.NachkommastellenMengenÄndern()
        Else
            Throw New Exception("Projektsteuerung NachkommastellenMengenÄndern " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    Public Sub NachkommastellenPreiseÄndern(i_wb As Excel.Workbook)
        logger.SendeDebugNachricht("Projektsteuerung NachkommastellenPreiseÄndern", "Aufmaß " & i_wb.Name & " deaktivieren", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then
            logger.SendeDebugNachricht("Projektsteuerung NachkommastellenPreiseÄndern", "Projekt ist bereits offen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            prj.NachkommastellenPreiseÄndern()
        Else
            Throw New Exception("Projektsteuerung NachkommastellenPreiseÄndern " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub

    ''' <summary>
    ''' i_sheet is forwarded together with the workbook. Without a project this throws like the
    ''' other commands.
    ''' </summary>
    Public Sub SheetFehlerFarbeAktualisieren(ByRef i_wb As Excel.Workbook, i_sheet As Excel.Worksheet)


        Dim prj As Projekt = GetProjekt(i_wb)
        If prj IsNot Nothing Then

            prj.SheetFehlerFarbeAktualisieren(i_wb, i_sheet)
        Else
            Throw New Exception("Projektsteuerung SheetFehlerFarbeAktualisieren " & i_wb.Name & " nicht möglich, kein Projekt gefunden.")
        End If
    End Sub
End Class
