' Stand-in for Excel's file handling (Microsoft.Office.Interop.Excel): reads and writes a workbook
' as an .xls file (BIFF8) through NPOI's HSSF: values, formulas with their last results, number
' formats, fonts, alignment, borders, fills, protection flags, comments, merges, widths, heights.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel

    Friend Module XlsFile

#Region "Read"
        Public Sub Load(ByVal wb As Workbook, ByVal file As String)
            Dim hwb As HSSFWorkbook
            Try
                Using fs As New System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    ' Only BIFF8 workbooks can be read. NPOI's HSSF rejects other formats such as
                    ' .xlsx or .csv, and they surface as the cannot-be-opened error, while Excel
                    ' opens them.
                    hwb = New HSSFWorkbook(fs)
                End Using
            Catch ex As Exception
                Throw XlError("Die Datei '" & file & "' kann nicht geöffnet werden: " & ex.Message)
            End Try
            For i As Integer = 0 To hwb.NumberOfSheets - 1
                wb.SheetList.Add(New Worksheet(wb, hwb.GetSheetName(i)))
            Next
            For i As Integer = 0 To hwb.NumberOfSheets - 1
                LoadSheet(hwb, DirectCast(hwb.GetSheetAt(i), HSSFSheet), wb.SheetList(i))
            Next
            If wb.SheetList.Count = 0 Then wb.SheetList.Add(New Worksheet(wb, wb.NewSheetName()))
            wb.SheetCounter = wb.SheetList.Count
            Dim active As Integer = Math.Min(Math.Max(hwb.ActiveSheetIndex, 0), wb.SheetList.Count - 1)
            wb.ActiveSheetOf = wb.SheetList(active)
        End Sub

        ''' <summary>
        ''' Shapes, page setup and tab colors are not read from the file, so a loaded sheet starts
        ''' with defaults for them, unlike in Excel.
        ''' </summary>
        Private Sub LoadSheet(ByVal hwb As HSSFWorkbook, ByVal sh As HSSFSheet, ByVal ws As Worksheet)
            Dim styles As New Dictionary(Of Short, CellStyle)
            Dim maxCol As Integer = 0
            Dim rows = sh.GetRowEnumerator()
            While rows.MoveNext()
                Dim row = DirectCast(rows.Current, IRow)
                Dim r As Integer = row.RowNum + 1
                If r > MaxRows Then Continue While
                If row.IsFormatted AndAlso row.RowStyle IsNot Nothing Then
                    ws.RowStyles(r) = StyleOf(hwb, DirectCast(row.RowStyle, HSSFCellStyle), styles).Clone
                End If
                If row.Height <> sh.DefaultRowHeight AndAlso row.Height > 0 Then ws.RowHeights(r) = row.HeightInPoints
                For Each cell As ICell In row.Cells
                    Dim c As Integer = cell.ColumnIndex + 1
                    If c > MaxCols Then Continue For
                    maxCol = Math.Max(maxCol, c)
                    Dim cd As New CellData With {.Style = StyleOf(hwb, DirectCast(cell.CellStyle, HSSFCellStyle), styles).Clone}
                    Select Case cell.CellType
                        Case CellType.Numeric : cd.Value = cell.NumericCellValue
                        Case CellType.String : cd.Value = If(cell.StringCellValue = "", Nothing, cell.StringCellValue)
                        Case CellType.Boolean : cd.Value = cell.BooleanCellValue
                        Case CellType.Error : cd.Value = ErrorFromCode(cell.ErrorCellValue)
                        Case CellType.Formula
                            Try
                                cd.Formula = "=" & cell.CellFormula
                                Try
                                    cd.Formula = FormulaEngine.NormalizeFormula(cd.Formula)
                                Catch
                                End Try
                            Catch
                                cd.Formula = Nothing
                            End Try
                            Select Case cell.CachedFormulaResultType
                                Case CellType.Numeric : cd.Cached = cell.NumericCellValue
                                Case CellType.String : cd.Cached = cell.StringCellValue
                                Case CellType.Boolean : cd.Cached = cell.BooleanCellValue
                                Case CellType.Error : cd.Cached = ErrorFromCode(cell.ErrorCellValue)
                            End Select
                            If cd.Formula Is Nothing Then cd.Value = cd.Cached
                            ' the file's result stands under manual calculation
                            If cd.Cached IsNot Nothing Then cd.CachedGen = 0
                    End Select
                    Dim cm = cell.CellComment
                    If cm IsNot Nothing AndAlso cm.String IsNot Nothing Then cd.Comment = New Comment(ws, r, c, cm.String.String)
                    ws.Store(Worksheet.Key(r, c)) = cd
                Next
            End While
            ' comments on cells that have no record of their own
            Try
                For Each kv In sh.GetCellComments()
                    Dim r = kv.Key.Row + 1, c = kv.Key.Column + 1
                    If ws.GetCell(r, c) Is Nothing OrElse ws.GetCell(r, c).Comment Is Nothing Then
                        ws.GetOrCreate(r, c).Comment = New Comment(ws, r, c, kv.Value.String.String)
                    End If
                Next
            Catch
            End Try
            For c As Integer = 0 To Math.Max(maxCol, 30)
                Dim w = sh.GetColumnWidth(c)
                If w <> sh.DefaultColumnWidth * 256 AndAlso w <> 2340 Then ws.ColWidths(c + 1) = Math.Round(w / 256.0, 2)
                Dim cs = sh.GetColumnStyle(c)
                If cs IsNot Nothing AndAlso cs.Index <> 15 AndAlso cs.Index <> 0 Then ws.ColStyles(c + 1) = StyleOf(hwb, DirectCast(cs, HSSFCellStyle), styles).Clone
            Next
            For i As Integer = 0 To sh.NumMergedRegions - 1
                Dim m = sh.GetMergedRegion(i)
                ws.Merges.Add(New Area(m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1))
            Next
            For Each b In sh.RowBreaks
                ws.HBreakRows.Add(b + 1)
            Next
            For Each b In sh.ColumnBreaks
                ws.VBreakCols.Add(b + 1)
            Next
            ws.IsProtected = sh.Protect
        End Sub

        Private Function ErrorFromCode(ByVal code As Byte) As ErrorValue
            Select Case code
                Case 0 : Return ErrorValue.Null
                Case 7 : Return ErrorValue.Div0
                Case 15 : Return ErrorValue.Value
                Case 23 : Return ErrorValue.Ref
                Case 29 : Return ErrorValue.Name
                Case 36 : Return ErrorValue.Num
            End Select
            Return ErrorValue.NA
        End Function

        Private Function StyleOf(ByVal hwb As HSSFWorkbook, ByVal hs As HSSFCellStyle, ByVal cache As Dictionary(Of Short, CellStyle)) As CellStyle
            Dim s As CellStyle = Nothing
            If cache.TryGetValue(hs.Index, s) Then Return s
            s = New CellStyle
            Dim fmt As String = hs.GetDataFormatString()
            s.NumberFormat = If(String.IsNullOrEmpty(fmt), "General", fmt)
            Dim f = hs.GetFont(hwb)
            s.Bold = f.IsBold
            s.Italic = f.IsItalic
            s.Subscript = f.TypeOffset = FontSuperScript.Sub
            s.Size = f.FontHeightInPoints
            s.FontName = f.FontName
            s.FontColorIndex = If(f.Color >= 8 AndAlso f.Color <= 63, f.Color - 7, 1)
            Select Case hs.Alignment
                Case HorizontalAlignment.Left : s.HAlign = XlHAlign.xlHAlignLeft
                Case HorizontalAlignment.Center : s.HAlign = XlHAlign.xlHAlignCenter
                Case HorizontalAlignment.Right : s.HAlign = XlHAlign.xlHAlignRight
                ' Justify, fill, distributed and the other remaining horizontal alignments are all
                ' read as 1 here, so those settings are lost. Excel keeps them.
                Case Else : s.HAlign = 1
            End Select
            Select Case hs.VerticalAlignment
                Case VerticalAlignment.Top : s.VAlign = XlVAlign.xlVAlignTop
                Case VerticalAlignment.Center : s.VAlign = XlVAlign.xlVAlignCenter
                Case Else : s.VAlign = XlVAlign.xlVAlignBottom
            End Select
            s.WrapText = hs.WrapText
            s.ShrinkToFit = hs.ShrinkToFit
            s.IndentLevel = hs.Indention
            s.Locked = hs.IsLocked
            ' Only solid fills are read. Patterned fills come back without any interior color,
            ' unlike in Excel.
            If hs.FillPattern = FillPattern.SolidForeground Then
                Dim idx As Integer = hs.FillForegroundColor
                If idx >= 8 AndAlso idx <= 63 Then s.InteriorColorIndex = idx - 7
                Dim col = hwb.GetCustomPalette().GetColor(CShort(idx))
                If col IsNot Nothing Then
                    Dim t = col.GetTriplet()
                    s.InteriorColor = t(0) Or (CInt(t(1)) << 8) Or (CInt(t(2)) << 16)
                End If
            End If
            s.Borders(0) = BorderFrom(hs.BorderLeft)
            s.Borders(1) = BorderFrom(hs.BorderTop)
            s.Borders(2) = BorderFrom(hs.BorderBottom)
            s.Borders(3) = BorderFrom(hs.BorderRight)
            cache(hs.Index) = s
            Return s
        End Function

        Private Function BorderFrom(ByVal b As BorderStyle) As BorderData
            Dim d As New BorderData
            Select Case b
                Case BorderStyle.None
                Case BorderStyle.Double : d.LineStyle = XlLineStyle.xlDouble : d.Weight = XlBorderWeight.xlThick
                Case BorderStyle.Medium : d.LineStyle = XlLineStyle.xlContinuous : d.Weight = XlBorderWeight.xlMedium
                Case BorderStyle.Thick : d.LineStyle = XlLineStyle.xlContinuous : d.Weight = XlBorderWeight.xlThick
                ' Dashed, dotted, hair and the other remaining line styles all come back as thin
                ' continuous lines. Excel keeps the exact style.
                Case Else : d.LineStyle = XlLineStyle.xlContinuous : d.Weight = XlBorderWeight.xlThin
            End Select
            Return d
        End Function
