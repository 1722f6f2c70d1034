' Stand-in for Excel's QueryTable (Microsoft.Office.Interop.Excel.QueryTable) and the object behind
' Worksheet.QueryTables: the text import ("TEXT;<file>") that reads a delimited text file into the
' cells from the destination on, as Excel's text import does.
Imports System.Reflection

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Worksheet.QueryTables (called late-bound: the add-in declares its own QueryTables
    ''' type).</summary>
    Friend Class QueryTableList
        Private ReadOnly m_sheet As Worksheet

        Public Sub New(ByVal ws As Worksheet)
            m_sheet = ws
        End Sub

        Public Function Add(ByVal Connection As Object, ByVal Destination As Range, Optional ByVal Sql As Object = Nothing) As QueryTable
            ' The Sql argument is ignored, and the new table is not added to any list of the
            ' sheet, unlike Excel, where QueryTables.Add also puts the table into the worksheet's
            ' QueryTables collection.
            Return New QueryTable(CStr(Connection), Destination)
        End Function
    End Class

    Public Class QueryTable
        Private ReadOnly m_connection As String
        Private ReadOnly m_destination As Range

        Friend Sub New(ByVal connection As String, ByVal destination As Range)
            m_connection = connection
            m_destination = destination
        End Sub

        Public Property Name As String
        Public Property FieldNames As Boolean
        Public Property RowNumbers As Boolean
        Public Property FillAdjacentFormulas As Boolean
        Public Property PreserveFormatting As Boolean
        Public Property RefreshOnFileOpen As Boolean
        Public Property RefreshStyle As XlCellInsertionMode
        Public Property SavePassword As Boolean
        Public Property SaveData As Boolean
        Public Property AdjustColumnWidth As Boolean
        Public Property RefreshPeriod As Integer
        Public Property TextFilePromptOnRefresh As Boolean
        Public Property TextFilePlatform As Integer = 2
        Public Property TextFileStartRow As Integer = 1
        Public Property TextFileParseType As XlTextParsingType = XlTextParsingType.xlDelimited
        Public Property TextFileTextQualifier As XlTextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote
        Public Property TextFileConsecutiveDelimiter As Boolean
        Public Property TextFileTabDelimiter As Boolean
        Public Property TextFileSemicolonDelimiter As Boolean
        Public Property TextFileCommaDelimiter As Boolean
        Public Property TextFileSpaceDelimiter As Boolean
        Public Property TextFileColumnDataTypes As Object

        ''' <summary>Reads the file: each line a row, split at the chosen delimiters; column data
        ''' type 1 (General) turns numbers (German form) into numbers, 2 keeps text, 9 skips.</summary>
        Public Function Refresh(Optional ByVal BackgroundQuery As Object = Nothing) As Boolean
            ' Only text-file connections are read here; Excel also takes other connection kinds
            ' such as URL or ODBC. BackgroundQuery is ignored, so Refresh always finishes before
            ' it returns. RefreshStyle and AdjustColumnWidth have no effect here: cells are
            ' overwritten in place and column widths stay as they are.
            If Not m_connection.StartsWith("TEXT;", StringComparison.OrdinalIgnoreCase) Then Throw XlError("Die Verbindung wird nicht unterstützt: " & m_connection)
            Dim file As String = Application.NativePath(m_connection.Substring(5))
            If Not System.IO.File.Exists(file) Then Throw XlError("'" & m_connection.Substring(5) & "' wurde nicht gefunden.")
            ' platform 2 (Windows) reads ANSI, 1 (Macintosh) Mac Roman, 3 (MS-DOS) OEM, 65001 UTF-8
            Dim enc As Text.Encoding
            Select Case TextFilePlatform
                Case 3 : enc = Text.Encoding.GetEncoding(850)
                Case 65001 : enc = Text.Encoding.UTF8
                Case 1 : enc = Text.Encoding.GetEncoding(10000)
                Case Else : enc = Text.Encoding.GetEncoding(1252)
            End Select
            Dim delims As New List(Of Char)
            If TextFileTabDelimiter Then delims.Add(ControlChars.Tab)
            If TextFileSemicolonDelimiter Then delims.Add(";"c)
            If TextFileCommaDelimiter Then delims.Add(","c)
            If TextFileSpaceDelimiter Then delims.Add(" "c)
            Dim types As Array = TryCast(TextFileColumnDataTypes, Array)
            Dim ws = m_destination.Sheet
            Dim row As Integer = m_destination.Row
            Dim lines = System.IO.File.ReadAllLines(file, enc)
            For i As Integer = Math.Max(0, TextFileStartRow - 1) To lines.Length - 1
                Dim fields = If(TextFileParseType = XlTextParsingType.xlDelimited,
                                Range.SplitFields(lines(i), delims, TextFileTextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote, TextFileConsecutiveDelimiter),
                                New List(Of String) From {lines(i)})
                Dim col As Integer = m_destination.Column
                For f As Integer = 0 To fields.Count - 1
                    Dim t As Integer = 1
                    If types IsNot Nothing AndAlso f < types.Length Then t = CInt(types.GetValue(types.GetLowerBound(0) + f))
                    If t = 9 Then Continue For
                    Dim text As String = fields(f)
                    Dim v As Object = Nothing
                    If text.Length > 0 Then
                        Dim d As Double
                        If t <> 2 AndAlso TryParseGerman(text.Trim, d) Then
                            v = d
                        Else
                            v = text
                        End If
                    End If
                    If v IsNot Nothing AndAlso col <= MaxCols AndAlso row <= MaxRows Then
                        Dim cd = ws.GetOrCreate(row, col)
                        cd.Value = v
                        cd.Formula = Nothing
                        If t = 2 Then cd.Style.NumberFormat = "@"
                    End If
                    col += 1
                Next
                row += 1
            Next
            ws.Changed()
            Return True
        End Function
    End Class

End Namespace
