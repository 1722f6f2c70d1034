' Stand-in for Excel's Worksheet (Microsoft.Office.Interop.Excel.Worksheet): a sheet of cells held
' in memory, with formats, merges, comments, shapes, page breaks and protection.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet

        Friend WorkbookOf As Workbook
        Private m_name As String
        Friend ReadOnly Store As New Dictionary(Of Integer, CellData)
        Friend ReadOnly ColStyles As New Dictionary(Of Integer, CellStyle)
        Friend ReadOnly RowStyles As New Dictionary(Of Integer, CellStyle)
        Friend DefaultStyle As New CellStyle
        Friend ReadOnly ColWidths As New Dictionary(Of Integer, Double)
        Friend ReadOnly RowHeights As New Dictionary(Of Integer, Double)
        Friend ReadOnly Merges As New List(Of Area)
        Friend ReadOnly HBreakRows As New List(Of Integer)
        Friend ReadOnly VBreakCols As New List(Of Integer)
        Friend ReadOnly ShapeList As New List(Of Shape)
        Friend ShapeCounter As Integer
        Friend IsProtected As Boolean
        Friend SelectionArea As New Area(1, 1, 1, 1)
        Private ReadOnly m_tab As New Tab
        Private m_pageSetup As New PageSetup
        Private m_displayPageBreaks As Boolean

        Friend Const DefaultColWidth As Double = 10.71
        Friend Const DefaultRowHeight As Double = 12.75

        Friend Sub New(ByVal wb As Workbook, ByVal name As String)
            WorkbookOf = wb
            m_name = name
        End Sub