#End Region

#Region "Write"
        Public Sub Save(ByVal wb As Workbook, ByVal file As String)
            ' The workbook is always written as BIFF8, whatever extension the file name has. Excel
            ' chooses the file format from the format argument of SaveAs or from the workbook's
            ' own format.
            Dim hwb As New HSSFWorkbook
            Dim sheets As New List(Of HSSFSheet)
            For Each ws In wb.SheetList
                sheets.Add(DirectCast(hwb.CreateSheet(ws.Name), HSSFSheet))
            Next
            Dim styleCache As New Dictionary(Of String, ICellStyle)
            Dim fontCache As New Dictionary(Of String, IFont)
            For i As Integer = 0 To wb.SheetList.Count - 1
                SaveSheet(hwb, sheets(i), wb.SheetList(i), styleCache, fontCache)
            Next
            If wb.ActiveSheetOf IsNot Nothing Then
                Dim ai = wb.SheetList.IndexOf(wb.ActiveSheetOf)
                If ai >= 0 Then
                    hwb.SetActiveSheet(ai)
                    hwb.SetSelectedTab(ai)
                End If
            End If
            Dim native = Application.NativePath(file)
            Dim tmp = native & ".tmp"
            Using fs As New System.IO.FileStream(tmp, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                hwb.Write(fs)
            End Using
            If System.IO.File.Exists(native) Then System.IO.File.Delete(native)
            System.IO.File.Move(tmp, native)
        End Sub

        ''' <summary>
        ''' Shapes, page setup and tab color are not written, so they are lost on save, unlike in a
        ''' file Excel writes.
        ''' </summary>
        Private Sub SaveSheet(ByVal hwb As HSSFWorkbook, ByVal sh As HSSFSheet, ByVal ws As Worksheet,
                              ByVal styleCache As Dictionary(Of String, ICellStyle), ByVal fontCache As Dictionary(Of String, IFont))
            Dim patriarch As IDrawing = Nothing
            Dim helper = hwb.GetCreationHelper()
            For Each k In ws.Store.Keys.OrderBy(Function(x) x)
                Dim cd = ws.Store(k)
                Dim r As Integer = k >> 9, c As Integer = k And 511
                Dim row = If(sh.GetRow(r - 1), sh.CreateRow(r - 1))
                Dim cell = row.CreateCell(c - 1)
                cell.CellStyle = StyleFor(hwb, cd.Style, styleCache, fontCache)
                If cd.Formula IsNot Nothing Then
                    Dim v = ws.CellValue(r, c)
                    Dim ok As Boolean = False
                    Try
                        cell.SetCellFormula(cd.Formula.Substring(1))
                        ok = True
                    Catch
                    End Try
                    If ok Then
                        If TypeOf v Is Double Then
                            cell.SetCellValue(CDbl(v))
                        ElseIf TypeOf v Is String Then
                            cell.SetCellValue(New HSSFRichTextString(CStr(v)))
                        ElseIf TypeOf v Is Boolean Then
                            cell.SetCellValue(CBool(v))
                        ElseIf TypeOf v Is ErrorValue Then
                            cell.SetCellErrorValue(ErrorCode(DirectCast(v, ErrorValue)))
                        End If
                    Else
                        ' A formula NPOI cannot parse is saved as its value only, so reopening the
                        ' file gives a constant. Excel always keeps the formula.
                        WriteConstant(cell, v)
                    End If
                Else
                    WriteConstant(cell, cd.Value)
                End If
                If cd.Comment IsNot Nothing Then
                    If patriarch Is Nothing Then patriarch = sh.CreateDrawingPatriarch()
                    Dim anchor = helper.CreateClientAnchor()
                    anchor.Col1 = c : anchor.Row1 = Math.Max(r - 2, 0) : anchor.Col2 = c + 3 : anchor.Row2 = Math.Max(r - 2, 0) + 4
                    Dim cm = patriarch.CreateCellComment(anchor)
                    cm.String = New HSSFRichTextString(cd.Comment.TextValue)
                    cell.CellComment = cm
                End If
            Next
            For Each kv In ws.ColWidths
                sh.SetColumnWidth(kv.Key - 1, CInt(Math.Max(0, Math.Min(255, kv.Value)) * 256))
            Next
            For Each kv In ws.ColStyles
                sh.SetDefaultColumnStyle(kv.Key - 1, StyleFor(hwb, kv.Value, styleCache, fontCache))
            Next
            For Each kv In ws.RowHeights
                Dim row = If(sh.GetRow(kv.Key - 1), sh.CreateRow(kv.Key - 1))
                row.HeightInPoints = CSng(kv.Value)
            Next
            For Each kv In ws.RowStyles
                Dim row = If(sh.GetRow(kv.Key - 1), sh.CreateRow(kv.Key - 1))
                row.RowStyle = StyleFor(hwb, kv.Value, styleCache, fontCache)
            Next
            For Each m In ws.Merges
                sh.AddMergedRegion(New CellRangeAddress(m.R1 - 1, m.R2 - 1, m.C1 - 1, m.C2 - 1))
            Next
            For Each b In ws.HBreakRows
                If b > 1 Then sh.SetRowBreak(b - 2)
            Next
            For Each b In ws.VBreakCols
                If b > 1 Then sh.SetColumnBreak(b - 2)
            Next
            If ws.IsProtected Then sh.ProtectSheet("")
        End Sub

        Private Sub WriteConstant(ByVal cell As ICell, ByVal v As Object)
            If v Is Nothing Then Return
            If TypeOf v Is Double Then
                cell.SetCellValue(CDbl(v))
            ElseIf TypeOf v Is Boolean Then
                cell.SetCellValue(CBool(v))
            ElseIf TypeOf v Is ErrorValue Then
                cell.SetCellErrorValue(ErrorCode(DirectCast(v, ErrorValue)))
            Else
                Dim s As String = v.ToString
                If s.Length > 32767 Then s = s.Substring(0, 32767)
                cell.SetCellValue(s)
            End If
        End Sub

        Private Function ErrorCode(ByVal e As ErrorValue) As Byte
            Select Case e.Text
                Case "#NULL!" : Return 0
                Case "#DIV/0!" : Return 7
                Case "#VALUE!" : Return 15
                Case "#REF!" : Return 23
                Case "#NAME?" : Return 29
                Case "#NUM!" : Return 36
            End Select
            Return 42
        End Function

        Private Function BorderOf(ByVal b As BorderData) As BorderStyle
            If b.LineStyle = XlLineStyle.xlLineStyleNone Then Return BorderStyle.None
            If b.LineStyle = XlLineStyle.xlDouble Then Return BorderStyle.Double
            Select Case b.Weight
                Case XlBorderWeight.xlMedium : Return BorderStyle.Medium
                Case XlBorderWeight.xlThick : Return BorderStyle.Thick
                Case 1 : Return BorderStyle.Hair
            End Select
            Return BorderStyle.Thin
        End Function

        Private Function StyleFor(ByVal hwb As HSSFWorkbook, ByVal s As CellStyle, ByVal cache As Dictionary(Of String, ICellStyle), ByVal fonts As Dictionary(Of String, IFont)) As ICellStyle
            Dim key As String = String.Join("|", s.NumberFormat, s.FontName, s.Bold, s.Italic, s.Subscript, s.Size, s.FontColorIndex, s.HAlign, s.VAlign, s.WrapText,
                                            s.ShrinkToFit, s.IndentLevel, s.Locked, s.InteriorColor, s.InteriorColorIndex,
                                            String.Join(",", s.Borders.Select(Function(b) BorderOf(b).ToString)))
            Dim hs As ICellStyle = Nothing
            If cache.TryGetValue(key, hs) Then Return hs
            hs = hwb.CreateCellStyle()
            If s.NumberFormat <> "General" Then hs.DataFormat = hwb.CreateDataFormat().GetFormat(s.NumberFormat)
            Dim fkey As String = String.Join("|", s.FontName, s.Bold, s.Italic, s.Subscript, s.Size, s.FontColorIndex)
            Dim f As IFont = Nothing
            If Not fonts.TryGetValue(fkey, f) Then
                f = hwb.CreateFont()
                f.FontName = s.FontName
                f.IsBold = s.Bold
                f.IsItalic = s.Italic
                If s.Subscript Then f.TypeOffset = FontSuperScript.Sub
                f.FontHeightInPoints = s.Size
                If s.FontColorIndex >= 1 AndAlso s.FontColorIndex <= 56 Then f.Color = CShort(s.FontColorIndex + 7)
                fonts(fkey) = f
            End If
            hs.SetFont(f)
            Select Case s.HAlign
                Case XlHAlign.xlHAlignLeft : hs.Alignment = HorizontalAlignment.Left
                Case XlHAlign.xlHAlignCenter : hs.Alignment = HorizontalAlignment.Center
                Case XlHAlign.xlHAlignRight : hs.Alignment = HorizontalAlignment.Right
            End Select
            Select Case s.VAlign
                Case XlVAlign.xlVAlignTop : hs.VerticalAlignment = VerticalAlignment.Top
                Case XlVAlign.xlVAlignCenter : hs.VerticalAlignment = VerticalAlignment.Center
                Case Else : hs.VerticalAlignment = VerticalAlignment.Bottom
            End Select
            hs.WrapText = s.WrapText
            hs.ShrinkToFit = s.ShrinkToFit
            hs.Indention = CShort(Math.Min(15, Math.Max(0, s.IndentLevel)))
            hs.IsLocked = s.Locked
            If s.InteriorColorIndex >= 1 AndAlso s.InteriorColorIndex <= 56 Then
                hs.FillForegroundColor = CShort(s.InteriorColorIndex + 7)
                hs.FillPattern = FillPattern.SolidForeground
            ElseIf s.InteriorColorIndex = 0 Then
                Dim rgb = s.InteriorColor
                Dim col = hwb.GetCustomPalette().FindSimilarColor(CByte(rgb And 255), CByte((rgb >> 8) And 255), CByte((rgb >> 16) And 255))
                If col IsNot Nothing Then
                    hs.FillForegroundColor = col.Indexed
                    hs.FillPattern = FillPattern.SolidForeground
                End If
            End If
            hs.BorderLeft = BorderOf(s.Borders(0))
            hs.BorderTop = BorderOf(s.Borders(1))
            hs.BorderBottom = BorderOf(s.Borders(2))
            hs.BorderRight = BorderOf(s.Borders(3))
            cache(key) = hs
            Return hs
        End Function
#End Region

    End Module

End Namespace
