' Stand-in for Excel's Workbook, _Workbook, WorkbookEvents_Event, Sheets and Workbooks
' (Microsoft.Office.Interop.Excel): workbooks of sheets held in memory, read from and written to
' .xls files, with the workbook events Excel raises.
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    Public Interface _Workbook
        Sub Activate()
    End Interface

    Public Delegate Sub WorkbookEvents_BeforeSaveEventHandler(ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
    Public Delegate Sub WorkbookEvents_SheetChangeEventHandler(ByVal Sh As Object, ByVal Target As Range)
    Public Delegate Sub WorkbookEvents_BeforeCloseEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub WorkbookEvents_ActivateEventHandler()
    Public Delegate Sub WorkbookEvents_DeactivateEventHandler()

    Public Interface WorkbookEvents_Event
        Event BeforeSave As WorkbookEvents_BeforeSaveEventHandler
        Event SheetChange As WorkbookEvents_SheetChangeEventHandler
        Event BeforeClose As WorkbookEvents_BeforeCloseEventHandler
        Event Activate As WorkbookEvents_ActivateEventHandler
        Event Deactivate As WorkbookEvents_DeactivateEventHandler
    End Interface

    Public Class Workbook
        Implements _Workbook, WorkbookEvents_Event

        Friend AppOf As Application
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ActiveSheetOf As Worksheet
        Friend FilePath As String = ""   ' folder in Excel's form (backslashes), "" before the first save
        Friend FileName As String
        Friend IsStructureProtected As Boolean
        Friend IsReadOnly As Boolean
        Friend SheetCounter As Integer
        Private m_saved As Boolean = True
        Friend ReadOnly WindowOf As New Window

        Private Event OnBeforeSave As WorkbookEvents_BeforeSaveEventHandler Implements WorkbookEvents_Event.BeforeSave
        Private Event OnSheetChange As WorkbookEvents_SheetChangeEventHandler Implements WorkbookEvents_Event.SheetChange
        Private Event OnBeforeClose As WorkbookEvents_BeforeCloseEventHandler Implements WorkbookEvents_Event.BeforeClose
        Private Event OnActivate As WorkbookEvents_ActivateEventHandler Implements WorkbookEvents_Event.Activate
        Private Event OnDeactivate As WorkbookEvents_DeactivateEventHandler Implements WorkbookEvents_Event.Deactivate

        Friend Sub New(ByVal app As Application, ByVal name As String)
            AppOf = app
            FileName = name
        End Sub

        Friend Function FindSheet(ByVal name As String) As Worksheet
            For Each ws In SheetList
                If String.Equals(ws.Name, name, StringComparison.OrdinalIgnoreCase) Then Return ws
            Next
            Return Nothing
        End Function

        Friend Function NewSheetName() As String
            Do
                SheetCounter += 1
                Dim n = "Tabelle" & SheetCounter
                If FindSheet(n) Is Nothing Then Return n
            Loop
        End Function

        Friend Sub SetActiveSheet(ByVal ws As Worksheet)
            ActiveSheetOf = ws
            If AppOf IsNot Nothing Then AppOf.SelectionChanged()
        End Sub

        Friend Sub CheckStructure()
            If IsStructureProtected Then Throw XlError("Die Arbeitsmappe ist geschützt und kann nicht geändert werden.")
        End Sub

        Friend Sub RemoveSheet(ByVal ws As Worksheet)
            CheckStructure()
            If SheetList.Count <= 1 Then Throw XlError("Eine Arbeitsmappe muss mindestens ein sichtbares Blatt enthalten.")
            Dim i = SheetList.IndexOf(ws)
            SheetList.Remove(ws)
            Dim gone As String = ws.Name
            For Each other In SheetList
                other.RewriteFormulas(Function(f) FormulaEngine.Rewrite(f, Function(t) If(t.Sheet IsNot Nothing AndAlso String.Equals(t.Sheet, gone, StringComparison.OrdinalIgnoreCase), Nothing, t)))
            Next
            If ActiveSheetOf Is ws Then SetActiveSheet(SheetList(Math.Min(i, SheetList.Count - 1)))
            Touch()
        End Sub

        Friend Sub InsertSheet(ByVal ws As Worksheet, ByVal before As Worksheet, ByVal after As Worksheet)
            If before IsNot Nothing Then
                SheetList.Insert(SheetList.IndexOf(before), ws)
            ElseIf after IsNot Nothing Then
                SheetList.Insert(SheetList.IndexOf(after) + 1, ws)
            ElseIf ActiveSheetOf IsNot Nothing Then
                SheetList.Insert(SheetList.IndexOf(ActiveSheetOf), ws)
            Else
                SheetList.Add(ws)
            End If
            ws.WorkbookOf = Me
            SetActiveSheet(ws)
            Touch()
        End Sub

        Friend Sub CopySheet(ByVal ws As Worksheet, ByVal before As Worksheet, ByVal after As Worksheet)
            Dim target As Workbook = Me
            If before IsNot Nothing Then target = before.WorkbookOf
            If after IsNot Nothing Then target = after.WorkbookOf
            If before Is Nothing AndAlso after Is Nothing Then
                ' Excel copies into a new workbook
                target = AppOf.Workbooks.Add()
                Dim copy0 = ws.Duplicate(target, ws.Name)
                Dim old = target.SheetList(0)
                target.SheetList.Clear()
                target.SheetList.Add(copy0)
                target.SetActiveSheet(copy0)
                Return
            End If
            target.CheckStructure()
            Dim baseName As String = ws.Name
            Dim m = Text.RegularExpressions.Regex.Match(baseName, "^(.*) \(\d+\)$")
            If m.Success Then baseName = m.Groups(1).Value
            Dim name As String = baseName
            Dim n As Integer = 1
            While target.FindSheet(name) IsNot Nothing
                n += 1
                name = baseName & " (" & n & ")"
                If name.Length > 31 Then name = baseName.Substring(0, Math.Max(0, 31 - (" (" & n & ")").Length)) & " (" & n & ")"
            End While
            Dim copy = ws.Duplicate(target, name)
            target.InsertSheet(copy, before, after)
            ' The copy becomes the active sheet of the active workbook, also in another workbook.
            target.Activate()
        End Sub

        Friend Sub RaiseSheetChange(ByVal ws As Worksheet, ByVal target As Range)
            If AppOf.EnableEvents Then RaiseEvent OnSheetChange(ws, target)
        End Sub

        Friend Sub RaiseActivate()
            If AppOf.EnableEvents Then RaiseEvent OnActivate()
        End Sub

        Friend Sub RaiseDeactivate()
            If AppOf.EnableEvents Then RaiseEvent OnDeactivate()
        End Sub

        ''' <summary>BeforeClose; answers True when a handler cancelled.</summary>
        Friend Function RaiseBeforeClose() As Boolean
            Dim cancel As Boolean = False
            If AppOf.EnableEvents Then RaiseEvent OnBeforeClose(cancel)
            Return cancel
        End Function

        Private Function RaiseBeforeSave(ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            If AppOf.EnableEvents Then RaiseEvent OnBeforeSave(saveAsUI, cancel)
            Return cancel
        End Function

        Private Sub WriteTo(ByVal fullPath As String)
            XlsFile.Save(Me, fullPath)
        End Sub

#Region "Excel members"
        Public ReadOnly Property Application As Application
            Get
                Return AppOf
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return FileName
            End Get
        End Property

        ''' <summary>The folder as Excel shows it: backslashes, no trailing separator, "" before the
        ''' workbook is first saved.</summary>
        Public ReadOnly Property Path As String
            Get
                Return FilePath
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                If FilePath = "" Then Return FileName
                Return FilePath & "\" & FileName
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveSheetOf
            End Get
        End Property

        Public Property Saved As Boolean
            Get
                Return m_saved
            End Get
            Set(ByVal value As Boolean)
                m_saved = value
            End Set
        End Property

        Public ReadOnly Property ProtectStructure As Boolean
            Get
                Return IsStructureProtected
            End Get
        End Property

        ''' <summary>
        ''' Password and Windows are ignored, so no password is kept and window protection is never
        ''' set, whereas Excel stores the password and can also protect the workbook windows.
        ''' </summary>
        Public Sub Protect(Optional ByVal Password As Object = Nothing, Optional ByVal [Structure] As Object = Nothing, Optional ByVal Windows As Object = Nothing)
            If [Structure] Is Nothing OrElse TypeOf [Structure] Is Missing OrElse CBool([Structure]) Then IsStructureProtected = True
        End Sub

        ''' <summary>
        ''' The password is ignored and structure protection is always lifted, whereas Excel raises
        ''' an error when the workbook was protected with a password and a wrong one is given.
        ''' </summary>
        Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
            IsStructureProtected = False
        End Sub

        Public Sub Activate() Implements _Workbook.Activate
            AppOf.ActivateWorkbook(Me)
        End Sub

        Public Sub Save()
            If RaiseBeforeSave(False) Then Return
            If IsReadOnly Then Throw XlError("'" & FileName & "' ist schreibgeschützt. Speichern Sie die Datei unter einem anderen Namen.")
            If FilePath = "" Then
                Dim target = System.IO.Path.Combine(Environment.CurrentDirectory, FileName & ".xls")
                SetLocation(target)
            End If
            WriteTo(FullName)
            m_saved = True
        End Sub

        ''' <summary>Host member (the Excel window, tests): the user's Save As. Excel first raises
        ''' BeforeSave with SaveAsUI True and shows its own dialog only when no handler cancelled;
        ''' answers whether to go on.</summary>
        Public Function SaveAsByUser() As Boolean
            Return Not RaiseBeforeSave(True)
        End Function

        ''' <summary>
        ''' FileFormat, the two password arguments, ReadOnlyRecommended and CreateBackup are
        ''' ignored: the file is always written by XlsFile.Save with no protection or backup,
        ''' whereas Excel applies the given format and options.
        ''' </summary>
        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing,
                          Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing,
                          Optional ByVal CreateBackup As Object = Nothing)
            If RaiseBeforeSave(False) Then Return
            Dim target As String = If(Filename Is Nothing OrElse TypeOf Filename Is Missing, FullName, CStr(Filename))
            If System.IO.Path.GetExtension(target.Replace("\", "/")) = "" Then target &= ".xls"
            Dim other = AppOf.Workbooks.FindByName(Application.SplitPath(target).Item2)
            If other IsNot Nothing AndAlso other IsNot Me Then Throw XlError("Eine Arbeitsmappe mit demselben Namen ist bereits geöffnet.")
            WriteTo(target)
            SetLocation(target)
            IsReadOnly = False
            m_saved = True
        End Sub

        Friend Sub SetLocation(ByVal target As String)
            Dim parts = Application.SplitPath(target)
            FilePath = parts.Item1
            FileName = parts.Item2
        End Sub

        ''' <summary>
        ''' With SaveChanges omitted the workbook is closed without saving and no prompt is shown,
        ''' whereas Excel asks the user when there are unsaved changes; RouteWorkbook is ignored.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            If RaiseBeforeClose() Then Return
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is Missing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing AndAlso Not TypeOf Filename Is Missing Then
                    SaveAs(Filename)
                Else
                    Save()
                End If
            End If
            AppOf.RemoveWorkbook(Me)
        End Sub
#End Region

    End Class

    <DefaultMember("_Default")>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly m_wb As Workbook

        Friend Sub New(ByVal wb As Workbook)
            m_wb = wb
        End Sub

        Private Function Find(ByVal Index As Object) As Worksheet
            If TypeOf Index Is String Then
                Dim ws = m_wb.FindSheet(CStr(Index))
                If ws Is Nothing Then Throw XlError("Index außerhalb des gültigen Bereichs: " & CStr(Index))
                Return ws
            End If
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > m_wb.SheetList.Count Then Throw XlError("Index außerhalb des gültigen Bereichs: " & i)
            Return m_wb.SheetList(i - 1)
        End Function

        Default Public ReadOnly Property _Default(ByVal Index As Object) As Object
            Get
                Return Find(Index)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return Find(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_wb.SheetList.Count
            End Get
        End Property

        ''' <summary>
        ''' Count and Type are ignored, so exactly one worksheet is added, whereas Excel adds Count
        ''' sheets and can add other sheet types such as charts.
        ''' </summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing,
                            Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            m_wb.CheckStructure()
            Dim ws As New Worksheet(m_wb, m_wb.NewSheetName())
            m_wb.InsertSheet(ws, TryCast(Before, Worksheet), TryCast(After, Worksheet))
            Return ws
        End Function

        ''' <summary>Print preview is rendering: nothing is shown.</summary>
        Public Sub PrintPreview(Optional ByVal EnableChanges As Object = Nothing)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_wb.SheetList.ToList.GetEnumerator
        End Function
    End Class

    <DefaultMember("_Default")>
    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly m_app As Application
        Friend ReadOnly List As New List(Of Workbook)
        Private m_counter As Integer

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Friend Function FindByName(ByVal name As String) As Workbook
            For Each wb In List
                If String.Equals(wb.Name, name, StringComparison.OrdinalIgnoreCase) Then Return wb
            Next
            ' as Excel, a saved workbook is also found by its name without extension
            For Each wb In List
                If wb.Path <> "" AndAlso String.Equals(System.IO.Path.GetFileNameWithoutExtension(wb.Name), name, StringComparison.OrdinalIgnoreCase) Then Return wb
            Next
            Return Nothing
        End Function

        Private Function Find(ByVal Index As Object) As Workbook
            If TypeOf Index Is String Then
                Dim wb = FindByName(CStr(Index))
                If wb Is Nothing Then Throw XlError("Index außerhalb des gültigen Bereichs: " & CStr(Index))
                Return wb
            End If
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > List.Count Then Throw XlError("Index außerhalb des gültigen Bereichs: " & i)
            Return List(i - 1)
        End Function

        Default Public ReadOnly Property _Default(ByVal Index As Object) As Workbook
            Get
                Return Find(Index)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                Return Find(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>A new workbook "MappeN" with Excel's default sheets, made the active one.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            ' Template is ignored, so the workbook never comes from a template, whereas Excel
            ' builds it from the given template file or type.
            m_counter += 1
            Dim wb As New Workbook(m_app, "Mappe" & m_counter)
            Dim n As Integer = If(m_app.MajorVersion >= 15, 1, 3)
            For i As Integer = 1 To n
                wb.SheetList.Add(New Worksheet(wb, wb.NewSheetName()))
            Next
            wb.ActiveSheetOf = wb.SheetList(0)
            List.Add(wb)
            m_app.ActivateWorkbook(wb)
            Return wb
        End Function

        ''' <summary>Opens an .xls file; an already open file is made active instead.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing) As Workbook
            ' UpdateLinks, Format and Password are ignored, whereas Excel uses them to update
            ' external links, parse text files and open password-protected files.
            Dim parts = Application.SplitPath(Filename)
            Dim nativePath = Application.NativePath(Filename)
            Dim open_ = FindByName(parts.Item2)
            If open_ IsNot Nothing AndAlso String.Equals(open_.Name, parts.Item2, StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(open_.FullName, parts.Item1 & "\" & parts.Item2, StringComparison.OrdinalIgnoreCase) Then
                    m_app.ActivateWorkbook(open_)
                    Return open_
                End If
                Throw XlError("Eine Arbeitsmappe mit dem Namen '" & parts.Item2 & "' ist bereits geöffnet.")
            End If
            If Not System.IO.File.Exists(nativePath) Then
                Throw XlError("'" & Filename & "' wurde nicht gefunden. Überprüfen Sie die Rechtschreibung des Dateinamens, und überprüfen Sie, ob der Speicherort der Datei korrekt ist.")
            End If
            Dim wb As New Workbook(m_app, parts.Item2)
            XlsFile.Load(wb, nativePath)
            wb.FilePath = parts.Item1
            wb.IsReadOnly = [ReadOnly] IsNot Nothing AndAlso Not TypeOf [ReadOnly] Is Missing AndAlso CBool([ReadOnly])
            wb.Saved = True
            List.Add(wb)
            m_app.ActivateWorkbook(wb, True)
            Return wb
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList.GetEnumerator
        End Function
    End Class

End Namespace
