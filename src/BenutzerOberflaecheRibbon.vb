' Connects the Excel ribbon to the add-in's controller. Button and toggle ids are sent to the
' inherited click handlers, and visibility and enabled state are decided per control id. Two
' dropdowns list the positions and rooms of the active workbook. Invalidating a dropdown makes the
' ribbon ask again for its item count, which refills m_arrLV or m_arrRL, and then for each item's
' label and id. A dropdown is capped at 1000 items, so long lists are paged through m_posOffset
' and m_raumOffset; choosing a paging entry shifts the offset and invalidates again, and choosing
' a real entry goes to the controller with Excel events switched off.
Imports Office = AufmassAddIn.OfficeCom.ComImport
Imports System.Windows.Forms

Partial Public Class BenutzerOberflaecheRibbon
    Inherits BenutzerOberflaeche

    ''' <summary>
    ''' Set only in RibbonOnLoad, so every invalidation below needs the ribbon to have been loaded
    ''' first.
    ''' </summary>
    Private m_ribbon As Office.IRibbonUI = Nothing
    ''' <summary>
    ''' Filled through the ByRef parameter of the GetItemCount helpers, then read by index in
    ''' OnGetItemLabel and OnGetItemID until the next count request refills it.
    ''' </summary>
    Private m_arrLV() As String
    Private m_arrRL() As String
    ''' <summary>
    ''' Array index of a dropdown item is its dropdown index plus this offset; the starting value -1
    ''' maps dropdown index 1 to array element 0, because index 0 holds the prompt entry.
    ''' </summary>
    Private m_posOffset As Integer
    Private m_raumOffset As Integer
    ''' <summary>
    ''' Upper limit for the item count of one dropdown page; the last index of a full page, 999,
    ''' becomes the "more" entry.
    ''' </summary>
    Private Const m_posMaxInDropdown As Integer = 1000
    Private Const m_raumMaxInDropdown As Integer = 1000
    ''' <summary>
    ''' These strings are both labels and ids of the paging and prompt entries, so OnActionDropDown
    ''' recognises them by comparing the selected id with them.
    ''' </summary>
    Private m_vorherigePositionenString As String = "vorherige Positionen..."
    Private m_weiterePositionenString As String = "weitere Positionen..."
    Private m_positionWählen As String = "Position wählen"
    ''' <summary>
    ''' Shared by all instances and set only in OnChangePositionsFilter; it stays Nothing until the
    ''' filter box has been changed once.
    ''' </summary>
    Private Shared m_filterText As String

    Sub New()
        ' Both lists start on their first page; OnChangePositionsFilter sets the position offset
        ' back to this same value.
        m_posOffset = -1
        m_raumOffset = -1
    End Sub

    ''' <summary>
    ''' Das Feld für die Positionsauswahl wird aktuallisiert
    ''' </summary>
    Friend Function RibbonPositionDropdownGetItemCount(ByRef i_posLV() As String) As Integer
        ' The workbook reference is a COM object and is released in Finally, including on the
        ' early return below.
        Dim aktuellM As Microsoft.Office.Interop.Excel.Workbook = g_ExcelApplication.ActiveWorkbook
        Try
            Dim aktuellesLV As LV = m_controler.AktuellesLV(aktuellM)
            ' With no LV, i_posLV keeps its previous content; at offset -1 OnGetItemCount then
            ' returns 0 - (-1) = 1, so only the prompt is listed.
            If aktuellesLV Is Nothing Then Return 0
            ' The filter is applied here, so the returned length, and with it the paging, counts
            ' only the matching positions.
            i_posLV = aktuellesLV.ToDropdownStringArray(m_controler.AktuellerFormatter(aktuellM), m_filterText)
            Return i_posLV.Length
        Finally
            ' Only the workbook obtained here is released; the controller gets it only for the
            ' lookup.
            If System.Runtime.InteropServices.Marshal.IsComObject(aktuellM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(aktuellM)
        End Try
    End Function
    ''' <summary>
    ''' Das Feld für die Raumauswahl wird aktuallisiert
    ''' </summary>
    Friend Function RibbonRaumDropdownGetItemCount(ByRef i_posRL() As String) As Integer
        Dim aktuellM As Microsoft.Office.Interop.Excel.Workbook = g_ExcelApplication.ActiveWorkbook
        Try
            ' The count returned is AnzahlRäume rather than the length of the array written to
            ' i_posRL.
            Dim aktuellesRL As RL = m_controler.AktuelleRL(aktuellM)
            If aktuellesRL Is Nothing Then Return 0
            i_posRL = aktuellesRL.ToDropdownStringArray()
            Return aktuellesRL.AnzahlRäume
        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(aktuellM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(aktuellM)
        End Try
    End Function

    Friend Sub RibbonPositionDropdownClick(ByVal selectedId As String)
        ' Events stay off while the controller writes into the sheet; Finally switches them back
        ' on whether the call succeeds or throws.
        g_ExcelApplication.EnableEvents = False
        Dim m As Microsoft.Office.Interop.Excel.Workbook = g_ExcelApplication.ActiveWorkbook
        Dim b As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim r As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            ' Cast inside the Try: a chart sheet or a selected shape throws here, and Finally
            ' still switches events back on.
            b = CType(m.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            ' Cast of the current selection; if a non-range object is selected the cast throws,
            ' which is logged below and leaves the sheet unchanged.
            r = CType(g_ExcelApplication.Selection, Microsoft.Office.Interop.Excel.Range)
            m_controler.Positionsauswahl(m, b, r, selectedId)
        Catch ex As Exception
            ' Failures are reported as an error message instead of propagating back into the
            ' ribbon callback.
            m_logger.SendeDebugNachricht("Positionsauswahl", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            ' Release order is selection, sheet, workbook; b and r stay Nothing if a cast failed,
            ' hence the checks.
            If r IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(r) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(r)
            If b IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(b) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(b)
            If System.Runtime.InteropServices.Marshal.IsComObject(m) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m)
            g_ExcelApplication.EnableEvents = True
        End Try
    End Sub
    Friend Sub RibbonRaumDropdownClick(ByVal selectedId As String)
        ' Same sequence as RibbonPositionDropdownClick, but here an exception is caught and
        ' dropped without a message, and Finally still releases the objects and restores events.
        g_ExcelApplication.EnableEvents = False
        Dim m As Microsoft.Office.Interop.Excel.Workbook = g_ExcelApplication.ActiveWorkbook
        Dim b As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim r As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            b = CType(m.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            r = CType(g_ExcelApplication.Selection, Microsoft.Office.Interop.Excel.Range)
            m_controler.Raumauswahl(m, b, r, selectedId)
        Catch ex As Exception
        Finally
            If r IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(r) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(r)
            If b IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(b) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(b)
            If System.Runtime.InteropServices.Marshal.IsComObject(m) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m)
            g_ExcelApplication.EnableEvents = True
        End Try
    End Sub

    ''' <summary>
    ''' The pressed value is not used; the lock state is read back from IstAufmassAbgeschlossen
    ''' through GetToggleButtonLabel and IsButtonToggled.
    ''' </summary>
    Friend Sub ToggleButtonHandler(ByVal control As Office.IRibbonControl, ByVal pressed As Boolean)
        Select Case control.Id
            Case "aufmass_sperren"
                AufmassAbschließenClick()
                ' Invalidating makes the ribbon request the label and pressed state again, so the
                ' button shows "Entsperren" or "Sperren" to match the new state.
                m_ribbon.InvalidateControl("aufmass_sperren")
        End Select
    End Sub

    ''' <summary>
    ''' Verteiler aller Aktionen von Buttons oder Menüpunkten.
    ''' </summary>
    Friend Sub RibbonHandler(ByVal Ctrl As Office.IRibbonControl)
        ' Maps each control id to its inherited handler; several export ids share one handler and
        ' pass True or False as its argument.
        Select Case Ctrl.Id
            Case "neuesblatt" : NeuesBlattClick()
            Case "blattloeschen" : BlattLoeschenClick()
            Case "lvzeigen" : LVAnzeigenClick()
            Case "rlzeigen" : RLAnzeigenClick()
            Case "forecastzeigen" : ForecastAnzeigenClick()
            Case "amzeigen" : AMAnzeigenClick()
            Case "zwischensumme" : ZwischensummeClick()
            Case "aufmassdrucken" : AufmaßDruckenClick()
            Case "neuesaufmass" : NeuesAufmaßClick()
            Case "kommentarEinfuegen" : KommentarEinfuegenClick()
            Case "kommentareUebernehmen" : KommentareInRaumfeldUebernehmenClick()

            Case "blattkopieren" : BlattKopierenClick()
            Case "neuesprojekt" : NeuesProjektClick()
            Case "projektimportieren" : ProjektImportierenClick()
            Case "boschx31export" : IxdalinX31ExportClick()
            Case "boschx31import" : IxdalinX31ImportClick()
            Case "lvgaeb" : LVImportierenGAEBClick()
            Case "lvtext" : LVImportierenTextClick()
            Case "rlexcel" : RLImportClick()

            Case "projekteinstellungen" : ProjektEinstellungenClick()
            Case "epiceinstellungen" : EPICEinstellungenClick()

            Case "info" : InfoClick()

            Case "da11lang" : ExportDA11Click(True)
            Case "X31lang" : ExportX31Click(True)
            Case "da11kurz" : ExportDA11Click(False)
            Case "da11elang" : ExportDA11EClick(True)
            Case "da11ekurz" : ExportDA11EClick(False)
            Case "da12kurz" : ExportDA12Click()
            Case "da11siemens" : ExportDA11SClick()

            Case "lvuebernehmen" : LVPositionenÜbernehmenClick()
            Case "rluebernehmen" : RäumeÜbernehmenClick()

            Case "auswertung" : Auswertung_Click()
            Case "baustellenaufmaß" : BaustellenaufmaßErstellen()
            Case "freischalten" : FreischaltenClick()

            Case "da11importieren" : DA11ImportierenClick()
            Case "blaetterimportieren" : AufmaßBlätterImportierenClick()

            ' An id without a case only produces an error debug message and performs no action.
            Case Else : Nachrichtensteuerung.GetInstance().SendeDebugNachricht("RibbonButtonHandler nicht implementiert", "GUI", Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Select
    End Sub

    Friend Sub OnActionDropDown(ByVal Ctrl As Office.IRibbonControl, ByVal selectedId As String, ByVal selectedIndex As Integer)
        Select Case Ctrl.Id
            Case "positionsauswahl"
                ' The prompt at index 0 is selectable but does nothing.
                If selectedId = m_positionWählen Then
                    Return
                End If
                If selectedId = m_vorherigePositionenString Then
                    ' Steps back by 997, which is 1000 minus the three reserved slots (prompt,
                    ' previous, more), so pages join without gap or overlap.
                    m_posOffset -= m_posMaxInDropdown - 3
                    PositionsauswahlAktualisieren()
                Else
                    If selectedId = m_weiterePositionenString Then
                        ' Example: offset -1 becomes 996; page 1 showed array elements 0 to 997 at
                        ' indexes 1 to 998, and page 2 shows element 998 at index 2, after the
                        ' prompt and the "previous" entry.
                        m_posOffset += m_posMaxInDropdown - 3
                        PositionsauswahlAktualisieren()
                    Else
                        RibbonPositionDropdownClick(selectedId)
                    End If
                End If
            Case "raumauswahl"
                If selectedId = "Raum wählen" Then
                    Return
                End If
                If selectedId = "vorherige Räume..." Then
                    ' Room paging uses the position page constant, which has the same value as
                    ' m_raumMaxInDropdown.
                    m_raumOffset -= m_posMaxInDropdown - 3
                    RaumauswahlAktualisieren()
                Else
                    If selectedId = "weitere Räume..." Then
                        m_raumOffset += m_posMaxInDropdown - 3
                        RaumauswahlAktualisieren()
                    Else
                        RibbonRaumDropdownClick(selectedId)
                    End If
                End If
        End Select
    End Sub

    Private Sub RaumauswahlAktualisieren()
        m_ribbon.InvalidateControl("raumauswahl")
    End Sub
    Private Sub PositionsauswahlAktualisieren()
        m_ribbon.InvalidateControl("positionsauswahl")
    End Sub

    Friend Function OnGetItemCount(ByVal Ctrl As Office.IRibbonControl) As Integer
        Select Case Ctrl.Id
            Case "positionsauswahl"
                Dim posCount As Integer = RibbonPositionDropdownGetItemCount(m_arrLV)
                ' Example with 1500 positions: page 1 gives 1500 - (-1) = 1501, capped to 1000;
                ' page 2 at offset 996 gives 1500 - 996 = 504 items, whose last index 503 maps to
                ' element 1499.
                If posCount - m_posOffset > m_posMaxInDropdown Then
                    Return m_posMaxInDropdown
                Else
                    ' The uncapped count includes the prompt slot through the negative offset on
                    ' page 1, or the prompt and "previous" slots through the skipped elements on
                    ' later pages.
                    Return posCount - m_posOffset
                End If
            Case "raumauswahl"
                Dim posCount As Integer = RibbonRaumDropdownGetItemCount(m_arrRL)
                If posCount - m_raumOffset > m_raumMaxInDropdown Then
                    Return m_raumMaxInDropdown
                Else
                    Return posCount - m_raumOffset
                End If
        End Select
    End Function

    ''' <summary>
    ''' Uses the arrays filled by the preceding OnGetItemCount call; labels and ids are built by
    ''' identical rules, so a selected id equals the label the user saw.
    ''' </summary>
    Friend Function OnGetItemLabel(ByVal Ctrl As Office.IRibbonControl, ByRef index As Integer) As String
        Select Case Ctrl.Id
            Case "positionsauswahl"
                If index = 0 Then Return m_positionWählen
                ' "previous" only appears once the offset has been moved forward; at the starting
                ' offset -1 index 1 is a real entry.
                If index = 1 AndAlso m_posOffset > 1 Then Return m_vorherigePositionenString
                ' Index 999 exists only on a page capped at 1000 items, so a shorter last page has
                ' no "more" entry.
                If index = m_posMaxInDropdown - 1 Then Return m_weiterePositionenString
                ' Example: index 5 at offset 996 returns m_arrLV(1001).
                Return m_arrLV(index + m_posOffset)
            Case "raumauswahl"
                If index = 0 Then Return "Raum wählen"
                If index = 1 AndAlso m_raumOffset > 1 Then Return "vorherige Räume..."
                If index = m_posMaxInDropdown - 1 Then Return "weitere Räume..."
                Return m_arrRL(index + m_raumOffset)
            Case Else
                Return "FEHLER"
        End Select
    End Function

    ''' <summary>
    ''' Returns the visible text as the id, which is what OnActionDropDown compares against the
    ''' prompt and paging strings and hands to the controller.
    ''' </summary>
    Friend Function OnGetItemID(ByVal Ctrl As Office.IRibbonControl, ByRef index As Integer) As String
        Select Case Ctrl.Id
            Case "positionsauswahl"
                If index = 0 Then Return m_positionWählen
                If index = 1 AndAlso m_posOffset > 1 Then Return m_vorherigePositionenString
                If index = m_posMaxInDropdown - 1 Then Return m_weiterePositionenString
                Return m_arrLV(index + m_posOffset)
            Case "raumauswahl"
                If index = 0 Then Return "Raum wählen"
                If index = 1 AndAlso m_raumOffset > 1 Then Return "vorherige Räume..."
                If index = m_posMaxInDropdown - 1 Then Return "weitere Räume..."
                Return m_arrRL(index + m_raumOffset)
            Case Else
                Return "FEHLER"
        End Select
    End Function

    ''' <summary>
    ''' Always reports index 0, so after each refresh the dropdown shows the prompt entry as its
    ''' selection.
    ''' </summary>
    Friend Function OnGetSelectedItemIndex(ByVal Ctrl As Office.IRibbonControl) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Keeps the ribbon handle that all later InvalidateControl and Invalidate calls go through.
    ''' </summary>
    Friend Sub RibbonOnLoad(ByVal Ctrl As Office.IRibbonUI)
        m_ribbon = Ctrl
    End Sub

    ''' <summary>
    ''' Hier wird entschieden, welche Controls sichtbar sind!
    ''' </summary>
    Friend Function HandleControlsVisible(ByRef Ctrl As Office.IRibbonControl) As Boolean
        ' Workbook type and licence state are read anew on each call, so the result changes only
        ' after the ribbon invalidates this control.
        Dim wbSelectionTyp As Projekt.WorkbookTyp = GetWorkbookTyp()
        ' Groups need either the unlimited flag or an active licence; the single buttons below are
        ' not subject to this check.
        Dim enabled As Boolean = m_freigeschaltetUnbegrenzt OrElse m_freischaltung.IstFreigeschaltet
        Select Case Ctrl.Id
            Case "EPIC.Tab" : Return True
            Case "LV.Group" : Return enabled AndAlso wbSelectionTyp = Projekt.WorkbookTyp.LV
            Case "RL.Group" : Return enabled AndAlso wbSelectionTyp = Projekt.WorkbookTyp.RL
            Case "Aufmass.Group" : Return enabled AndAlso wbSelectionTyp = Projekt.WorkbookTyp.Aufmaß
            Case "Projekt.Group" : Return enabled AndAlso (wbSelectionTyp = Projekt.WorkbookTyp.Aufmaß OrElse wbSelectionTyp = Projekt.WorkbookTyp.RL _
                OrElse wbSelectionTyp = Projekt.WorkbookTyp.LV OrElse wbSelectionTyp = Projekt.WorkbookTyp.Forecast)

            Case "amzeigen" : Return (wbSelectionTyp = Projekt.WorkbookTyp.RL OrElse wbSelectionTyp = Projekt.WorkbookTyp.LV OrElse wbSelectionTyp = Projekt.WorkbookTyp.Forecast)
            ' Comparing with Nothing tests for the enum's default value.
            Case "rlzeigen" : Return wbSelectionTyp = Nothing OrElse wbSelectionTyp = Projekt.WorkbookTyp.LV OrElse wbSelectionTyp = Projekt.WorkbookTyp.Forecast
            Case "forecastzeigen" : Return Benutzereinstellungen.GetInstance().KommentareSiemens AndAlso (wbSelectionTyp = Nothing OrElse wbSelectionTyp = Projekt.WorkbookTyp.LV OrElse wbSelectionTyp = Projekt.WorkbookTyp.RL)
            Case "lvzeigen" : Return wbSelectionTyp = Projekt.WorkbookTyp.Aufmaß OrElse wbSelectionTyp = Projekt.WorkbookTyp.RL OrElse wbSelectionTyp = Projekt.WorkbookTyp.Forecast

            Case "freischalten" : Return Not m_freischaltung.IstUnbegrenztFreigeschaltet
            Case "da11siemens" : Return Benutzereinstellungen.GetInstance.DA11Siemens

            Case "aufmass_sperren" : Return Benutzereinstellungen.GetInstance.KommentareSiemens()

            Case "kommentarEinfuegen" : Return Benutzereinstellungen.GetInstance().KommentareSiemens()
            Case "kommentareUebernehmen" : Return Benutzereinstellungen.GetInstance().KommentareSiemens()

            ' Ids without a rule are shown, which includes the tab and the two dropdowns.
            Case Else : Return True 'Sichtbar für alle Controls, die nicht eingeschränkt werden
        End Select
    End Function

    ''' <summary>
    ''' The label reflects the current lock state and is requested again after ToggleButtonHandler
    ''' invalidates the control.
    ''' </summary>
    Friend Function GetToggleButtonLabel(ByRef Ctrl As Office.IRibbonControl) As String
        Select Case Ctrl.Id
            Case "aufmass_sperren"
                If IstAufmassAbgeschlossen() Then
                    Return "Entsperren"
                End If
                Return "Sperren"
            Case Else
                Return "Sperren"
        End Select
    End Function

    ''' <summary>
    ''' Reports the button as pressed exactly when IstAufmassAbgeschlossen is True, so pressed state
    ''' and label stay in step.
    ''' </summary>
    Friend Function IsButtonToggled(ByRef Ctrl As Office.IRibbonControl) As Boolean
        Select Case Ctrl.Id
            Case "aufmass_sperren"
                If IstAufmassAbgeschlossen() Then
                    Return True
                End If
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Unlike the visibility rules, any id without a case returns False here and is disabled.
    ''' </summary>
    Friend Function HandleControlsEnabled(ByRef Ctrl As Office.IRibbonControl) As Boolean
        Select Case Ctrl.Id
            Case "freischalten" : Return Not m_freischaltung.IstUnbegrenztFreigeschaltet()
            Case "lvuebernehmen" : Return True
            Case "rluebernehmen" : Return True

            Case "neuesprojekt" : Return m_freischaltung.IstFreigeschaltet()
            Case "projektimportieren" : Return m_freischaltung.IstFreigeschaltet()
            Case "boschx31export" : Return m_freischaltung.IstFreigeschaltet()
            Case "boschx31import" : Return m_freischaltung.IstFreigeschaltet()

            Case "auswertung" : Return True
            ' Several project actions depend only on IstFreigeschaltet here, without the unlimited
            ' flag used for visibility.
            Case Else : Return False
        End Select
    End Function

    Friend Sub OnChangePositionsFilter(ByRef Ctrl As Office.IRibbonControl, ByVal strText As String)
        Select Case Ctrl.Id
            Case "positionsfilter"
                ' Stored with * on both sides, then the position list is rebuilt from its first
                ' page through the ribbon callbacks.
                m_filterText = "*" + strText + "*"
                m_posOffset = -1
                PositionsauswahlAktualisieren()
        End Select
    End Sub

    ''' <summary>
    ''' Inherited refresh hooks only invalidate controls; the lists are actually refilled when the
    ''' ribbon calls the GetItem callbacks again.
    ''' </summary>
    Protected Overrides Sub PositionsAuswahlfeldFüllen()
        PositionsauswahlAktualisieren()
    End Sub

    Protected Overrides Sub RaumAuswahlfeldFüllen()
        RaumauswahlAktualisieren()
    End Sub

    ''' <summary>
    ''' Invalidating the whole ribbon re-runs every callback, including visibility, enabled state,
    ''' labels and both dropdown counts.
    ''' </summary>
    Protected Overrides Sub AuswahlfelderLöschen()
        m_ribbon.Invalidate()
    End Sub

    Protected Overrides Sub MenüAktualisieren()
        m_ribbon.Invalidate()
    End Sub

End Class
