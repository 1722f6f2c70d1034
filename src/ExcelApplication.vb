' Wraps a running Excel instance so the rest of the program reaches Excel through one object
' instead of the raw COM application. The constructor takes the major version once and the
' template folder from the user settings. Most members pass straight through to the wrapped
' application. Open-workbook events from Excel are logged and then raised again to subscribers.
' Template paths are all built from that template folder, and Release ends the COM reference, so
' no other member should be called after it.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Public Class ExcelApplication
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses further down receive Excel's application events.
    ''' </summary>
    Private WithEvents m_ExcelObjekt As Excel.Application
    Private m_Version As Integer
    Private _getOpenFilename As Object
    Private _getSaveAsFilename As Object
    Private m_InstallationsOrdner As String
    Private m_VorlagenOrdner As String
    Private m_logger As Nachrichtensteuerung

    Public Sub New(ByVal i_app As Excel.Application)
        m_logger = Nachrichtensteuerung.GetInstance
        m_logger.SendeDebugNachricht("ExcelApplication", "New", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        m_ExcelObjekt = i_app

        Try
            ' Keeps the text before the first dot as the major version, for example "14.0" gives
            ' 14; a version string without a dot makes Substring throw, and the Catch stores 0.
            m_Version = CInt(m_ExcelObjekt.Version.Substring(0, m_ExcelObjekt.Version.IndexOf(CChar("."))))
        Catch
            m_Version = 0
        End Try

        ' Read once here, so a later change to the user setting does not reach this instance.
        m_VorlagenOrdner = Benutzereinstellungen.GetInstance.VorlagenOrdner

        m_logger.SendeDebugNachricht("ExcelApplication", "erstellt", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    ''' <summary>
    ''' Reports True when Excel rejects a write to Interactive, which is taken as a sign that a cell
    ''' is being edited.
    ''' </summary>
    Public Function IsEditing() As Boolean
        ' An instance that is already non-interactive is reported as not editing and is not
        ' probed.
        If m_ExcelObjekt.Interactive = False Then
            Return False
        Else
            Try
                ' The value is set back to True straight away, so a successful probe leaves
                ' Interactive as it was.
                m_ExcelObjekt.Interactive = False
                m_ExcelObjekt.Interactive = True
            Catch
                Return True
            End Try
            Return False
        End If
    End Function
    Public Sub Undo()
        m_ExcelObjekt.Undo()
    End Sub
    Public Sub OnKey(ByVal i_key As String, Optional ByVal i_function As String = "")
        m_ExcelObjekt.OnKey(i_key, i_function)
    End Sub
    Public ReadOnly Property RecentFiles() As Excel.RecentFiles
        Get
            Return m_ExcelObjekt.RecentFiles
        End Get
    End Property
    Public Property CutCopyMode() As Excel.XlCutCopyMode
        Get
            Return m_ExcelObjekt.CutCopyMode
        End Get

        Set(ByVal Val As Excel.XlCutCopyMode)
            m_ExcelObjekt.CutCopyMode = Val
        End Set
    End Property
    ''' <summary>
    ''' Returns the column count of the first sheet in the active workbook.
    ''' </summary>
    Public ReadOnly Property MaxSpaltenZahl() As Integer
        Get
            Dim workbook As Excel.Workbook = Nothing
            Dim worksheet As Excel.Worksheet = Nothing
            Dim range As Excel.Range = Nothing
            Try
                workbook = m_ExcelObjekt.ActiveWorkbook
                worksheet = workbook.Sheets.Item(1)
                range = worksheet.Columns
                Return range.Count
            Catch
                Return 255
            Finally
                ' Each intermediate COM reference is released in the reverse order it was taken,
                ' whether the Try returned normally or through the Catch.
                If range IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(range) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(range)
                If worksheet IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(worksheet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(worksheet)
                If workbook IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(workbook) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(workbook)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' FinalReleaseComObject drops every reference this wrapper holds to the application, so any
    ''' later call through m_ExcelObjekt fails; errors are only logged, never thrown.
    ''' </summary>
    Public Sub Release()
        Try
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_ExcelObjekt)
        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeDebugException(ex)
        End Try
    End Sub

