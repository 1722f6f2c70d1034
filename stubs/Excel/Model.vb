' Stand-in for Excel's cell store (Microsoft.Office.Interop.Excel): the cells, formats, errors and
' A1 addresses behind the object model's Range and Worksheet. Internal only.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>Format of one side of a cell.</summary>
    Friend Class BorderData
        Public LineStyle As Integer = XlLineStyle.xlLineStyleNone
        Public Weight As Integer = XlBorderWeight.xlThin
        Public ColorIndex As Integer = Constants.xlAutomatic

        Public Function Clone() As BorderData
            Return DirectCast(MemberwiseClone(), BorderData)
        End Function
    End Class

    ''' <summary>Formats of one cell (or the defaults of a row, a column, a sheet).</summary>
    Friend Class CellStyle
        Public NumberFormat As String = "General"
        Public Bold As Boolean
        Public Italic As Boolean
        Public Subscript As Boolean
        Public Size As Double = 10
        Public FontColorIndex As Integer = 1
        Public FontStyle As String = "Standard"
        Public FontName As String = "Arial"
        Public HAlign As Integer = 1
        Public VAlign As Integer = XlVAlign.xlVAlignBottom
        Public WrapText As Boolean
        Public ShrinkToFit As Boolean
        Public IndentLevel As Integer
        Public Locked As Boolean = True
        Public InteriorColor As Integer = &HFFFFFF
        Public InteriorColorIndex As Integer = -4142
        ' Left, Top, Bottom, Right
        Public Borders As BorderData() = {New BorderData, New BorderData, New BorderData, New BorderData}

        Public Function Clone() As CellStyle
            Dim s As CellStyle = DirectCast(MemberwiseClone(), CellStyle)
            s.Borders = {Borders(0).Clone, Borders(1).Clone, Borders(2).Clone, Borders(3).Clone}
            Return s
        End Function

        Public Shared Function BorderSlot(ByVal idx As Integer) As Integer
            Select Case idx
                Case XlBordersIndex.xlEdgeLeft : Return 0
                Case XlBordersIndex.xlEdgeTop : Return 1
                Case XlBordersIndex.xlEdgeBottom : Return 2
                Case XlBordersIndex.xlEdgeRight : Return 3
            End Select
            Return -1
        End Function
    End Class

    ''' <summary>One cell: a constant or a formula with its last result, its formats, its comment.</summary>
    Friend Class CellData
        Public Value As Object
        Public Formula As String
        Public Cached As Object
        Public CachedGen As Long = -1
        Public Style As CellStyle
        Public Comment As Comment

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Value Is Nothing AndAlso Formula Is Nothing
            End Get
        End Property

        ''' <summary>A copy of contents and formats; the comment is not carried along.</summary>
        Public Function CloneContent() As CellData
            Dim c As New CellData
            c.Value = Value
            c.Formula = Formula
            c.Cached = Cached
            c.CachedGen = CachedGen
            c.Style = Style.Clone
            Return c
        End Function
    End Class

    ''' <summary>An Excel error value (#DIV/0! ...). Value answers it as Excel's Int32 error code.</summary>
    Friend Class ErrorValue
        Public ReadOnly Text As String
        Public ReadOnly Code As Integer

        Private Sub New(ByVal t As String, ByVal c As Integer)
            Text = t
            Code = c
        End Sub

        Public Shared ReadOnly Null As New ErrorValue("#NULL!", -2146826288)
        Public Shared ReadOnly Div0 As New ErrorValue("#DIV/0!", -2146826281)
        Public Shared ReadOnly Value As New ErrorValue("#VALUE!", -2146826273)
        Public Shared ReadOnly Ref As New ErrorValue("#REF!", -2146826265)
        Public Shared ReadOnly Name As New ErrorValue("#NAME?", -2146826259)
        Public Shared ReadOnly Num As New ErrorValue("#NUM!", -2146826252)
        Public Shared ReadOnly NA As New ErrorValue("#N/A", -2146826246)

        Public Shared Function FromText(ByVal t As String) As ErrorValue
            For Each e In {Null, Div0, Value, Ref, Name, Num, NA}
                If String.Equals(e.Text, t, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>A rectangle of cells, 1-based and inclusive.</summary>
    Friend Structure Area
        Public R1 As Integer
        Public C1 As Integer
        Public R2 As Integer
        Public C2 As Integer

        Public Sub New(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Me.R1 = Math.Min(r1, r2)
            Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2)
            Me.C2 = Math.Max(c1, c2)
        End Sub

        Public ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Public ReadOnly Property Cols As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Public Function Contains(ByVal r As Integer, ByVal c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function

        Public Function Intersects(ByVal a As Area) As Boolean
            Return Not (a.R2 < R1 OrElse a.R1 > R2 OrElse a.C2 < C1 OrElse a.C1 > C2)
        End Function
    End Structure

    ''' <summary>A1 addresses, errors and number parsing shared by the stand-in.</summary>
    Friend Module XlUtil
        ''' <summary>
        ''' ParseArea rejects any address past row 65536 or column IV. Excel accepts rows up to
        ''' 1,048,576 and columns up to XFD in .xlsx workbooks.
        ''' </summary>
        Public Const MaxRows As Integer = 65536
        Public Const MaxCols As Integer = 256
        ''' <summary>
        ''' All parsing and display below use this fixed de-DE culture, whatever the machine's
        ''' regional settings, whereas Excel follows the system or application separators.
        ''' </summary>
        Public ReadOnly German As CultureInfo = New CultureInfo("de-DE")

        Public Function ColName(ByVal c As Integer) As String
            Dim s As String = ""
            While c > 0
                Dim m As Integer = (c - 1) Mod 26
                s = ChrW(65 + m) & s
                c = (c - 1) \ 26
            End While
            Return s
        End Function

        Public Function ColNumber(ByVal s As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In s.ToUpperInvariant
                If ch < "A"c OrElse ch > "Z"c Then Return 0
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        ''' <summary>The error Excel's automation answers on a failing call (0x800A03EC).</summary>
        Public Function XlError(ByVal message As String) As Exception
            Return New COMException(message, &H800A03EC)
        End Function

        ''' <summary>Parses one area: "A1", "$A$1:B2", "A:C", "3:5". Nothing when not an address.</summary>
        Public Function ParseArea(ByVal s As String) As Area?
            s = s.Replace("$", "").Trim
            If s.Length = 0 Then Return Nothing
            Dim parts() As String = s.Split(":"c)
            If parts.Length > 2 Then Return Nothing
            Dim a As Integer() = ParseCellPart(parts(0))
            If a Is Nothing Then Return Nothing
            Dim b As Integer() = If(parts.Length = 2, ParseCellPart(parts(1)), a)
            If b Is Nothing Then Return Nothing
            ' a whole column (row 0) or whole row (col 0) on both ends
            If (a(0) = 0) <> (b(0) = 0) OrElse (a(1) = 0) <> (b(1) = 0) Then Return Nothing
            If parts.Length = 1 AndAlso (a(0) = 0 OrElse a(1) = 0) Then Return Nothing
            Dim r1 As Integer = If(a(0) = 0, 1, a(0)), r2 As Integer = If(b(0) = 0, MaxRows, b(0))
            Dim c1 As Integer = If(a(1) = 0, 1, a(1)), c2 As Integer = If(b(1) = 0, MaxCols, b(1))
            Return New Area(r1, c1, r2, c2)
        End Function

        ''' <summary>"B12" → {12, 2}; "B" → {0, 2}; "12" → {12, 0}; Nothing when malformed.</summary>
        Private Function ParseCellPart(ByVal s As String) As Integer()
            Dim i As Integer = 0
            While i < s.Length AndAlso Char.IsLetter(s(i))
                i += 1
            End While
            Dim letters As String = s.Substring(0, i)
            Dim digits As String = s.Substring(i)
            If letters.Length > 3 Then Return Nothing
            Dim col As Integer = 0
            If letters.Length > 0 Then
                col = ColNumber(letters)
                If col < 1 OrElse col > MaxCols Then Return Nothing
            End If
            Dim row As Integer = 0
            If digits.Length > 0 Then
                For Each ch In digits
                    If Not Char.IsDigit(ch) Then Return Nothing
                Next
                If digits.Length > 7 Then Return Nothing
                row = Integer.Parse(digits, CultureInfo.InvariantCulture)
                If row < 1 OrElse row > MaxRows Then Return Nothing
            End If
            If letters.Length = 0 AndAlso digits.Length = 0 Then Return Nothing
            Return {row, col}
        End Function

        ''' <summary>Number as German Excel takes it from typed text: "12", "-1,5", "1.234,5", "2E3".</summary>
        Public Function TryParseGerman(ByVal s As String, ByRef d As Double) As Boolean
            Dim t As String = s.Trim
            If t.Length = 0 Then Return False
            ' Only plain and percentage numbers pass here. Text such as "1.1.2020" or "12:30"
            ' stays text, whereas Excel turns typed dates and times into serial numbers.
            If Not Text.RegularExpressions.Regex.IsMatch(t, "^[+-]?(\d+|\d{1,3}(\.\d{3})+)?(,\d*)?([eE][+-]?\d+)?%?$") Then Return False
            If Not t.Any(Function(ch) Char.IsDigit(ch)) Then Return False
            Dim pct As Boolean = t.EndsWith("%")
            If pct Then t = t.Substring(0, t.Length - 1)
            If Not Double.TryParse(t, NumberStyles.Float Or NumberStyles.AllowThousands, German, d) Then Return False
            If pct Then d /= 100
            Return True
        End Function

        ''' <summary>Number in the English form of a formula or of Formula = "1.5".</summary>
        Public Function TryParseInvariant(ByVal s As String, ByRef d As Double) As Boolean
            Dim t As String = s.Trim
            If Not Text.RegularExpressions.Regex.IsMatch(t, "^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?$") Then Return False
            Return Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d)
        End Function

        ''' <summary>A value handed in by the add-in, as the cell keeps it.</summary>
        Public Function Normalize(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse TypeOf v Is System.Reflection.Missing Then Return Nothing
            If TypeOf v Is Double OrElse TypeOf v Is String OrElse TypeOf v Is Boolean OrElse TypeOf v Is ErrorValue Then
                If TypeOf v Is String AndAlso CStr(v).Length = 0 Then Return Nothing
                Return v
            End If
            If TypeOf v Is Date Then Return DirectCast(v, Date).ToOADate
            If TypeOf v Is Char Then Return CStr(v)
            If TypeOf v Is [Enum] Then Return CDbl(Convert.ToInt64(v))
            If TypeOf v Is IConvertible Then
                Select Case Type.GetTypeCode(v.GetType)
                    Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                         TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Decimal
                        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                End Select
            End If
            Return v.ToString
        End Function

        ''' <summary>A stored value as Value answers it (errors as Excel's Int32 codes).</summary>
        Public Function Outward(ByVal v As Object) As Object
            If TypeOf v Is ErrorValue Then Return DirectCast(v, ErrorValue).Code
            Return v
        End Function

        Public Function IsDateFormat(ByVal fmt As String) As Boolean
            If fmt Is Nothing Then Return False
            Dim f As String = Text.RegularExpressions.Regex.Replace(fmt, """[^""]*""|\[[^\]]*\]", "").ToLowerInvariant
            If f = "general" OrElse f = "standard" OrElse f = "@" Then Return False
            Return f.Contains("yy") OrElse f.Contains("jj") OrElse (f.Contains("d") AndAlso f.Contains("m")) OrElse (f.Contains("t") AndAlso f.Contains("m"))
        End Function

        ''' <summary>The text Excel shows for a value under a number format (German display).</summary>
        Public Function FormatValue(ByVal v As Object, ByVal fmt As String) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is ErrorValue Then Return v.ToString
            If TypeOf v Is Boolean Then Return If(CBool(v), "WAHR", "FALSCH")
            If TypeOf v Is String Then
                If fmt = ";;;" Then Return ""
                Return CStr(v)
            End If
            Dim d As Double = CDbl(v)
            If fmt Is Nothing OrElse fmt = "" OrElse fmt.Equals("General", StringComparison.OrdinalIgnoreCase) OrElse fmt.Equals("Standard", StringComparison.OrdinalIgnoreCase) OrElse fmt = "@" Then
                Return GeneralText(d)
            End If
            If fmt = ";;;" Then Return ""
            If IsDateFormat(fmt) Then
                Try
                    Dim f As String = Text.RegularExpressions.Regex.Replace(fmt, "\[[^\]]*\]|\\|;.*$", "")
                    f = f.Replace("J", "y").Replace("j", "y").Replace("T", "d").Replace("t", "d").Replace("Y", "y").Replace("D", "d")
                    ' m is the month unless it follows hours or precedes seconds
                    f = Text.RegularExpressions.Regex.Replace(f, "(?<![hH][^dy]?)m+(?![^dy]?s)", Function(m) New String("M"c, m.Length))
                    f = f.Replace("h", "H")
                    ' Date.FromOADate counts serial 1 as 31.12.1899 and has no 29.02.1900. So
                    ' serials below 61 show one day earlier than in Excel. Negative serials also
                    ' give dates here, where Excel shows # signs.
                    Return Date.FromOADate(d).ToString(f, German)
                Catch
                    Return GeneralText(d)
                End Try
            End If
            Try
                Dim f As String = Text.RegularExpressions.Regex.Replace(fmt, "\[[^\]]*\]", "").Replace("_-", "").Replace("_(", "").Replace("_)", "").Replace("\", "")
                Return d.ToString(f, German)
            Catch
                Return GeneralText(d)
            End Try
        End Function

        ''' <summary>
        ''' Column width is ignored. Excel's displayed text turns into # signs or loses digits when
        ''' the column is too narrow, while this always answers the full rounded text.
        ''' </summary>
        Public Function GeneralText(ByVal d As Double) As String
            If d = 0 Then Return "0"
            Dim a As Double = Math.Abs(d)
            If a >= 100000000000.0 OrElse a < 0.000000001 Then Return d.ToString("0.#####E+00", German)
            Dim s As String = Math.Round(d, Math.Max(0, 10 - CInt(Math.Floor(Math.Log10(a))) - 1)).ToString("0.##########", German)
            Return s
        End Function
    End Module

End Namespace
