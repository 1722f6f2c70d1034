' Stand-in for Excel's Application (Microsoft.Office.Interop.Excel.Application) with Window,
' WorksheetFunction and RecentFiles: the open workbooks, the active workbook, sheet and selection,
' the application settings and events, and Excel's small input dialogs.
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    Public Delegate Sub AppEvents_WorkbookOpenEventHandler(ByVal Wb As Workbook)
    Public Delegate Sub AppEvents_WorkbookActivateEventHandler(ByVal Wb As Workbook)
    Public Delegate Sub AppEvents_WindowActivateEventHandler(ByVal Wb As Workbook, ByVal Wn As Window)

    Public Class Application

        Public Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler
        Public Event WorkbookActivate As AppEvents_WorkbookActivateEventHandler
        Public Event WindowActivate As AppEvents_WindowActivateEventHandler

        Private ReadOnly m_version As String
        Private ReadOnly m_workbooks As Workbooks
        Private m_active As Workbook
        Private ReadOnly m_commandBars As New Microsoft.Office.Core.CommandBars()
        Private ReadOnly m_worksheetFunction As New WorksheetFunction
        Private ReadOnly m_recentFiles As New RecentFiles
        Private m_calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Private m_enableEvents As Boolean = True
        Private m_screenUpdating As Boolean = True
        Private m_displayAlerts As Boolean = True
        Private m_interactive As Boolean = True
        Private m_visible As Boolean = True
        Private m_showWindowsInTaskbar As Boolean = True
        Private m_cutCopyMode As XlCutCopyMode
        Private m_maxChange As Double = 0.001
        Friend ClipSource As Range
        Friend ClipData As Dictionary(Of Tuple(Of Integer, Integer), CellData)

        ''' <summary>Host member: the Excel window creates the application; version "11.0" stands
        ''' for Excel 2003 (menus and toolbars), "16.0" for a ribbon Excel.</summary>
        Public Sub New(Optional ByVal version As String = "16.0")
            m_version = version
            m_workbooks = New Workbooks(Me)
        End Sub

        Friend ReadOnly Property MajorVersion As Integer
            Get
                Dim v As Double
                Double.TryParse(m_version, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v)
                Return CInt(Math.Floor(v))
            End Get
        End Property

        Friend ReadOnly Property CalculationManual As Boolean
            Get
                Return m_calculation = XlCalculation.xlCalculationManual
            End Get
        End Property

        ''' <summary>"C:/x/y.xls" or "/tmp/p\y.xls" → ("\tmp\p", "y.xls"): the folder in Excel's
        ''' form (absolute, backslashes, no trailing separator) and the file name.</summary>
        Friend Shared Function SplitPath(ByVal file As String) As Tuple(Of String, String)
            Dim native = NativePath(file)
            Dim full = System.IO.Path.GetFullPath(native)
            Dim folder = System.IO.Path.GetDirectoryName(full)
            Dim name = System.IO.Path.GetFileName(full)
            Return Tuple.Create(folder.Replace("/", "\").TrimEnd("\"c), name)
        End Function

        ''' <summary>A path in Excel's form as this platform opens it.</summary>
        Friend Shared Function NativePath(ByVal file As String) As String
            If System.IO.Path.DirectorySeparatorChar = "/"c Then Return file.Replace("\", "/")
            Return file
        End Function

        Friend Sub SetClipboard(ByVal r As Range, ByVal data As Dictionary(Of Tuple(Of Integer, Integer), CellData))
            ClipSource = r
            ClipData = data
            m_cutCopyMode = XlCutCopyMode.xlCopy
        End Sub

        ''' <summary>Makes wb the active workbook, raising Deactivate/Activate, WorkbookActivate and
        ''' WindowActivate (and first WorkbookOpen for a workbook just opened).</summary>
        Friend Sub ActivateWorkbook(ByVal wb As Workbook, Optional ByVal opened As Boolean = False)
            Dim old = m_active
            If old Is wb AndAlso Not opened Then Return
            If old IsNot Nothing AndAlso old IsNot wb Then old.RaiseDeactivate()
            m_active = wb
            If opened AndAlso m_enableEvents Then RaiseEvent WorkbookOpen(wb)
            If m_active IsNot wb Then Return
            If old IsNot wb Then
                wb.RaiseActivate()
                If m_enableEvents Then RaiseEvent WorkbookActivate(wb)
                If m_enableEvents Then RaiseEvent WindowActivate(wb, wb.WindowOf)
            End If
        End Sub

        Friend Sub RemoveWorkbook(ByVal wb As Workbook)
            Dim wasActive = m_active Is wb
            m_workbooks.List.Remove(wb)
            If ClipSource IsNot Nothing AndAlso ClipSource.Sheet.WorkbookOf Is wb Then
                ClipSource = Nothing
                m_cutCopyMode = 0
            End If
            If wasActive Then
                wb.RaiseDeactivate()
                m_active = Nothing
                If m_workbooks.List.Count > 0 Then ActivateWorkbook(m_workbooks.List(m_workbooks.List.Count - 1))
            End If
        End Sub

        ''' <summary>Excel ends copy mode when the selection or the active sheet changes.</summary>
        Friend Sub SelectionChanged()
        End Sub

#Region "Excel members"
        Public ReadOnly Property Version As String
            Get
                Return m_version
            End Get
        End Property

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return m_workbooks
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return m_active
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If m_active Is Nothing Then Return Nothing
                Return m_active.ActiveSheetOf
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                If m_active Is Nothing Then Return Nothing
                Return m_active.WindowOf
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                If m_active Is Nothing OrElse m_active.ActiveSheetOf Is Nothing Then Return Nothing
                Dim ws = m_active.ActiveSheetOf
                Return New Range(ws, ws.SelectionArea)
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                If m_active Is Nothing OrElse m_active.ActiveSheetOf Is Nothing Then Return Nothing
                Dim ws = m_active.ActiveSheetOf
                Return ws.Cell(ws.SelectionArea.R1, ws.SelectionArea.C1)
            End Get
        End Property

        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
            Get
                Return m_commandBars
            End Get
        End Property

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return m_worksheetFunction
            End Get
        End Property

        Public ReadOnly Property RecentFiles As RecentFiles
            Get
                Return m_recentFiles
            End Get
        End Property

        Public Property Calculation As XlCalculation
            Get
                Return m_calculation
            End Get
            Set(ByVal value As XlCalculation)
                If m_active Is Nothing Then Throw XlError("Die Calculation-Eigenschaft des Application-Objektes kann nicht festgelegt werden.")
                ' automatic calculation is done lazily here; before it stops, every result is brought up to date
                If value = XlCalculation.xlCalculationManual AndAlso m_calculation <> value Then Recalculate(False)
                m_calculation = value
            End Set
        End Property

        Public Property MaxChange As Double
            Get
                Return m_maxChange
            End Get
            Set(ByVal value As Double)
                ' MaxChange is only stored here and feeds no calculation, unlike Excel, where it
                ' bounds iterative calculation.
                m_maxChange = value
            End Set
        End Property

        ''' <summary>Computes every formula of every open workbook again.</summary>
        Public Sub Calculate()
            FormulaEngine.Touch()
            Recalculate(True)
        End Sub

        Private Sub Recalculate(ByVal all As Boolean)
            Dim cells As New List(Of Tuple(Of Worksheet, Integer))
            For Each wb In m_workbooks.List
                For Each ws In wb.SheetList
                    For Each kv In ws.Store
                        If kv.Value.Formula IsNot Nothing Then
                            If all Then kv.Value.CachedGen = -1
                            cells.Add(Tuple.Create(ws, kv.Key))
                        End If
                    Next
                Next
            Next
            For Each c In cells
                c.Item1.CellValue(c.Item2 >> 9, c.Item2 And 511)
            Next
        End Sub

        Public Property EnableEvents As Boolean
            Get
                Return m_enableEvents
            End Get
            Set(ByVal value As Boolean)
                m_enableEvents = value
            End Set
        End Property

        Public Property ScreenUpdating As Boolean
            Get
                Return m_screenUpdating
            End Get
            Set(ByVal value As Boolean)
                m_screenUpdating = value
            End Set
        End Property

        Public Property DisplayAlerts As Boolean
            Get
                Return m_displayAlerts
            End Get
            Set(ByVal value As Boolean)
                m_displayAlerts = value
            End Set
        End Property

        Public Property Interactive As Boolean
            Get
                Return m_interactive
            End Get
            Set(ByVal value As Boolean)
                m_interactive = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
            End Set
        End Property

        Public Property ShowWindowsInTaskbar As Boolean
            Get
                Return m_showWindowsInTaskbar
            End Get
            Set(ByVal value As Boolean)
                m_showWindowsInTaskbar = value
            End Set
        End Property

        Public Property CutCopyMode As XlCutCopyMode
            Get
                Return m_cutCopyMode
            End Get
            Set(ByVal value As XlCutCopyMode)
                m_cutCopyMode = value
                If value = 0 Then
                    ClipSource = Nothing
                    ClipData = Nothing
                End If
            End Set
        End Property

        ''' <summary>The smallest box around both ranges' areas, as a range of all their areas.</summary>
        Public Function Union(ByVal Arg1 As Range, ByVal Arg2 As Range, Optional ByVal Arg3 As Object = Nothing, Optional ByVal Arg4 As Object = Nothing) As Range
            If Arg1.Sheet IsNot Arg2.Sheet Then Throw XlError("Die Union-Methode des Application-Objektes konnte nicht ausgeführt werden.")
            Dim list As New List(Of Area)(Arg1.Areas)
            list.AddRange(Arg2.Areas)
            For Each extra In {Arg3, Arg4}
                If TypeOf extra Is Range Then list.AddRange(DirectCast(extra, Range).Areas)
            Next
            Return New Range(Arg1.Sheet, list)
        End Function

        Public ReadOnly Property International(Optional ByVal Index As Object = Nothing) As Object
            Get
                ' Only the decimal separator is answered, and it is fixed to a comma; any other
                ' index gives Nothing, unlike Excel, which reports the system or application
                ' setting for each index.
                Select Case CInt(Index)
                    Case XlApplicationInternational.xlDecimalSeparator : Return ","
                End Select
                Return Nothing
            End Get
        End Property

        ''' <summary>Excel-4 macros set up printing (rendering); they answer True so the caller goes on.</summary>
        Public Function ExecuteExcel4Macro(ByVal [String] As String) As Object
            ' The macro text is not evaluated, unlike Excel, which runs the call and returns its
            ' result.
            Return True
        End Function

        ''' <summary>
        ''' Empty here, so nothing is undone, unlike Excel, which reverses the last user action.
        ''' </summary>
        Public Sub Undo()
        End Sub

        ''' <summary>
        ''' Empty here, so no key is bound, unlike Excel, which runs Procedure when Key is pressed.
        ''' </summary>
        Public Sub OnKey(ByVal Key As String, Optional ByVal Procedure As Object = Nothing)
        End Sub

        Public Function GetOpenFilename(Optional ByVal FileFilter As Object = Nothing, Optional ByVal FilterIndex As Object = Nothing,
                                        Optional ByVal Title As Object = Nothing, Optional ByVal ButtonText As Object = Nothing,
                                        Optional ByVal MultiSelect As Object = Nothing) As Object
            ' A text input box is shown instead of Excel's file dialog, and FileFilter,
            ' FilterIndex, ButtonText and MultiSelect are ignored. The typed text comes back as it
            ' was entered, while Excel returns a full path, or an array with MultiSelect. Cancel
            ' gives False here too.
            Return DialogOrdner(InputDialog.Ask(If(TypeOf Title Is String, CStr(Title), "Öffnen"), "Dateiname:", ""))
        End Function

        Public Function GetSaveAsFilename(Optional ByVal InitialFilename As Object = Nothing, Optional ByVal FileFilter As Object = Nothing,
                                          Optional ByVal FilterIndex As Object = Nothing, Optional ByVal Title As Object = Nothing,
                                          Optional ByVal ButtonText As Object = Nothing) As Object
            ' FileFilter, FilterIndex and ButtonText are ignored, and a text input box is shown
            ' instead of Excel's Save As dialog.
            Dim initial As String = If(TypeOf InitialFilename Is String, CStr(InitialFilename), "")
            Dim answer = InputDialog.Ask(If(TypeOf Title Is String, CStr(Title), "Speichern unter"), "Dateiname:", initial)
            If TypeOf answer Is String AndAlso CStr(answer) <> "" Then
                ' Excel answers the full path in its form; a bare name is in the folder the dialog
                ' opened in, the initial file's.
                Dim folder As String = If(initial = "", Environment.CurrentDirectory, NativePath(SplitPath(initial).Item1))
                Dim parts = SplitPath(System.IO.Path.Combine(folder, NativePath(CStr(answer))))
                answer = parts.Item1 & "\" & parts.Item2
            End If
            Return DialogOrdner(answer)
        End Function

        ''' <summary>As Excel's file dialogs do, the folder of the chosen file becomes the current
        ''' one (where a file saved under a bare name goes).</summary>
        Private Shared Function DialogOrdner(ByVal answer As Object) As Object
            If TypeOf answer Is String AndAlso CStr(answer) <> "" Then
                Dim folder = NativePath(SplitPath(CStr(answer)).Item1)
                If System.IO.Directory.Exists(folder) Then Environment.CurrentDirectory = folder
            End If
            Return answer
        End Function

        Public Function InputBox(ByVal Prompt As String, Optional ByVal Title As Object = Nothing, Optional ByVal [Default] As Object = Nothing,
                                 Optional ByVal Left As Object = Nothing, Optional ByVal Top As Object = Nothing, Optional ByVal HelpFile As Object = Nothing,
                                 Optional ByVal HelpContextID As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            ' Left, Top, HelpFile and HelpContextID are ignored here.
            Dim answer = InputDialog.Ask(If(TypeOf Title Is String, CStr(Title), "Eingabe"), Prompt, If([Default] Is Nothing OrElse TypeOf [Default] Is Missing, "", CStr([Default])))
            If TypeOf answer Is Boolean Then Return answer
            ' Only Type 1 is checked, and any other Type, such as 8 for a range or 4 for a
            ' boolean, returns the text. A number that cannot be read returns False, where Excel
            ' warns and keeps the box open.
            Dim t As Integer = If(Type Is Nothing OrElse TypeOf Type Is Missing, 2, CInt(Type))
            If t = 1 Then
                Dim d As Double
                If TryParseGerman(CStr(answer), d) Then Return d
                Return False
            End If
            Return answer
        End Function
#End Region

    End Class

    Public Class Window
        Private m_view As XlWindowView = XlWindowView.xlNormalView

        Public Property View As XlWindowView
            Get
                Return m_view
            End Get
            Set(ByVal value As XlWindowView)
                m_view = value
            End Set
        End Property
    End Class

    Public Class WorksheetFunction
        ''' <summary>Numbers among the cells and values (as Excel's COUNT).</summary>
        Public Function Count(ByVal Arg1 As Object, Optional ByVal Arg2 As Object = Nothing) As Double
            ' Count and CountA take two arguments here, unlike Excel's worksheet functions, which
            ' take up to 30.
            Dim n As Double = 0
            For Each v In Values(Arg1, Arg2)
                If TypeOf v Is Double Then n += 1
            Next
            Return n
        End Function

        ''' <summary>Non-empty cells and values (as Excel's COUNTA).</summary>
        Public Function CountA(ByVal Arg1 As Object, Optional ByVal Arg2 As Object = Nothing) As Double
            Dim n As Double = 0
            For Each v In Values(Arg1, Arg2)
                If v IsNot Nothing Then n += 1
            Next
            Return n
        End Function

        Private Iterator Function Values(ByVal ParamArray args() As Object) As IEnumerable(Of Object)
            For Each a In args
                If a Is Nothing OrElse TypeOf a Is Missing Then Continue For
                If TypeOf a Is Range Then
                    Dim r = DirectCast(a, Range)
                    For Each key In r.ExistingCoords()
                        Yield r.Sheet.CellValue(key.Item1, key.Item2)
                    Next
                Else
                    Yield Normalize(a)
                End If
            Next
        End Function
    End Class

    Public Class RecentFiles
        Private ReadOnly m_list As New List(Of String)

        ''' <summary>
        ''' Returns Nothing, unlike Excel, which returns the new RecentFile; the list here also has
        ''' no size limit.
        ''' </summary>
        Public Function Add(ByVal Name As String) As Object
            m_list.Remove(Name)
            m_list.Insert(0, Name)
            Return Nothing
        End Function
    End Class

    ''' <summary>Excel's small input box: a prompt, a text box, OK and Abbrechen; shown modally so a
    ''' test finds it among the open forms. Cancel answers False, as Excel does.</summary>
    Friend Class InputDialog
        Inherits System.Windows.Forms.Form

        Friend WithEvents OK As New System.Windows.Forms.Button
        Friend WithEvents Abbrechen As New System.Windows.Forms.Button
        Friend Eingabe As New System.Windows.Forms.TextBox

        Private Sub New(ByVal title As String, ByVal prompt As String, ByVal value As String)
            Text = title
            Dim lbl As New System.Windows.Forms.Label With {.Text = prompt, .Left = 10, .Top = 10, .Width = 360, .Height = 40}
            Eingabe.Name = "Eingabe"
            Eingabe.SetBounds(10, 55, 360, 22)
            Eingabe.Text = value
            OK.Name = "OK"
            OK.Text = "OK"
            OK.SetBounds(210, 90, 75, 25)
            OK.DialogResult = System.Windows.Forms.DialogResult.OK
            Abbrechen.Name = "Abbrechen"
            Abbrechen.Text = "Abbrechen"
            Abbrechen.SetBounds(295, 90, 75, 25)
            Abbrechen.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Controls.AddRange({lbl, Eingabe, OK, Abbrechen})
            AcceptButton = OK
            CancelButton = Abbrechen
            ClientSize = New System.Drawing.Size(380, 125)
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        End Sub

        Friend Shared Function Ask(ByVal title As String, ByVal prompt As String, ByVal value As String) As Object
            Using f As New InputDialog(title, prompt, value)
                If f.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Return f.Eingabe.Text
                Return False
            End Using
        End Function
    End Class

End Namespace