#Region "Events"
#Region "Workbook"
#Region "open"
    Public Event WorkbookOpen(ByVal i_wb As Excel.Workbook)
    ''' <summary>
    ''' Excel's WorkbookOpen is logged first and then re-raised unchanged as this class's own
    ''' WorkbookOpen event.
    ''' </summary>
    Private Sub OnWorkbookOpen(ByVal i_wb As Excel.Workbook) Handles m_ExcelObjekt.WorkbookOpen
        m_logger.SendeDebugNachricht("ExcelApplication", "Raise WorkbookOpen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        RaiseEvent WorkbookOpen(i_wb)
    End Sub
#End Region 'open
#Region "activate"
    Public Event WorkbookActivate(ByVal i_wb As Excel.Workbook)
    Private Sub OnWorkbookActivate(ByVal i_wb As Excel.Workbook) Handles m_ExcelObjekt.WorkbookActivate
        m_logger.SendeDebugNachricht("ExcelApplication", "Raise WorkbookActivate", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub
#End Region 'activate
#End Region 'Workbook
#Region "Window"
#Region "activate"
    Public Event WindowActivate(ByVal i_wb As Excel.Workbook)
    Private Sub OnWindowActivate(ByVal i_wb As Excel.Workbook, ByVal wn As Excel.Window) Handles m_ExcelObjekt.WindowActivate
        m_logger.SendeDebugNachricht("ExcelApplication", "Raise WindowActivate", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub
#End Region 'activate
#End Region 'window
#End Region 'Events

    ''' <summary>
    ''' The folder and name are joined with no separator, so m_VorlagenOrdner must already end in
    ''' one; the caller owns the returned workbook, and only the Workbooks collection is released
    ''' here.
    ''' </summary>
    Public Function ÖffneAufmaßVorlage(ByVal i_vorlage As String) As Excel.Workbook
        Dim workbookcollection As Excel.Workbooks = Nothing
        Try
            workbookcollection = m_ExcelObjekt.Workbooks
            Return workbookcollection.Open(m_VorlagenOrdner + i_vorlage + ".xls")
        Catch
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die Vorlagendatei " + m_VorlagenOrdner + i_vorlage + ".xls konnte nicht gefunden werden. Stellen Sie sicher, dass sich die Dateien " & vbCrLf &
                                                                    i_vorlage + ".xls" + vbCrLf +
                                                                    i_vorlage + ".xml" + vbCrLf +
                                                                    "im Verzeichnis " + m_VorlagenOrdner + " befinden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            ' Replaces the original exception with a generic one, so the caller never sees the
            ' underlying COM error.
            Throw New Exception("Die Vorlagendatei wurde nicht gefunden!")
        Finally
            If workbookcollection IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(workbookcollection) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(workbookcollection)
        End Try
    End Function
    Public Function InputBox(ByVal i_strPrompt As String, ByVal i_type As Integer) As Object
        ' The seven commas skip Excel's optional InputBox arguments, so i_type lands in the
        ' eighth, the Type argument.
        Return m_ExcelObjekt.InputBox(i_strPrompt, , , , , , , i_type)
    End Function
    Public ReadOnly Property CommandBars(ByVal i_index As Object) As CommandBar
        Get
            Return m_ExcelObjekt.CommandBars.Item(i_index)
        End Get
    End Property
    Public ReadOnly Property CommandBars() As CommandBars
        Get
            Return m_ExcelObjekt.CommandBars
        End Get
    End Property
    Public ReadOnly Property ActiveWorkbook() As Excel.Workbook
        Get
            Return m_ExcelObjekt.ActiveWorkbook
        End Get
    End Property
    Public ReadOnly Property ActiveWindow() As Excel.Window
        Get
            Return m_ExcelObjekt.ActiveWindow
        End Get
    End Property
    Public ReadOnly Property ActiveCell() As Excel.Range
        Get
            Return m_ExcelObjekt.ActiveCell
        End Get
    End Property
    Public ReadOnly Property Workbooks() As Excel.Workbooks
        Get
            Return m_ExcelObjekt.Workbooks
        End Get
    End Property
    Public ReadOnly Property GetOpenFilename(ByVal p1 As String, ByVal p2 As Integer, ByVal p3 As String) As Object
        Get
            Return m_ExcelObjekt.GetOpenFilename(p1, p2, p3)
        End Get
    End Property
    Public ReadOnly Property GetSaveAsFilename(ByVal p1 As String, ByVal p2 As String, ByVal p3 As Integer, ByVal p4 As String) As Object
        Get
            Return m_ExcelObjekt.GetSaveAsFilename(p1, p2, p3, p4)
        End Get
    End Property
    ''' <summary>
    ''' The major version worked out in the constructor, or 0 when it could not be parsed.
    ''' </summary>
    Public ReadOnly Property Version() As Integer
        Get
            Return m_Version
        End Get
    End Property
    Public Property Visible() As Boolean
        Get
            Return m_ExcelObjekt.Visible
        End Get
        Set(ByVal Val As Boolean)
            m_ExcelObjekt.Visible() = Val
        End Set
    End Property
    Public Property ScreenUpdating() As Boolean
        Get
            Return m_ExcelObjekt.ScreenUpdating
        End Get
        Set(ByVal Val As Boolean)
            m_ExcelObjekt.ScreenUpdating() = Val
        End Set
    End Property

    Public Property DisplayAlerts() As Boolean
        Get
            Return m_ExcelObjekt.DisplayAlerts
        End Get
        Set(ByVal Val As Boolean)
            m_ExcelObjekt.DisplayAlerts = Val
        End Set
    End Property

    Public Property EnableEvents() As Boolean
        Get
            Return m_ExcelObjekt.EnableEvents
        End Get
        Set(ByVal Val As Boolean)
            m_ExcelObjekt.EnableEvents = Val
        End Set
    End Property

    Public Property ShowWindowsInTaskBar() As Boolean
        Get
            Return m_ExcelObjekt.ShowWindowsInTaskbar
        End Get
        Set(ByVal Val As Boolean)
            m_ExcelObjekt.ShowWindowsInTaskbar = Val
        End Set
    End Property
    Public ReadOnly Property Selection() As Object
        Get
            Return m_ExcelObjekt.Selection
        End Get
    End Property
    Public Property Calculation() As Excel.XlCalculation
        Get
            Return m_ExcelObjekt.Calculation
        End Get
        Set(ByVal Value As Excel.XlCalculation)
            ' A failed write to Calculation is swallowed, so the mode may silently stay unchanged.
            Try
                m_ExcelObjekt.Calculation = Value
            Catch
            End Try
        End Set
    End Property
    Public ReadOnly Property WorksheetFunction() As Excel.WorksheetFunction
        Get
            Return m_ExcelObjekt.WorksheetFunction
        End Get
    End Property
    Public Function GetVorlagenPfad() As String
        Return m_VorlagenOrdner
    End Function

    ''' <summary>
    ''' The four template getters all join the template folder, the layout's template name and an
    ''' extension, relying on the same trailing separator as ÖffneAufmaßVorlage.
    ''' </summary>
    Public Function GetAltesAufmaßVorlageXML() As String
        Return GetVorlagenPfad() + AltesAufmaßLayout.GetVorlage + ".xml"
    End Function
    Public Function GetStromkreisAufmaßVorlageXML() As String
        Return GetVorlagenPfad() + StromkreisAufmaßLayout.GetVorlage + ".xml"
    End Function
    Public Function GetStromkreisAufmaßVorlageXLS() As String
        Return GetVorlagenPfad() + StromkreisAufmaßLayout.GetVorlage + ".xls"
    End Function
    Public Function GetAltesAufmaßVorlageXLS() As String
        Return GetVorlagenPfad() + AltesAufmaßLayout.GetVorlage + ".xls"
    End Function

    ''' <summary>
    ''' Switches ScreenUpdating on and lets the Windows Forms message loop run so Excel can repaint.
    ''' It then restores the previous setting, so callers that turned updating off keep it off.
    ''' </summary>
    Public Sub BildschirmRefresh()
        Dim hOldScreenUpdating As Boolean
        hOldScreenUpdating = ScreenUpdating
        ScreenUpdating = True
        System.Windows.Forms.Application.DoEvents()
        ScreenUpdating = hOldScreenUpdating
    End Sub
End Class