#Region "Cell store"
        Friend Shared Function Key(ByVal r As Integer, ByVal c As Integer) As Integer
            Return (r << 9) Or c
        End Function

        Friend Function GetCell(ByVal r As Integer, ByVal c As Integer) As CellData
            Dim cd As CellData = Nothing
            Store.TryGetValue(Key(r, c), cd)
            Return cd
        End Function

        Friend Function StyleFor(ByVal r As Integer, ByVal c As Integer) As CellStyle
            Dim s As CellStyle = Nothing
            If RowStyles.TryGetValue(r, s) Then Return s
            If ColStyles.TryGetValue(c, s) Then Return s
            Return DefaultStyle
        End Function

        Friend Function GetOrCreate(ByVal r As Integer, ByVal c As Integer) As CellData
            Dim k As Integer = Key(r, c)
            Dim cd As CellData = Nothing
            If Not Store.TryGetValue(k, cd) Then
                cd = New CellData With {.Style = StyleFor(r, c).Clone}
                Store(k) = cd
            End If
            Return cd
        End Function

        ''' <summary>The style a cell shows (its own, else its row's, column's, the sheet's).</summary>
        Friend Function ShownStyle(ByVal r As Integer, ByVal c As Integer) As CellStyle
            Dim cd = GetCell(r, c)
            If cd IsNot Nothing Then Return cd.Style
            Return StyleFor(r, c)
        End Function

        ''' <summary>The value of a cell as formulas and Value see it (formulas evaluated).</summary>
        Friend Function CellValue(ByVal r As Integer, ByVal c As Integer) As Object
            Dim cd = GetCell(r, c)
            If cd Is Nothing Then Return Nothing
            If cd.Formula Is Nothing Then Return cd.Value
            Dim manual As Boolean = WorkbookOf IsNot Nothing AndAlso WorkbookOf.AppOf IsNot Nothing AndAlso WorkbookOf.AppOf.CalculationManual
            If cd.CachedGen >= 0 AndAlso (manual OrElse cd.CachedGen = FormulaEngine.Generation) Then Return cd.Cached
            If cd.CachedGen = -2 Then Return 0.0 ' circular reference
            cd.CachedGen = -2
            Dim v As Object
            Try
                v = FormulaEngine.EvaluateCell(Me, r, c, cd.Formula)
            Catch ex As Exception
                v = ErrorValue.Value
            End Try
            cd.Cached = v
            cd.CachedGen = FormulaEngine.Generation
            Return v
        End Function

        ''' <summary>Existing cells inside an area, row by row.</summary>
        Friend Function CellKeysIn(ByVal a As Area) As List(Of Tuple(Of Integer, Integer))
            Dim res As New List(Of Tuple(Of Integer, Integer))
            Dim size As Long = CLng(a.Rows) * a.Cols
            If size <= Store.Count * 4L Then
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        If Store.ContainsKey(Key(r, c)) Then res.Add(Tuple.Create(r, c))
                    Next
                Next
            Else
                For Each k In Store.Keys
                    Dim r As Integer = k >> 9, c As Integer = k And 511
                    If a.Contains(r, c) Then res.Add(Tuple.Create(r, c))
                Next
                res.Sort(Function(x, y) If(x.Item1 <> y.Item1, x.Item1.CompareTo(y.Item1), x.Item2.CompareTo(y.Item2)))
            End If
            Return res
        End Function

        Friend Sub Changed()
            FormulaEngine.Touch()
            If WorkbookOf IsNot Nothing Then WorkbookOf.Saved = False
        End Sub

        Friend Sub CheckWritable(ByVal r As Integer, ByVal c As Integer)
            If IsProtected AndAlso ShownStyle(r, c).Locked Then
                Throw XlError("Die Zelle oder das Diagramm, die bzw. das Sie ändern möchten, befindet sich auf einem schreibgeschützten Blatt.")
            End If
        End Sub

        ''' <summary>Sets a cell as the automation interface does: "=..." is a formula, anything else
        ''' is kept as given.</summary>
        Friend Sub SetValue(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
            v = Normalize(v)
            If TypeOf v Is String AndAlso CStr(v).Length > 1 AndAlso CStr(v).StartsWith("=") AndAlso ShownStyle(r, c).NumberFormat <> "@" Then
                SetFormula(r, c, CStr(v))
                Return
            End If
            CheckWritable(r, c)
            Dim cd As CellData
            If v Is Nothing Then
                cd = GetCell(r, c)
                If cd Is Nothing Then Return
            Else
                cd = GetOrCreate(r, c)
            End If
            cd.Value = v
            cd.Formula = Nothing
            cd.CachedGen = -1
            Changed()
        End Sub

        Friend Sub SetFormula(ByVal r As Integer, ByVal c As Integer, ByVal f As String)
            CheckWritable(r, c)
            Dim norm As String = FormulaEngine.NormalizeFormula(f)
            Dim cd = GetOrCreate(r, c)
            cd.Value = Nothing
            cd.Formula = norm
            cd.CachedGen = -1
            Changed()
            ' a formula entered is computed at once, also under manual calculation
            CellValue(r, c)
        End Sub

        ''' <summary>What typing the text into the cell gives in a German Excel.</summary>
        Friend Function TypedValue(ByVal r As Integer, ByVal c As Integer, ByVal text As String) As Object
            If text Is Nothing OrElse text.Length = 0 Then Return Nothing
            If ShownStyle(r, c).NumberFormat = "@" Then Return text
            If text.StartsWith("'") Then Return text.Substring(1)
            If text.Length > 1 AndAlso (text.StartsWith("=") OrElse text.StartsWith("+")) Then
                Return "=" & FormulaEngine.FromGerman(text.Substring(1))
            End If
            Dim d As Double
            If TryParseGerman(text, d) Then Return d
            If text.Equals("WAHR", StringComparison.OrdinalIgnoreCase) Then Return True
            If text.Equals("FALSCH", StringComparison.OrdinalIgnoreCase) Then Return False
            Return text
        End Function

        Friend Function UsedArea() As Area?
            If Store.Count = 0 Then Return Nothing
            Dim r1 As Integer = Integer.MaxValue, c1 As Integer = Integer.MaxValue, r2 As Integer = 0, c2 As Integer = 0
            For Each k In Store.Keys
                Dim r As Integer = k >> 9, c As Integer = k And 511
                If r < r1 Then r1 = r
                If r > r2 Then r2 = r
                If c < c1 Then c1 = c
                If c > c2 Then c2 = c
            Next
            Return New Area(r1, c1, r2, c2)
        End Function

        Friend Sub RewriteFormulas(ByVal f As Func(Of String, String))
            For Each cd In Store.Values
                If cd.Formula IsNot Nothing Then
                    Dim nf = f(cd.Formula)
                    If nf <> cd.Formula Then
                        cd.Formula = nf
                        cd.CachedGen = -1
                    End If
                End If
            Next
        End Sub

        ''' <summary>Moves cells when rows (byRows) or columns are inserted (delta > 0) or deleted
        ''' at 'from', for the span lo..hi of the other dimension; formulas of the whole workbook
        ''' follow.</summary>
        Friend Sub ShiftCells(ByVal byRows As Boolean, ByVal from As Integer, ByVal delta As Integer, ByVal lo As Integer, ByVal hi As Integer)
            Dim limit As Integer = If(byRows, MaxRows, MaxCols)
            Dim moved As New Dictionary(Of Integer, CellData)
            For Each kv In Store.ToList
                Dim r As Integer = kv.Key >> 9, c As Integer = kv.Key And 511
                Dim a As Integer = If(byRows, r, c), b As Integer = If(byRows, c, r)
                If b < lo OrElse b > hi OrElse a < from Then Continue For
                Store.Remove(kv.Key)
                If delta < 0 AndAlso a < from - delta Then Continue For ' deleted
                Dim na As Integer = a + delta
                ' Cells pushed past the last row or column are dropped without notice. Excel
                ' instead refuses an insert that would shift nonblank cells off the sheet and
                ' raises an error.
                If na > limit Then Continue For
                moved(If(byRows, Key(na, c), Key(r, na))) = kv.Value
            Next
            For Each kv In moved
                Store(kv.Key) = kv.Value
            Next
            Dim whole As Boolean = lo = 1 AndAlso hi = If(byRows, MaxCols, MaxRows)
            If whole Then
                ShiftDict(If(byRows, RowHeights, ColWidths), from, delta)
                ShiftDict(If(byRows, RowStyles, ColStyles), from, delta)
                Dim brk = If(byRows, HBreakRows, VBreakCols)
                For i As Integer = brk.Count - 1 To 0 Step -1
                    If brk(i) >= from Then
                        If delta < 0 AndAlso brk(i) < from - delta Then
                            brk.RemoveAt(i)
                        Else
                            brk(i) += delta
                        End If
                    End If
                Next
            End If
            For i As Integer = Merges.Count - 1 To 0 Step -1
                Dim m = Merges(i)
                Dim a1 = If(byRows, m.R1, m.C1), a2 = If(byRows, m.R2, m.C2)
                Dim b1 = If(byRows, m.C1, m.R1), b2 = If(byRows, m.C2, m.R2)
                If b2 < lo OrElse b1 > hi OrElse a2 < from Then Continue For
                If delta > 0 Then
                    If a1 >= from Then a1 += delta
                    a2 += delta
                Else
                    Dim gone2 = from - delta - 1
                    If a1 >= from AndAlso a2 <= gone2 Then
                        Merges.RemoveAt(i)
                        Continue For
                    End If
                    a1 = If(a1 > gone2, a1 + delta, If(a1 >= from, from, a1))
                    a2 = If(a2 > gone2, a2 + delta, from - 1)
                End If
                Merges(i) = If(byRows, New Area(a1, m.C1, a2, m.C2), New Area(m.R1, a1, m.R2, a2))
            Next
            Dim me_ As Worksheet = Me
            For Each ws In WorkbookOf.SheetList
                Dim own As Boolean = ws Is me_
                Dim target As Func(Of Token, Boolean) = Function(t) If(t.Sheet Is Nothing, own, String.Equals(t.Sheet, me_.Name, StringComparison.OrdinalIgnoreCase))
                ws.RewriteFormulas(Function(f) FormulaEngine.Shift(f, target, byRows, from, delta, lo, hi))
            Next
            Changed()
        End Sub

        Private Shared Sub ShiftDict(Of T)(ByVal d As Dictionary(Of Integer, T), ByVal from As Integer, ByVal delta As Integer)
            Dim items = d.ToList
            d.Clear()
            For Each kv In items
                If kv.Key < from Then
                    d(kv.Key) = kv.Value
                ElseIf delta > 0 OrElse kv.Key >= from - delta Then
                    d(kv.Key + delta) = kv.Value
                End If
            Next
        End Sub

        Friend Function ColWidth(ByVal c As Integer) As Double
            Dim w As Double
            If ColWidths.TryGetValue(c, w) Then Return w
            Return DefaultColWidth
        End Function

        Friend Function RowHeight(ByVal r As Integer) As Double
            Dim h As Double
            If RowHeights.TryGetValue(r, h) Then Return h
            Return DefaultRowHeight
        End Function

        Friend Function ColLeft(ByVal c As Integer) As Double
            Dim x As Double = 0
            For i As Integer = 1 To c - 1
                x += WidthPoints(ColWidth(i))
            Next
            Return x
        End Function

        Friend Function RowTop(ByVal r As Integer) As Double
            Dim y As Double = (r - 1) * DefaultRowHeight
            For Each kv In RowHeights
                If kv.Key < r Then y += kv.Value - DefaultRowHeight
            Next
            Return y
        End Function

        Friend Shared Function WidthPoints(ByVal w As Double) As Double
            If w <= 0 Then Return 0
            Return Math.Round(w * 7 + 5) * 0.75
        End Function

        Friend Function Cell(ByVal r As Integer, ByVal c As Integer) As Range
            Return New Range(Me, New Area(r, c, r, c))
        End Function

        Friend Function MergeAt(ByVal r As Integer, ByVal c As Integer) As Area?
            For Each m In Merges
                If m.Contains(r, c) Then Return m
            Next
            Return Nothing
        End Function

        ''' <summary>A deep copy of the sheet for Worksheet.Copy.</summary>
        Friend Function Duplicate(ByVal wb As Workbook, ByVal name As String) As Worksheet
            Dim ws As New Worksheet(wb, name)
            For Each kv In Store
                Dim cd = kv.Value.CloneContent
                ws.Store(kv.Key) = cd
                If kv.Value.Comment IsNot Nothing Then
                    cd.Comment = New Comment(ws, kv.Key >> 9, kv.Key And 511, kv.Value.Comment.TextValue)
                End If
            Next
            For Each kv In ColStyles
                ws.ColStyles(kv.Key) = kv.Value.Clone
            Next
            For Each kv In RowStyles
                ws.RowStyles(kv.Key) = kv.Value.Clone
            Next
            ws.DefaultStyle = DefaultStyle.Clone
            For Each kv In ColWidths
                ws.ColWidths(kv.Key) = kv.Value
            Next
            For Each kv In RowHeights
                ws.RowHeights(kv.Key) = kv.Value
            Next
            ws.Merges.AddRange(Merges)
            ws.HBreakRows.AddRange(HBreakRows)
            ws.VBreakCols.AddRange(VBreakCols)
            For Each s In ShapeList
                ws.ShapeList.Add(s.CopyTo(ws))
            Next
            ws.ShapeCounter = ShapeCounter
            ws.IsProtected = IsProtected
            ws.m_tab.Color = m_tab.Color
            ws.m_pageSetup = m_pageSetup.Clone
            Return ws
        End Function
