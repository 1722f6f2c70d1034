' Stand-in for Excel's Range (Microsoft.Office.Interop.Excel.Range): one or more rectangles of a
' worksheet's cells, with the members the add-in calls, plus TypeIn (what a user's typing does)
' for the host window.
Imports System.Globalization
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    <DefaultMember("_Default")>
    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Areas As List(Of Area)
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(ByVal ws As Worksheet, ByVal a As Area, Optional ByVal kind As RangeKind = RangeKind.Cells)
            Me.New(ws, New List(Of Area) From {a}, kind)
        End Sub

        Friend Sub New(ByVal ws As Worksheet, ByVal areas As List(Of Area), Optional ByVal kind As RangeKind = RangeKind.Cells)
            Sheet = ws
            Me.Areas = areas
            Me.Kind = kind
        End Sub

        Friend ReadOnly Property First As Area
            Get
                Return Areas(0)
            End Get
        End Property

        Private Shared Function IsMissing(ByVal o As Object) As Boolean
            Return o Is Nothing OrElse TypeOf o Is Missing
        End Function

        Private ReadOnly Property App As Application
            Get
                Return Sheet.WorkbookOf.AppOf
            End Get
        End Property

        ''' <summary>Every cell coordinate of the range, area by area, row by row.</summary>
        Friend Iterator Function Coords() As IEnumerable(Of Tuple(Of Integer, Integer))
            For Each a In Areas
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        Yield Tuple.Create(r, c)
                    Next
                Next
            Next
        End Function

        ''' <summary>The existing cells of the range, area by area, row by row.</summary>
        Friend Function ExistingCoords() As List(Of Tuple(Of Integer, Integer))
            Dim res As New List(Of Tuple(Of Integer, Integer))
            For Each a In Areas
                res.AddRange(Sheet.CellKeysIn(a))
            Next
            Return res
        End Function

        ''' <summary>Changes the formats of every cell; whole columns, rows or the whole sheet keep
        ''' the format for cells made later, as Excel does.</summary>
        Friend Sub ApplyStyle(ByVal f As Action(Of CellStyle))
            CheckFormattable()
            For Each a In Areas
                ApplyStyleTo(a, f)
            Next
        End Sub

        Friend Sub ApplyStyleTo(ByVal a As Area, ByVal f As Action(Of CellStyle))
            Dim ws = Sheet
            Dim wholeCols As Boolean = a.R1 = 1 AndAlso a.R2 = MaxRows
            Dim wholeRows As Boolean = a.C1 = 1 AndAlso a.C2 = MaxCols
            If wholeCols AndAlso wholeRows Then
                f(ws.DefaultStyle)
                For Each s In ws.ColStyles.Values
                    f(s)
                Next
                For Each s In ws.RowStyles.Values
                    f(s)
                Next
                For Each cd In ws.Store.Values
                    f(cd.Style)
                Next
            ElseIf wholeCols Then
                For c As Integer = a.C1 To a.C2
                    If Not ws.ColStyles.ContainsKey(c) Then ws.ColStyles(c) = ws.DefaultStyle.Clone
                    f(ws.ColStyles(c))
                Next
                For Each key In ws.CellKeysIn(a)
                    f(ws.GetCell(key.Item1, key.Item2).Style)
                Next
            ElseIf wholeRows Then
                For r As Integer = a.R1 To a.R2
                    If Not ws.RowStyles.ContainsKey(r) Then ws.RowStyles(r) = ws.DefaultStyle.Clone
                    f(ws.RowStyles(r))
                Next
                For Each key In ws.CellKeysIn(a)
                    f(ws.GetCell(key.Item1, key.Item2).Style)
                Next
            ElseIf CLng(a.Rows) * a.Cols > 200000 Then
                For Each key In ws.CellKeysIn(a)
                    f(ws.GetCell(key.Item1, key.Item2).Style)
                Next
            Else
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        f(ws.GetOrCreate(r, c).Style)
                    Next
                Next
            End If
        End Sub

        ''' <summary>A protected sheet refuses format changes, as Excel's (no formatting allowed).</summary>
        Friend Sub CheckFormattable()
            If Sheet.IsProtected Then Throw XlError("Die Zelle oder das Diagramm befindet sich auf einem schreibgeschützten Blatt; Formate können nicht geändert werden.")
        End Sub

        Friend ReadOnly Property FirstStyle As CellStyle
            Get
                Return Sheet.ShownStyle(First.R1, First.C1)
            End Get
        End Property

        ''' <summary>The n-th row, column or cell (1-based) of the first area.</summary>
        Private Function Nth(ByVal n As Integer) As Range
            Dim a = First
            Select Case Kind
                Case RangeKind.Rows
                    Dim r = a.R1 + n - 1
                    Return New Range(Sheet, New Area(r, a.C1, r, a.C2), RangeKind.Rows)
                Case RangeKind.Columns
                    Dim c = a.C1 + n - 1
                    Return New Range(Sheet, New Area(a.R1, c, a.R2, c), RangeKind.Columns)
                Case Else
                    Dim cols = a.Cols
                    Dim r = a.R1 + (n - 1) \ cols
                    Dim c = a.C1 + (n - 1) Mod cols
                    Return Sheet.Cell(r, c)
            End Select
        End Function

        Private Function ItemRange(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Range
            Dim a = First
            If IsMissing(ColumnIndex) Then
                If TypeOf RowIndex Is String Then
                    Dim s As String = CStr(RowIndex)
                    Select Case Kind
                        Case RangeKind.Rows
                            Dim p = s.Replace("$", "").Split(":"c)
                            Dim r1 = a.R1 + CInt(p(0)) - 1, r2 = a.R1 + CInt(p(p.Length - 1)) - 1
                            Return New Range(Sheet, New Area(r1, a.C1, r2, a.C2), RangeKind.Rows)
                        Case RangeKind.Columns
                            Dim p = s.Replace("$", "").Split(":"c)
                            Dim c1 = a.C1 + ColNumber(p(0)) - 1, c2 = a.C1 + ColNumber(p(p.Length - 1)) - 1
                            If ColNumber(p(0)) = 0 Then Return Nth(CInt(s))
                            Return New Range(Sheet, New Area(a.R1, c1, a.R2, c2), RangeKind.Columns)
                        Case Else
                            Return Range(s)
                    End Select
                End If
                Return Nth(CInt(RowIndex))
            End If
            Dim row As Integer = CInt(RowIndex)
            Dim col As Integer
            If TypeOf ColumnIndex Is String AndAlso ColNumber(CStr(ColumnIndex)) > 0 Then
                col = ColNumber(CStr(ColumnIndex))
            Else
                col = CInt(ColumnIndex)
            End If
            Dim rr = a.R1 + row - 1, cc = a.C1 + col - 1
            If rr < 1 OrElse cc < 1 OrElse rr > MaxRows OrElse cc > MaxCols Then Throw XlError("Anwendungs- oder objektdefinierter Fehler")
            Return Sheet.Cell(rr, cc)
        End Function

        Default Public Property _Default(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                Return ItemRange(RowIndex, ColumnIndex)
            End Get
            Set(ByVal value As Object)
                ItemRange(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Public Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                Return ItemRange(RowIndex, ColumnIndex)
            End Get
            Set(ByVal value As Object)
                ItemRange(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Dim n As Long = 0
                For Each a In Areas
                    Select Case Kind
                        Case RangeKind.Rows : n += a.Rows
                        Case RangeKind.Columns : n += a.Cols
                        Case Else : n += CLng(a.Rows) * a.Cols
                    End Select
                Next
                ' Counts above Integer.MaxValue are capped here, for example for a whole sheet;
                ' Excel raises an overflow error there, and CountLarge has to be used instead.
                Return CInt(Math.Min(n, Integer.MaxValue))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Areas, RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Areas, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Areas, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return First.R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.C1
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New Area(a.R1, 1, a.R2, MaxCols)).ToList, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

#Region "Values and formulas"
        Private Function ValueOf(ByVal r As Integer, ByVal c As Integer, ByVal asDate As Boolean) As Object
            Dim v = Sheet.CellValue(r, c)
            If asDate AndAlso TypeOf v Is Double AndAlso IsDateFormat(Sheet.ShownStyle(r, c).NumberFormat) Then
                Try
                    Return Date.FromOADate(CDbl(v))
                Catch
                End Try
            End If
            Return Outward(v)
        End Function

        Private Function GetValues(ByVal asDate As Boolean) As Object
            Dim a = First
            If a.Rows = 1 AndAlso a.Cols = 1 Then Return ValueOf(a.R1, a.C1, asDate)
            Dim arr As Array = Array.CreateInstance(GetType(Object), {a.Rows, a.Cols}, {1, 1})
            For Each key In Sheet.CellKeysIn(a)
                arr.SetValue(ValueOf(key.Item1, key.Item2, asDate), key.Item1 - a.R1 + 1, key.Item2 - a.C1 + 1)
            Next
            Return arr
        End Function

        Private Sub SetValues(ByVal value As Object, ByVal asFormula As Boolean)
            ' A Range given as a value stands for its default member, its Value (VB writes a Range
            ' passed ByRef from Cells.Item(r, c) back into that cell).
            If TypeOf value Is Range Then value = CType(value, Range).Value
            Dim arr As Array = TryCast(value, Array)
            For Each a In Areas
                If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                    Dim lb0 = arr.GetLowerBound(0), lb1 = arr.GetLowerBound(1)
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            Dim i = r - a.R1, j = c - a.C1
                            Dim v As Object
                            If i < arr.GetLength(0) AndAlso j < arr.GetLength(1) Then
                                v = arr.GetValue(lb0 + i, lb1 + j)
                            ElseIf arr.GetLength(0) = 1 AndAlso j < arr.GetLength(1) Then
                                v = arr.GetValue(lb0, lb1 + j)
                            ElseIf arr.GetLength(1) = 1 AndAlso i < arr.GetLength(0) Then
                                v = arr.GetValue(lb0 + i, lb1)
                            Else
                                v = ErrorValue.NA
                            End If
                            SetOne(r, c, v, asFormula, 0, 0)
                        Next
                    Next
                ElseIf arr IsNot Nothing AndAlso arr.Rank = 1 Then
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            Dim j = c - a.C1
                            SetOne(r, c, If(j < arr.Length, arr.GetValue(arr.GetLowerBound(0) + j), ErrorValue.NA), asFormula, 0, 0)
                        Next
                    Next
                Else
                    If CLng(a.Rows) * a.Cols > 200000 AndAlso Normalize(value) Is Nothing Then
                        For Each key In Sheet.CellKeysIn(a)
                            SetOne(key.Item1, key.Item2, Nothing, asFormula, 0, 0)
                        Next
                        Continue For
                    End If
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            SetOne(r, c, value, asFormula, r - a.R1, c - a.C1)
                        Next
                    Next
                End If
            Next
        End Sub

        Private Sub SetOne(ByVal r As Integer, ByVal c As Integer, ByVal v As Object, ByVal asFormula As Boolean, ByVal dr As Integer, ByVal dc As Integer)
            If TypeOf v Is String AndAlso CStr(v).Length > 1 AndAlso CStr(v).StartsWith("=") AndAlso (asFormula OrElse Sheet.ShownStyle(r, c).NumberFormat <> "@") Then
                Sheet.SetFormula(r, c, FormulaEngine.Offset(FormulaEngine.NormalizeFormula(CStr(v)), dr, dc))
                Return
            End If
            If asFormula AndAlso TypeOf v Is String Then
                Dim d As Double
                If TryParseInvariant(CStr(v), d) Then v = d
            End If
            Sheet.SetValue(r, c, v)
        End Sub

        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                ' Only date formats turn doubles into Date here, and RangeValueDataType is
                ' ignored; Excel's Value also gives Currency (Decimal through interop) for cells
                ' with a currency format, which this stub returns as Double.
                Return GetValues(True)
            End Get
            Set(ByVal value As Object)
                SetValues(value, False)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return GetValues(False)
            End Get
            Set(ByVal value As Object)
                SetValues(value, False)
            End Set
        End Property

        Private Function FormulaOf(ByVal r As Integer, ByVal c As Integer) As Object
            Dim cd = Sheet.GetCell(r, c)
            If cd Is Nothing Then Return ""
            If cd.Formula IsNot Nothing Then Return cd.Formula
            If cd.Value Is Nothing Then Return ""
            If TypeOf cd.Value Is Double Then Return CDbl(cd.Value).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf cd.Value Is Boolean Then Return If(CBool(cd.Value), "TRUE", "FALSE")
            Return cd.Value.ToString
        End Function

        Public Property Formula As Object
            Get
                Dim a = First
                If a.Rows = 1 AndAlso a.Cols = 1 Then Return FormulaOf(a.R1, a.C1)
                Dim arr As Array = Array.CreateInstance(GetType(Object), {a.Rows, a.Cols}, {1, 1})
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        arr.SetValue(FormulaOf(r, c), r - a.R1 + 1, c - a.C1 + 1)
                    Next
                Next
                Return arr
            End Get
            Set(ByVal value As Object)
                SetValues(value, True)
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                Dim withF As Integer = 0, total As Integer = 0
                For Each rc In Coords()
                    total += 1
                    Dim cd = Sheet.GetCell(rc.Item1, rc.Item2)
                    If cd IsNot Nothing AndAlso cd.Formula IsNot Nothing Then withF += 1
                    ' Only the first 100001 cells are checked here, so a large range whose later
                    ' cells differ can still give True or False; Excel looks at every cell.
                    If total > 100000 Then Exit For
                Next
                If withF = 0 Then Return False
                If withF = total Then Return True
                Return DBNull.Value
            End Get
        End Property

        ''' <summary>The text the cell shows (first cell).</summary>
        Public ReadOnly Property Text As Object
            Get
                ' Only the first cell is read here. For several cells, Excel's Text gives Null
                ' when their texts differ, and it shows #### when the column is too narrow;
                ' neither happens here.
                Dim a = First
                Return FormatValue(Sheet.CellValue(a.R1, a.C1), Sheet.ShownStyle(a.R1, a.C1).NumberFormat)
            End Get
        End Property

        ''' <summary>The first cell's formula or constant as German Excel shows it for editing.</summary>
        Public ReadOnly Property FormulaLocal As Object
            Get
                ' The text is always given in German form here, for the first cell only; Excel's
                ' FormulaLocal follows the user's language settings and gives an array for a range
                ' of several cells.
                Dim a = First
                Dim cd = Sheet.GetCell(a.R1, a.C1)
                If cd Is Nothing Then Return ""
                If cd.Formula IsNot Nothing Then Return FormulaEngine.ToGerman(cd.Formula)
                If TypeOf cd.Value Is Double Then Return CDbl(cd.Value).ToString(CultureInfo.GetCultureInfo("de-DE"))
                If TypeOf cd.Value Is Boolean Then Return If(CBool(cd.Value), "WAHR", "FALSCH")
                Return FormulaOf(a.R1, a.C1)
            End Get
        End Property

        Public Sub ClearContents()
            For Each key In ExistingCoords()
                Sheet.CheckWritable(key.Item1, key.Item2)
                Dim cd = Sheet.GetCell(key.Item1, key.Item2)
                cd.Value = Nothing
                cd.Formula = Nothing
                cd.CachedGen = -1
            Next
            Sheet.Changed()
        End Sub

        ''' <summary>Host member (the Excel window, tests): sets the first cell as a German Excel
        ''' takes typed text, then raises the workbook's SheetChange.</summary>
        Public Sub TypeIn(ByVal text As String)
            Dim a = First
            Sheet.CheckWritable(a.R1, a.C1)
            Dim v = Sheet.TypedValue(a.R1, a.C1, text)
            If TypeOf v Is String AndAlso CStr(v).StartsWith("=") AndAlso CStr(v).Length > 1 Then
                Sheet.SetFormula(a.R1, a.C1, CStr(v))
            ElseIf v Is Nothing Then
                Dim cd = Sheet.GetCell(a.R1, a.C1)
                If cd IsNot Nothing Then
                    cd.Value = Nothing
                    cd.Formula = Nothing
                    Sheet.Changed()
                End If
            Else
                Sheet.SetValue(a.R1, a.C1, v)
            End If
            Sheet.WorkbookOf.RaiseSheetChange(Sheet, Sheet.Cell(a.R1, a.C1))
        End Sub
#End Region

#Region "Formats"
        Public Property NumberFormat As Object
            Get
                ' This getter and the other format getters below read only the first cell's style;
                ' Excel gives Null when the cells of the range differ in that format.
                Return FirstStyle.NumberFormat
            End Get
            Set(ByVal value As Object)
                Dim f As String = CStr(value)
                If f = "" OrElse f.Equals("Standard", StringComparison.OrdinalIgnoreCase) Then f = "General"
                ApplyStyle(Sub(s) s.NumberFormat = f)
                Sheet.Changed()
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return FirstStyle.HAlign
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                ApplyStyle(Sub(s) s.HAlign = v)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return FirstStyle.VAlign
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                ApplyStyle(Sub(s) s.VAlign = v)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return FirstStyle.WrapText
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                ApplyStyle(Sub(s) s.WrapText = v)
            End Set
        End Property

        Public Property ShrinkToFit As Object
            Get
                Return FirstStyle.ShrinkToFit
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                ApplyStyle(Sub(s) s.ShrinkToFit = v)
            End Set
        End Property

        Public Property IndentLevel As Object
            Get
                Return FirstStyle.IndentLevel
            End Get
            Set(ByVal value As Object)
                Dim v = CInt(value)
                ApplyStyle(Sub(s) s.IndentLevel = v)
            End Set
        End Property

        Public Property Locked As Object
            Get
                Return FirstStyle.Locked
            End Get
            Set(ByVal value As Object)
                Dim v = CBool(value)
                ApplyStyle(Sub(s) s.Locked = v)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public Property ColumnWidth As Object
            Get
                Return Sheet.ColWidth(First.C1)
            End Get
            Set(ByVal value As Object)
                ' ColumnWidth and RowHeight make no range check here; Excel refuses widths above
                ' 255 characters and row heights above 409 points.
                Dim w = CDbl(value)
                CheckFormattable()
                For Each a In Areas
                    For c As Integer = a.C1 To a.C2
                        Sheet.ColWidths(c) = w
                    Next
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Return Sheet.RowHeight(First.R1)
            End Get
            Set(ByVal value As Object)
                Dim h = CDbl(value)
                CheckFormattable()
                For Each a In Areas
                    For r As Integer = a.R1 To a.R2
                        Sheet.RowHeights(r) = h
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Left As Object
            Get
                Return Sheet.ColLeft(First.C1)
            End Get
        End Property

        Public ReadOnly Property Top As Object
            Get
                Return Sheet.RowTop(First.R1)
            End Get
        End Property

        ''' <summary>Column widths (Columns) or row heights (Rows) to fit the shown text.</summary>
        Public Function AutoFit() As Object
            CheckFormattable()
            Select Case Kind
                Case RangeKind.Columns
                    For Each a In Areas
                        Dim widest As New Dictionary(Of Integer, Double)
                        For Each key In Sheet.CellKeysIn(a)
                            If Sheet.MergeAt(key.Item1, key.Item2).HasValue Then Continue For
                            Dim t As String = CStr(Sheet.Cell(key.Item1, key.Item2).Text)
                            If t.Length = 0 Then Continue For
                            Dim st = Sheet.ShownStyle(key.Item1, key.Item2)
                            Dim longest = t.Split(ChrW(10)).Max(Function(l) l.Length)
                            ' Widths come from the character count times the font size over 10,
                            ' not from measured text as in Excel, so they only approximate Excel's
                            ' AutoFit. Example: 12 characters in bold size 11 give 12 * 11 / 10 *
                            ' 1.1 + 0.7 = 15.22.
                            Dim w = longest * st.Size / 10.0 * If(st.Bold, 1.1, 1.0) + 0.7
                            Dim old As Double = 0
                            widest.TryGetValue(key.Item2, old)
                            widest(key.Item2) = Math.Max(old, Math.Min(w, 255))
                        Next
                        For Each kv In widest
                            Sheet.ColWidths(kv.Key) = Math.Round(kv.Value, 2)
                        Next
                    Next
                Case RangeKind.Rows
                    For Each a In Areas
                        For r As Integer = a.R1 To Math.Min(a.R2, If(Sheet.UsedArea.HasValue, Sheet.UsedArea.Value.R2, 0))
                            Dim lines As Integer = 1
                            Dim size As Double = 10
                            For Each key In Sheet.CellKeysIn(New Area(r, a.C1, r, a.C2))
                                Dim t As String = CStr(Sheet.Cell(key.Item1, key.Item2).Text)
                                Dim st = Sheet.ShownStyle(key.Item1, key.Item2)
                                size = Math.Max(size, st.Size)
                                lines = Math.Max(lines, t.Split(ChrW(10)).Length)
                            Next
                            ' Heights come from the line count times the largest font size times
                            ' 1.275, rounded to quarter points, not from measured fonts as in
                            ' Excel. Example: 2 lines at size 10 give 2 * 10 * 1.275 = 25.5.
                            Sheet.RowHeights(r) = Math.Round(lines * size * 1.275 * 4) / 4
                        Next
                    Next
                Case Else
                    Throw XlError("Die AutoFit-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            End Select
            Return True
        End Function

        Public Function Merge(Optional ByVal Across As Object = Nothing) As Object
            CheckFormattable()
            ' Across is ignored, so each area becomes a single merge; with Across True, Excel
            ' merges every row of the area on its own.
            For Each a In Areas
                If a.Rows = 1 AndAlso a.Cols = 1 Then Continue For
                Sheet.Merges.RemoveAll(Function(m) m.Intersects(a))
                Sheet.Merges.Add(a)
                Dim oben = Sheet.GetCell(a.R1, a.C1)
                Dim voll As Boolean = oben IsNot Nothing AndAlso Not oben.IsEmpty
                For Each key In Sheet.CellKeysIn(a)
                    If key.Item1 = a.R1 AndAlso key.Item2 = a.C1 Then Continue For
                    Dim cd = Sheet.GetCell(key.Item1, key.Item2)
                    ' An empty upper-left cell takes the first content of the area, as Excel merges.
                    If Not voll AndAlso Not cd.IsEmpty Then
                        oben = Sheet.GetOrCreate(a.R1, a.C1)
                        oben.Value = cd.Value
                        oben.Formula = cd.Formula
                        oben.CachedGen = -1
                        voll = True
                    End If
                    cd.Value = Nothing
                    cd.Formula = Nothing
                Next
            Next
            Sheet.Changed()
            Return Nothing
        End Function

        Public ReadOnly Property MergeArea As Range
            Get
                Dim m = Sheet.MergeAt(First.R1, First.C1)
                If m.HasValue Then Return New Range(Sheet, m.Value)
                Return Me
            End Get
        End Property

        Public Function BorderAround(Optional ByVal LineStyle As Object = Nothing, Optional ByVal Weight As XlBorderWeight = XlBorderWeight.xlThin,
                                     Optional ByVal ColorIndex As XlColorIndex = XlColorIndex.xlColorIndexAutomatic, Optional ByVal Color As Object = Nothing) As Object
            ' Color is ignored here; when Color is given, Excel's BorderAround uses it for the
            ' edges.
            Dim ls As Integer = If(IsMissing(LineStyle), XlLineStyle.xlContinuous, CInt(LineStyle))
            For Each a In Areas
                Dim b As New Borders(New Range(Sheet, a))
                For Each edge In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}
                    Dim e = b(edge)
                    e.LineStyle = ls
                    e.Weight = Weight
                    e.ColorIndex = ColorIndex
                Next
            Next
            Return True
        End Function

        Public ReadOnly Property Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
            Get
                ' Start and Length are not passed on here; Excel's Characters covers only Length
                ' characters from Start.
                Return New Characters(Me)
            End Get
        End Property

        Public Property PageBreak As Integer
            Get
                Return If(Sheet.HBreakRows.Contains(First.R1), -4135, XlPageBreak.xlPageBreakNone)
            End Get
            Set(ByVal value As Integer)
                If value = XlPageBreak.xlPageBreakNone Then
                    Sheet.HBreakRows.Remove(First.R1)
                ElseIf Not Sheet.HBreakRows.Contains(First.R1) Then
                    Sheet.HBreakRows.Add(First.R1)
                End If
            End Set
        End Property
#End Region

#Region "Addresses and navigation"
        ''' <summary>An address relative to this range's first cell, or cells given as ranges.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim r1 = ToRange(Cell1)
                If IsMissing(Cell2) Then Return r1
                Dim r2 = ToRange(Cell2)
                Dim a = r1.First, b = r2.First
                Return New Range(Sheet, New Area(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2)))
            End Get
        End Property

        Private Function ToRange(ByVal cell As Object) As Range
            If TypeOf cell Is Range Then Return DirectCast(cell, Range)
            Dim s As String = CStr(cell)
            Dim areas As New List(Of Area)
            Dim a0 = First
            For Each part In s.Split(","c)
                Dim p As String = part.Trim
                If p.Contains("!") Then p = p.Substring(p.LastIndexOf("!"c) + 1)
                Dim a = ParseArea(p)
                If a Is Nothing Then Throw XlError("Die Methode 'Range' für das Objekt '_Worksheet' ist fehlgeschlagen: " & s)
                Dim v = a.Value
                Dim wholeCols = v.R1 = 1 AndAlso v.R2 = MaxRows
                Dim wholeRows = v.C1 = 1 AndAlso v.C2 = MaxCols
                Dim dr = If(wholeCols, 0, a0.R1 - 1), dc = If(wholeRows, 0, a0.C1 - 1)
                areas.Add(New Area(v.R1 + dr, v.C1 + dc, v.R2 + dr, v.C2 + dc))
            Next
            Return New Range(Sheet, areas)
        End Function

        Private Shared Function AreaAddress(ByVal a As Area, ByVal absR As Boolean, ByVal absC As Boolean) As String
            Dim dR = If(absR, "$", ""), dC = If(absC, "$", "")
            If a.R1 = 1 AndAlso a.R2 = MaxRows Then Return dC & ColName(a.C1) & ":" & dC & ColName(a.C2)
            If a.C1 = 1 AndAlso a.C2 = MaxCols Then Return dR & a.R1 & ":" & dR & a.R2
            Dim s = dC & ColName(a.C1) & dR & a.R1
            If a.Rows > 1 OrElse a.Cols > 1 Then s &= ":" & dC & ColName(a.C2) & dR & a.R2
            Return s
        End Function

        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing,
                                         Optional ByVal ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1,
                                         Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                ' ReferenceStyle, External and RelativeTo are ignored, so the address is always in
                ' A1 form with no book or sheet name; Excel gives R1C1 form for xlR1C1 and puts
                ' the book and sheet in front when External is True.
                Dim absR = IsMissing(RowAbsolute) OrElse CBool(RowAbsolute)
                Dim absC = IsMissing(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
                Return String.Join(",", Areas.Select(Function(a) AreaAddress(a, absR, absC)))
            End Get
        End Property

        Public ReadOnly Property Offset(Optional ByVal RowOffset As Object = Nothing, Optional ByVal ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr = If(IsMissing(RowOffset), 0, CInt(RowOffset)), dc = If(IsMissing(ColumnOffset), 0, CInt(ColumnOffset))
                Dim list As New List(Of Area)
                For Each a In Areas
                    If a.R1 + dr < 1 OrElse a.C1 + dc < 1 OrElse a.R2 + dr > MaxRows OrElse a.C2 + dc > MaxCols Then Throw XlError("Anwendungs- oder objektdefinierter Fehler")
                    list.Add(New Area(a.R1 + dr, a.C1 + dc, a.R2 + dr, a.C2 + dc))
                Next
                Return New Range(Sheet, list, Kind)
            End Get
        End Property

        Private Function Filled(ByVal r As Integer, ByVal c As Integer) As Boolean
            Dim cd = Sheet.GetCell(r, c)
            Return cd IsNot Nothing AndAlso Not cd.IsEmpty
        End Function

        Public ReadOnly Property [End](ByVal Direction As XlDirection) As Range
            Get
                Dim r = First.R1, c = First.C1
                Dim dr = 0, dc = 0
                Select Case CInt(Direction)
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlToLeft : dc = -1
                    Case Else : dc = 1
                End Select
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso rr <= MaxRows AndAlso cc >= 1 AndAlso cc <= MaxCols
                If Not inside(r + dr, c + dc) Then Return Sheet.Cell(r, c)
                If Filled(r, c) AndAlso Filled(r + dr, c + dc) Then
                    While inside(r + dr, c + dc) AndAlso Filled(r + dr, c + dc)
                        r += dr : c += dc
                    End While
                Else
                    r += dr : c += dc
                    While inside(r + dr, c + dc) AndAlso Not Filled(r, c)
                        r += dr : c += dc
                    End While
                End If
                Return Sheet.Cell(r, c)
            End Get
        End Property

        Public ReadOnly Property SpecialCells(ByVal Type As XlCellType, Optional ByVal Value_ As Object = Nothing) As Range
            Get
                Dim src As Range = If(Count = 1, Sheet.UsedRange, Me)
                Dim found As New List(Of Area)
                For Each key In src.ExistingCoords()
                    Dim cd = Sheet.GetCell(key.Item1, key.Item2)
                    Dim hit As Boolean
                    ' Every type other than xlCellTypeFormulas is treated as constants here, and
                    ' Value_ is ignored; Excel has further types such as blanks or visible cells,
                    ' and it filters formulas and constants by Value_ (numbers, text, logicals,
                    ' errors).
                    If Type = XlCellType.xlCellTypeFormulas Then
                        hit = cd.Formula IsNot Nothing
                    Else
                        hit = cd.Formula Is Nothing AndAlso cd.Value IsNot Nothing
                    End If
                    If Not hit Then Continue For
                    If found.Count > 0 Then
                        Dim last = found(found.Count - 1)
                        If last.R1 = key.Item1 AndAlso last.R2 = key.Item1 AndAlso last.C2 + 1 = key.Item2 Then
                            found(found.Count - 1) = New Area(last.R1, last.C1, last.R2, key.Item2)
                            Continue For
                        End If
                    End If
                    found.Add(New Area(key.Item1, key.Item2, key.Item1, key.Item2))
                Next
                If found.Count = 0 Then Throw XlError("Keine Zellen gefunden.")
                Return New Range(Sheet, found)
            End Get
        End Property

        Public Function [Select]() As Object
            Dim wb = Sheet.WorkbookOf
            If wb.ActiveSheetOf IsNot Sheet OrElse App.ActiveWorkbook IsNot wb Then
                Throw XlError("Die Select-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            End If
            ' Only the first area becomes the selection here; Excel selects every area of a range
            ' that has several.
            Sheet.SelectionArea = First
            App.SelectionChanged()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().GetEnumerator
        End Function

        Private Iterator Function Items() As IEnumerable(Of Range)
            Select Case Kind
                Case RangeKind.Rows
                    For Each a In Areas
                        For r As Integer = a.R1 To a.R2
                            Yield New Range(Sheet, New Area(r, a.C1, r, a.C2), RangeKind.Rows)
                        Next
                    Next
                Case RangeKind.Columns
                    For Each a In Areas
                        For c As Integer = a.C1 To a.C2
                            Yield New Range(Sheet, New Area(a.R1, c, a.R2, c), RangeKind.Columns)
                        Next
                    Next
                Case Else
                    For Each rc In Coords()
                        Yield Sheet.Cell(rc.Item1, rc.Item2)
                    Next
            End Select
        End Function
#End Region

#Region "Comments"
        Public ReadOnly Property Comment As Comment
            Get
                Dim cd = Sheet.GetCell(First.R1, First.C1)
                Return If(cd Is Nothing, Nothing, cd.Comment)
            End Get
        End Property

        Public Function AddComment(Optional ByVal Text As Object = Nothing) As Comment
            If Sheet.IsProtected Then Throw XlError("Die AddComment-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            Dim cd = Sheet.GetOrCreate(First.R1, First.C1)
            If cd.Comment IsNot Nothing Then Throw XlError("Die AddComment-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            cd.Comment = New Comment(Sheet, First.R1, First.C1, If(IsMissing(Text), "", CStr(Text)))
            Sheet.Changed()
            Return cd.Comment
        End Function

        Public Sub ClearComments()
            For Each key In ExistingCoords()
                Sheet.GetCell(key.Item1, key.Item2).Comment = Nothing
            Next
            Sheet.Changed()
        End Sub
#End Region

#Region "Insert, delete, copy"
        Private Function ShiftsUp(ByVal shift As Object, ByVal a As Area) As Boolean
            If IsMissing(shift) Then Return a.Cols >= a.Rows
            Dim s = CInt(shift)
            Return s = XlDirection.xlUp OrElse s = XlDirection.xlDown
        End Function

        Private Sub CheckStructure(ByVal a As Area)
            ' Any protection refuses the change here, whatever the area; Excel lets a sheet insert
            ' or delete rows and columns when it was protected with AllowInsertingRows,
            ' AllowDeletingRows and the like.
            If Sheet.IsProtected Then Throw XlError("Das Blatt ist geschützt.")
        End Sub

        Public Function Delete(Optional ByVal Shift As Object = Nothing) As Object
            For Each a In Areas.OrderByDescending(Function(x) x.R1 * 1000 + x.C1).ToList
                CheckStructure(a)
                Dim wholeRows = a.C1 = 1 AndAlso a.C2 = MaxCols, wholeCols = a.R1 = 1 AndAlso a.R2 = MaxRows
                If Kind = RangeKind.Rows OrElse (wholeRows AndAlso Not wholeCols) Then
                    Sheet.ShiftCells(True, a.R1, -a.Rows, 1, MaxCols)
                ElseIf Kind = RangeKind.Columns OrElse wholeCols Then
                    Sheet.ShiftCells(False, a.C1, -a.Cols, 1, MaxRows)
                ElseIf ShiftsUp(Shift, a) Then
                    Sheet.ShiftCells(True, a.R1, -a.Rows, a.C1, a.C2)
                Else
                    Sheet.ShiftCells(False, a.C1, -a.Cols, a.R1, a.R2)
                End If
            Next
            Return True
        End Function

        Public Function Insert(Optional ByVal Shift As Object = Nothing, Optional ByVal CopyOrigin As Object = Nothing) As Object
            ' CopyOrigin is ignored, so formats always come from above or from the left; Excel
            ' takes them from below or from the right when CopyOrigin is xlFormatFromRightOrBelow.
            For Each a In Areas.OrderByDescending(Function(x) x.R1 * 1000 + x.C1).ToList
                CheckStructure(a)
                Dim wholeRows = a.C1 = 1 AndAlso a.C2 = MaxCols, wholeCols = a.R1 = 1 AndAlso a.R2 = MaxRows
                If Kind = RangeKind.Rows OrElse (wholeRows AndAlso Not wholeCols) Then
                    Sheet.ShiftCells(True, a.R1, a.Rows, 1, MaxCols)
                    If a.R1 > 1 Then CopyFormatsFrom(a.R1 - 1, 0, New Area(a.R1, 1, a.R2, MaxCols))
                ElseIf Kind = RangeKind.Columns OrElse wholeCols Then
                    Sheet.ShiftCells(False, a.C1, a.Cols, 1, MaxRows)
                    If a.C1 > 1 Then CopyFormatsFrom(0, a.C1 - 1, New Area(1, a.C1, MaxRows, a.C2))
                ElseIf ShiftsUp(Shift, a) Then
                    Sheet.ShiftCells(True, a.R1, a.Rows, a.C1, a.C2)
                    If a.R1 > 1 Then CopyFormatsFrom(a.R1 - 1, 0, a)
                Else
                    Sheet.ShiftCells(False, a.C1, a.Cols, a.R1, a.R2)
                    If a.C1 > 1 Then CopyFormatsFrom(0, a.C1 - 1, a)
                End If
            Next
            Return True
        End Function

        ''' <summary>Inserted cells take the formats of the row above (srcRow) or the column to the
        ''' left (srcCol), as Excel's xlFormatFromLeftOrAbove.</summary>
        Private Sub CopyFormatsFrom(ByVal srcRow As Integer, ByVal srcCol As Integer, ByVal target As Area)
            Dim src As Area = If(srcRow > 0, New Area(srcRow, target.C1, srcRow, target.C2), New Area(target.R1, srcCol, target.R2, srcCol))
            For Each key In Sheet.CellKeysIn(src)
                Dim st = Sheet.GetCell(key.Item1, key.Item2).Style
                If srcRow > 0 Then
                    For r As Integer = target.R1 To target.R2
                        Sheet.GetOrCreate(r, key.Item2).Style = st.Clone
                    Next
                Else
                    For c As Integer = target.C1 To target.C2
                        Sheet.GetOrCreate(key.Item1, c).Style = st.Clone
                    Next
                End If
            Next
            If srcRow > 0 AndAlso Sheet.RowHeights.ContainsKey(srcRow) AndAlso target.C1 = 1 AndAlso target.C2 = MaxCols Then
                For r As Integer = target.R1 To target.R2
                    Sheet.RowHeights(r) = Sheet.RowHeights(srcRow)
                Next
            End If
        End Sub

        ''' <summary>Copies contents and formats to the cells from dest on; formulas move their
        ''' relative references.</summary>
        Friend Sub PasteTo(ByVal dest As Range, ByVal withBorders As Boolean, ByVal snapshot As Dictionary(Of Tuple(Of Integer, Integer), CellData))
            Dim a = First
            Dim d = dest.First
            Dim dr = d.R1 - a.R1, dc = d.C1 - a.C1
            For r As Integer = a.R1 To a.R2
                For c As Integer = a.C1 To a.C2
                    Dim src As CellData = Nothing
                    snapshot.TryGetValue(Tuple.Create(r, c), src)
                    Dim tr = r + dr, tc = c + dc
                    If tr > MaxRows OrElse tc > MaxCols Then Continue For
                    dest.Sheet.CheckWritable(tr, tc)
                    If src Is Nothing Then
                        Dim old = dest.Sheet.GetCell(tr, tc)
                        If old IsNot Nothing Then
                            old.Value = Nothing
                            old.Formula = Nothing
                            old.Comment = Nothing
                            old.Style = dest.Sheet.StyleFor(tr, tc).Clone
                        End If
                        Continue For
                    End If
                    Dim cd = dest.Sheet.GetOrCreate(tr, tc)
                    Dim oldBorders = cd.Style.Borders
                    cd.Value = src.Value
                    cd.Formula = If(src.Formula Is Nothing, Nothing, FormulaEngine.Offset(src.Formula, dr, dc))
                    cd.CachedGen = -1
                    cd.Style = src.Style.Clone
                    If Not withBorders Then cd.Style.Borders = oldBorders
                    cd.Comment = If(src.Comment Is Nothing, Nothing, New Comment(dest.Sheet, tr, tc, src.Comment.TextValue))
                Next
            Next
            dest.Sheet.Changed()
        End Sub

        Friend Function Snapshot() As Dictionary(Of Tuple(Of Integer, Integer), CellData)
            Dim snap As New Dictionary(Of Tuple(Of Integer, Integer), CellData)
            For Each key In Sheet.CellKeysIn(First)
                Dim cd = Sheet.GetCell(key.Item1, key.Item2)
                Dim copy = cd.CloneContent
                copy.Comment = cd.Comment
                snap(key) = copy
            Next
            Return snap
        End Function

        Public Function Copy(Optional ByVal Destination As Object = Nothing) As Object
            If Not IsMissing(Destination) Then
                PasteTo(DirectCast(Destination, Range), True, Snapshot())
            Else
                App.SetClipboard(Me, Snapshot())
            End If
            Return True
        End Function

        Public Function PasteSpecial(Optional ByVal Paste As XlPasteType = XlPasteType.xlPasteAll,
                                     Optional ByVal Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone,
                                     Optional ByVal SkipBlanks As Object = Nothing, Optional ByVal Transpose As Object = Nothing) As Object
            If App.ClipSource Is Nothing OrElse App.CutCopyMode = 0 Then Throw XlError("Die PasteSpecial-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            ' Operation, SkipBlanks and Transpose are ignored, and every paste type except
            ' xlPasteAllExceptBorders pastes values, formulas and formats; in Excel, types such as
            ' xlPasteValues or xlPasteFormats paste only that part.
            App.ClipSource.PasteTo(Me, Paste <> XlPasteType.xlPasteAllExceptBorders, App.ClipData)
            Return True
        End Function

        Public Function Replace(ByVal What As Object, ByVal Replacement As Object, Optional ByVal LookAt As Object = Nothing,
                                Optional ByVal SearchOrder As Object = Nothing, Optional ByVal MatchCase As Object = Nothing,
                                Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing,
                                Optional ByVal ReplaceFormat As Object = Nothing) As Boolean
            Dim w As String = CStr(What), rep As String = If(IsMissing(Replacement), "", CStr(Replacement))
            If w.Length = 0 Then Return True
            ' A missing LookAt or MatchCase means part matching and no case here, and SearchOrder,
            ' MatchByte and the format arguments are ignored; Excel falls back to the settings of
            ' the last Find or Replace.
            Dim whole As Boolean = Not IsMissing(LookAt) AndAlso CInt(LookAt) = 1
            Dim cmp = If(Not IsMissing(MatchCase) AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each key In ExistingCoords()
                Dim cd = Sheet.GetCell(key.Item1, key.Item2)
                Dim text As String
                If cd.Formula IsNot Nothing Then
                    text = cd.Formula
                ElseIf TypeOf cd.Value Is String Then
                    text = CStr(cd.Value)
                Else
                    ' Numbers, dates and booleans are skipped here; Excel's Replace also finds
                    ' What in the shown text of numeric constants.
                    Continue For
                End If
                Dim result As String
                If whole Then
                    If Not String.Equals(text, w, cmp) Then Continue For
                    result = rep
                Else
                    If text.IndexOf(w, cmp) < 0 Then Continue For
                    Dim sb As New Text.StringBuilder
                    Dim i As Integer = 0
                    While True
                        Dim j = text.IndexOf(w, i, cmp)
                        If j < 0 Then Exit While
                        sb.Append(text, i, j - i).Append(rep)
                        i = j + w.Length
                    End While
                    sb.Append(text.Substring(i))
                    result = sb.ToString
                End If
                ' the changed content is entered again as if typed
                Sheet.CheckWritable(key.Item1, key.Item2)
                If cd.Formula IsNot Nothing Then
                    Sheet.SetFormula(key.Item1, key.Item2, result)
                Else
                    Dim v = Sheet.TypedValue(key.Item1, key.Item2, result)
                    If TypeOf v Is String AndAlso CStr(v).StartsWith("=") AndAlso CStr(v).Length > 1 Then
                        Sheet.SetFormula(key.Item1, key.Item2, CStr(v))
                    Else
                        Sheet.SetValue(key.Item1, key.Item2, v)
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>Splits the text of the range's first column at the given delimiters into the
        ''' columns from Destination on; each piece is entered as if typed (numbers become
        ''' numbers).</summary>
        Public Function TextToColumns(Optional ByVal Destination As Object = Nothing, Optional ByVal DataType As XlTextParsingType = XlTextParsingType.xlDelimited,
                                      Optional ByVal TextQualifier As XlTextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote,
                                      Optional ByVal ConsecutiveDelimiter As Object = Nothing, Optional ByVal Tab As Object = Nothing,
                                      Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing,
                                      Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing,
                                      Optional ByVal OtherChar As Object = Nothing, Optional ByVal FieldInfo As Object = Nothing,
                                      Optional ByVal DecimalSeparator As Object = Nothing, Optional ByVal ThousandsSeparator As Object = Nothing,
                                      Optional ByVal TrailingMinusNumbers As Object = Nothing) As Object
            Dim a = First
            If Areas.Count > 1 Then Throw XlError("Die TextToColumns-Methode des Range-Objektes konnte nicht ausgeführt werden.")
            ' A whole column is parsed from the first used row on, as Excel takes it.
            Dim used = Sheet.UsedArea()
            If a.R1 = 1 AndAlso a.R2 = MaxRows AndAlso used IsNot Nothing Then a = New Area(used.Value.R1, a.C1, used.Value.R2, a.C2)
            Dim dest As Range = If(IsMissing(Destination), Sheet.Cell(a.R1, a.C1), DirectCast(Destination, Range))
            Dim delims As New List(Of Char)
            If Not IsMissing(Tab) AndAlso CBool(Tab) Then delims.Add(ControlChars.Tab)
            If Not IsMissing(Semicolon) AndAlso CBool(Semicolon) Then delims.Add(";"c)
            If Not IsMissing(Comma) AndAlso CBool(Comma) Then delims.Add(","c)
            If Not IsMissing(Space) AndAlso CBool(Space) Then delims.Add(" "c)
            If Not IsMissing(Other) AndAlso CBool(Other) AndAlso Not IsMissing(OtherChar) AndAlso CStr(OtherChar).Length > 0 Then delims.Add(CStr(OtherChar)(0))
            ' DataType, FieldInfo, DecimalSeparator, ThousandsSeparator and TrailingMinusNumbers
            ' are ignored, so text is always split at delimiters, numbers are read in German form,
            ' and only the first column is used; Excel splits fixed widths for xlFixedWidth,
            ' applies the column types in FieldInfo, and refuses a range of several columns.
            Dim consecutive As Boolean = Not IsMissing(ConsecutiveDelimiter) AndAlso CBool(ConsecutiveDelimiter)
            Dim dr = dest.First.R1 - a.R1, dc = dest.First.C1
            Dim col = a.C1
            For Each key In Sheet.CellKeysIn(New Area(a.R1, col, a.R2, col))
                Dim v = Sheet.CellValue(key.Item1, key.Item2)
                If v Is Nothing Then Continue For
                Dim text As String = If(TypeOf v Is Double, CDbl(v).ToString("R", German), FormatValue(v, "General"))
                Dim fields = SplitFields(text, delims, TextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote, consecutive)
                For i As Integer = 0 To fields.Count - 1
                    Dim tr = key.Item1 + dr, tc = dc + i
                    If tc > MaxCols Then Exit For
                    Dim typed As Object
                    If TypeOf v Is Double AndAlso fields.Count = 1 Then
                        typed = v
                    Else
                        Dim f = fields(i)
                        Dim d As Double
                        If TryParseGerman(f.Trim, d) Then
                            typed = d
                        ElseIf f.StartsWith("=") AndAlso f.Length > 1 Then
                            typed = "=" & FormulaEngine.FromGerman(f.Substring(1))
                        Else
                            typed = If(f.Length = 0, Nothing, f)
                        End If
                    End If
                    If TypeOf typed Is String AndAlso CStr(typed).StartsWith("=") Then
                        Try
                            Sheet.SetFormula(tr, tc, CStr(typed))
                        Catch ex As System.Runtime.InteropServices.COMException
                            Sheet.SetValue(tr, tc, Nothing)
                            Dim cd = Sheet.GetOrCreate(tr, tc)
                            cd.Value = typed
                        End Try
                    Else
                        Sheet.GetOrCreate(tr, tc).Formula = Nothing
                        Dim cd = Sheet.GetOrCreate(tr, tc)
                        cd.Value = typed
                        cd.Formula = Nothing
                        cd.CachedGen = -1
                    End If
                Next
            Next
            Sheet.Changed()
            Return True
        End Function

        Friend Shared Function SplitFields(ByVal text As String, ByVal delims As List(Of Char), ByVal quotes As Boolean, ByVal consecutive As Boolean) As List(Of String)
            Dim res As New List(Of String)
            Dim sb As New Text.StringBuilder
            Dim inQ As Boolean = False
            Dim i As Integer = 0
            Dim lastWasDelim As Boolean = False
            While i < text.Length
                Dim ch = text(i)
                If quotes AndAlso ch = """"c Then
                    If inQ AndAlso i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                        sb.Append(""""c)
                        i += 2
                        Continue While
                    End If
                    inQ = Not inQ
                    lastWasDelim = False
                ElseIf Not inQ AndAlso delims.Contains(ch) Then
                    If Not (consecutive AndAlso lastWasDelim) Then
                        res.Add(sb.ToString)
                        sb.Clear()
                    End If
                    lastWasDelim = True
                Else
                    sb.Append(ch)
                    lastWasDelim = False
                End If
                i += 1
            End While
            res.Add(sb.ToString)
            Return res
        End Function
#End Region

    End Class

End Namespace
