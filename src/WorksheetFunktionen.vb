' Shared helpers for the Excel add-in that read worksheet cells through Excel interop as trimmed
' or raw text, integers, doubles, comments and simple formulas. They also provide string utilities
' for file and folder names, umlaut replacement and file listing. The cell readers catch every
' exception and return an empty string or 0, so callers cannot tell an empty cell from a failed
' read. Coordinate overloads fetch the Range and delegate to a Range overload where one exists, so
' the decimal-separator handling for doubles lives in one place. No state is kept between calls.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel


Public Class WorksheetFunktionen

    ''' <summary>
    ''' Returns the value text trimmed, or an empty string for an empty cell or any interop error.
    ''' </summary>
    Public Shared Function GetCellValueAsString(ByVal sheet As Worksheet _
                                                , ByVal zeile As Integer, ByVal spalte As Integer) As String
        Try
            If Not sheet.Cells.Item(zeile, spalte).Value Is Nothing Then
                Return sheet.Cells.Item(zeile, spalte).Value.ToString.Trim
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same lookup without Trim, for callers that need leading or trailing spaces.
    ''' </summary>
    Public Shared Function GetCellValueAsStringNT(ByVal sheet As Worksheet _
                                                , ByVal zeile As Integer, ByVal spalte As Integer) As String
        Try
            If Not sheet.Cells.Item(zeile, spalte).Value Is Nothing Then
                Return sheet.Cells.Item(zeile, spalte).Value.ToString
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function
    Public Shared Function GetCellValueAsString(ByRef i_cell As Excel.Range) As String
        Try
            If Not i_cell.Value Is Nothing Then
                Return i_cell.Value.ToString.Trim
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' CType rounds a fractional value to the nearest integer with halves to even, so 2.5 gives 2
    ''' and 3.5 gives 4. An empty cell gives 0, and non-numeric text throws inside and returns 0.
    ''' </summary>
    Public Shared Function GetCellValueAsInteger(ByVal sheet As Worksheet _
                                           , ByVal zeile As Integer, ByVal spalte As Integer) As Integer
        Try
            Return CType(CType(sheet.Cells.Item(zeile, spalte), Microsoft.Office.Interop.Excel.Range).Value, Integer)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same conversion and fallback to 0 as the coordinate overload, applied to the given Range.
    ''' </summary>
    Public Shared Function GetCellValueAsInteger(ByVal sheet As Worksheet _
                                           , ByVal i_Cell As Excel.Range) As Integer
        Try
            Return CType(i_Cell.Value, Integer)
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function GetCellValueAsDouble(ByVal sheet As Worksheet _
                                           , ByVal zeile As Integer, ByVal spalte As Integer) As Double
        Try
            Dim rng As Range = CType(sheet.Cells.Item(zeile, spalte), Microsoft.Office.Interop.Excel.Range)
            Return GetCellValueAsDouble(rng)
        Catch
            Return 0
        End Try
    End Function

    Public Shared Function GetCellCommentAsString(ByVal sheet As Worksheet _
                                                , ByVal zeile As Integer, ByVal spalte As Integer) As String
        Try
            Dim rng As Range = CType(sheet.Cells.Item(zeile, spalte), Microsoft.Office.Interop.Excel.Range)
            ' Leading and trailing line feeds are removed before the whitespace trim.
            Return GetCellCommentAsString(rng).Trim(vbLf).Trim
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the comment text, or an empty string when the cell has no comment.
    ''' </summary>
    Public Shared Function GetCellCommentAsString(ByRef i_cell As Excel.Range) As String
        Try
            With i_cell
                If Not .Comment Is Nothing Then
                    Return .Comment.Text.ToString
                Else
                    Return ""
                End If
            End With
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Compares the text of Value2 with Excel's own decimal separator to decide how to parse. Text
    ''' containing a comma or dot when Excel's separator is neither of them falls through to 0, as
    ''' does any non-numeric value.
    ''' </summary>
    Public Shared Function GetCellValueAsDouble(ByRef i_cell As Excel.Range) As Double
        Try
            With i_cell
                Dim strDecimalSeparator As String = .Application.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlDecimalSeparator).ToString
                If IsNumeric(.Value2) Then
                    If .Value2.ToString.Contains(",") AndAlso strDecimalSeparator = "," Then
                        Return CType(.Value2, Double)
                        'Wenn im Excel die deutschen Ländereinstellungen gewählt sind, ist der AddIn-DecimalSeparator immer ".", so dass immer eine
                        'Fehlermeldung angezeigt wurde, obwohl der Wert im Excel das richtige Format (z.B. 12,5) hatte und nichts geändert werden musste
                    ElseIf .Value2.ToString.Contains(".") AndAlso Not .Value2.ToString.Contains(",") AndAlso strDecimalSeparator = "," Then
                        ' "12.5" is read with the dot as decimal separator, whatever the add-in culture.
                        Return Double.Parse(.Value2.ToString, System.Globalization.CultureInfo.InvariantCulture)
                    ' With separator dot, text containing both a dot and a comma also lands here
                    ' and is converted by CType.
                    ElseIf .Value2.ToString.Contains(".") AndAlso strDecimalSeparator = "." Then
                        Return CType(.Value2, Double)
                    ' Example: with separator dot, the text 12,5 becomes 12.5 before the
                    ' conversion.
                    ElseIf .Value2.ToString.Contains(",") AndAlso Not .Value2.ToString.Contains(".") AndAlso strDecimalSeparator = "." Then
                        Return CType(.Value2.ToString.Replace(",", "."), Double)
                    ElseIf Not .Value2.ToString.Contains(".") AndAlso Not .Value2.ToString.Contains(",") Then
                        Return CType(.Value2, Double)
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            End With
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns the formula as a bare arithmetic expression, or an empty string when the cell has
    ''' none.
    ''' </summary>
    Public Shared Function GetCellFormulaAsString(ByRef i_cell As Excel.Range) As String
        Try
            With i_cell
                If Not CBool(.HasFormula) Then
                    Return ""
                Else
                    Dim formel As String = .Formula.ToString
                    ' Any letter, as in a cell reference like A1 or a function name, makes the
                    ' formula count as not arithmetic.
                    If formel Like "*[a-zA-Z]*" Then
                        ' Verweis auf den Basisordner nicht als Formel übernehmen
                        Return ""
                    Else
                        ' Example: =2.5*3^2 becomes 2,5*3**2.
                        formel = formel.Replace("."c, ","c).Replace("^", "**").Trim("="c)     ' Das Punkt-Komma-Problem lösen.
                        Return formel
                    End If
                End If
            End With
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Problematische Zeichen in Ordnernamen werden entsprechend ersetzt:
    ''' ? -> nicht erlaubt; wird durch "_" ersetzt
    ''' \ -> wird durch "_" ersetzt
    ''' / -> kann nicht erstellt werden, wird durch "_" ersetzt
    ''' * -> nicht erlaubt; wird durch "_" ersetzt
    ''' &lt;  -> nicht erlaubt; wird durch "_" ersetzt
    ''' &gt;  -> nicht erlaubt; wird durch "_" ersetzt
    ''' |  -> nicht erlaubt; wird durch "_" ersetzt
    ''' :  -> nicht erlaubt; wird durch "_" ersetzt
    ''' " -> nicht erlaubt; wird durch "_" ersetzt
    ''' </summary>
    Public Shared Function KonvertiereInOrdnername(ByRef i_str As String) As String
        ' vbLf and vbCr are replaced before vbCrLf, so a line-break pair turns into two spaces.
        ' Example: Bau: A/B. becomes Bau_ A_B after the final trim of spaces, commas, dots,
        ' underscores, semicolons and hyphens at both ends.
        Return i_str.Replace("/", "_").Replace("\", "_").Replace("*", "_").Replace("?", "_") _
                    .Replace("<", "_").Replace(">", "_").Replace("|", "_").Replace(":", "_").Replace(Chr(34), "_") _
                    .Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbCrLf, " ").Trim(" "c, ","c, "."c, "_"c, ";"c, "-"c)
    End Function

    ''' <summary>
    ''' The result's dimensions are swapped and element (i, j) moves to (j, i), so a 2×3 array
    ''' becomes 3×2; the loops start at 0, so the input is expected to be zero-based.
    ''' </summary>
    Public Shared Function Transpose(ByVal p_mat(,) As Object) As Object(,)
        ReDim Transpose(p_mat.GetUpperBound(1), p_mat.GetUpperBound(0))
        For iZeile As Integer = 0 To p_mat.GetUpperBound(0)
            For iSpalte As Integer = 0 To p_mat.GetUpperBound(1)
                Transpose.SetValue(p_mat(iZeile, iSpalte), iSpalte, iZeile)
            Next
        Next
    End Function

    ''' <summary>
    ''' Example: C:\Daten\Mappe.xlsx gives Mappe.xlsx.
    ''' </summary>
    Public Shared Function ExtrahiereDateiName(ByVal strFullName As String) As String
        ' Without a backslash or slash, LastIndexOfAny is -1 and the whole string is returned.
        ExtrahiereDateiName = strFullName.Substring(strFullName.LastIndexOfAny({"\"c, "/"c}) + 1, _
                                                    strFullName.Length - strFullName.LastIndexOfAny({"\"c, "/"c}) - 1)
    End Function

    ''' <summary>
    ''' Example: C:/Daten/Mappe.xlsx gives C:\Daten.
    ''' </summary>
    Public Shared Function ExtrahierePfadName(ByVal strFullName As String) As String
        ' Throws ArgumentOutOfRangeException when the path has no backslash or slash. Slashes
        ' become backslashes, so the folder compares equal to a workbook's Path.
        ExtrahierePfadName = strFullName.Substring(0, strFullName.LastIndexOfAny({"\"c, "/"c})).Replace("/", "\")
    End Function
    ''' <summary>
    ''' Returns the extension with its dot, such as .xlsx; a name without a dot makes Substring(-1)
    ''' throw.
    ''' </summary>
    Public Shared Function ExtrahiereDateiEndung(ByVal strFullName As String) As String
        ExtrahiereDateiEndung = strFullName.Substring(strFullName.LastIndexOf("."c))
    End Function

    ''' <summary>
    ''' Drops the text from the last dot on, so a.b.xlsx gives a.b; a name without a dot throws.
    ''' </summary>
    Public Shared Function EntferneDateiEndung(ByVal strName As String) As String
        Return strName.Substring(0, strName.LastIndexOf("."c))
    End Function

    ''' <summary>
    ''' Fills a zero-based array with the trimmed text of each cell, placed by its offset from the
    ''' range's first cell. Each cell is read again by sheet coordinates, so empty or unreadable
    ''' cells become empty strings.
    ''' </summary>
    Public Shared Function GetObjectArrayFromRange(ByRef i_range As Excel.Range) As Object(,)
        Dim matObj(i_range.Rows.Count - 1, i_range.Columns.Count - 1) As Object
        Dim iStartZeile As Integer = CType(i_range.Cells.Item(1, 1), Excel.Range).Row
        Dim iStartSpalte As Integer = CType(i_range.Cells.Item(1, 1), Excel.Range).Column
        For Each cell As Excel.Range In i_range
            matObj(cell.Row - iStartZeile, cell.Column - iStartSpalte) = GetCellValueAsString(i_range.Worksheet, cell.Row, cell.Column)
        Next
        Return matObj
    End Function

    ''' <summary>
    ''' Expands ä, ö, ü, their capitals and ß to two letters each, so the result can be longer than
    ''' the input; ZeileDA11ZA1E.Raum measures the length after this expansion.
    ''' </summary>
    Public Shared Function ErsetzeUmlaute(ByVal i_str As String) As String
        Return i_str.Replace("ü", "ue").Replace("ö", "oe").Replace("ä", "ae").Replace("Ü", "Ue").Replace("Ö", "Oe").Replace("Ä", "Ae").Replace("ß", "ss")
    End Function

    ''' <summary>
    ''' Lists only the top folder and keeps names whose ending matches i_endung case-insensitively,
    ''' so .xlsx also finds Mappe.XLSX.
    ''' </summary>
    Public Shared Function GetFiles(ByVal i_pfad As String, ByVal i_endung As String) As List(Of String)
        GetFiles = New List(Of String)
        For Each strDatei As String In IO.Directory.GetFiles(i_pfad, "*", IO.SearchOption.TopDirectoryOnly)
            If strDatei.ToLower.EndsWith(i_endung.ToLower) Then
                GetFiles.Add(strDatei)
            End If
        Next
    End Function


End Class