#End Region

#Region "Excel members"
        Public ReadOnly Property Application As Application
            Get
                Return WorkbookOf.AppOf
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return WorkbookOf
            End Get
        End Property

        Public Property Name As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                If value Is Nothing OrElse value.Length = 0 OrElse value.Length > 31 OrElse value.IndexOfAny("[]:*?/\".ToCharArray) >= 0 OrElse value.StartsWith("'") OrElse value.EndsWith("'") Then
                    Throw XlError("Der eingegebene Name für ein Blatt ist ungültig: " & value)
                End If
                If String.Equals(value, m_name, StringComparison.Ordinal) Then Return
                If WorkbookOf IsNot Nothing Then
                    Dim other = WorkbookOf.FindSheet(value)
                    If other IsNot Nothing AndAlso other IsNot Me Then Throw XlError("Dieser Blattname wird bereits verwendet: " & value)
                    If WorkbookOf.IsStructureProtected Then Throw XlError("Die Arbeitsmappenstruktur ist geschützt.")
                    Dim oldName As String = m_name
                    For Each ws In WorkbookOf.SheetList
                        ws.RewriteFormulas(Function(f) FormulaEngine.RenameSheet(f, oldName, value))
                    Next
                End If
                m_name = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return WorkbookOf.SheetList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Area(1, 1, MaxRows, MaxCols))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, New Area(1, 1, MaxRows, MaxCols), RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, New Area(1, 1, MaxRows, MaxCols), RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Return Cells.Range(Cell1, Cell2)
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                Dim a = UsedArea()
                If a Is Nothing Then Return Cell(1, 1)
                Return New Range(Me, a.Value)
            End Get
        End Property

        Public Sub Protect(Optional ByVal Password As Object = Nothing, Optional ByVal DrawingObjects As Object = Nothing,
                           Optional ByVal Contents As Object = Nothing, Optional ByVal Scenarios As Object = Nothing,
                           Optional ByVal UserInterfaceOnly As Object = Nothing)
            ' Password, DrawingObjects, Scenarios and UserInterfaceOnly are ignored, and only the
            ' contents flag is kept. In Excel the password is stored and later required by
            ' Unprotect.
            If Contents Is Nothing OrElse TypeOf Contents Is System.Reflection.Missing OrElse CBool(Contents) Then IsProtected = True
        End Sub

        Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
            ' Any password, or none, removes protection in this stub. Excel raises an error when
            ' the sheet was protected with a password and the given one does not match.
            IsProtected = False
        End Sub

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return IsProtected
            End Get
        End Property

        Public ReadOnly Property ProtectionMode As Boolean
            Get
                ' Always False in this stub, since UserInterfaceOnly is never recorded. Excel
                ' returns True while user-interface-only protection is on.
                Return False
            End Get
        End Property

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            ' Replace is ignored, so the sheet only becomes active. In Excel, Replace set to False
            ' adds the sheet to the current group of selected sheets instead of replacing that
            ' group.
            Activate()
        End Sub

        Public Sub Activate()
            WorkbookOf.SetActiveSheet(Me)
        End Sub

        Public Sub Delete()
            WorkbookOf.RemoveSheet(Me)
        End Sub

        Public Sub Copy(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            WorkbookOf.CopySheet(Me, TryCast(Before, Worksheet), TryCast(After, Worksheet))
        End Sub

        Public ReadOnly Property Comments As Comments
            Get
                Dim list As New List(Of Comment)
                For Each k In Store.Keys.OrderBy(Function(x) x)
                    If Store(k).Comment IsNot Nothing Then list.Add(Store(k).Comment)
                Next
                Return New Comments(list)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property Tab As Tab
            Get
                Return m_tab
            End Get
        End Property

        Public Property PageSetup(Optional ByVal Index As Object = Nothing) As PageSetup
            Get
                Return m_pageSetup
            End Get
            Set(ByVal value As PageSetup)
                ' Excel's Worksheet.PageSetup is read-only. This stub also accepts an assignment
                ' and keeps a copy of the given object.
                m_pageSetup = value.Clone
            End Set
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        Public ReadOnly Property VPageBreaks As VPageBreaks
            Get
                Return New VPageBreaks(Me)
            End Get
        End Property

        Public Sub ResetAllPageBreaks()
            HBreakRows.Clear()
            VBreakCols.Clear()
        End Sub

        Public Property DisplayPageBreaks As Boolean
            Get
                Return m_displayPageBreaks
            End Get
            Set(ByVal value As Boolean)
                m_displayPageBreaks = value
            End Set
        End Property

        ''' <summary>Excel's QueryTables collection; its type is the add-in's own declaration, so
        ''' the stand-in answers an object that is called late-bound.</summary>
        Public ReadOnly Property QueryTables As Object
            Get
                Return New QueryTableList(Me)
            End Get
        End Property
#End Region

    End Class

End Namespace
