' Stand-in for Excel's formula engine (Microsoft.Office.Interop.Excel): parses the English (A1)
' form of a formula, evaluates it, and moves its references when cells are copied, inserted or
' deleted and when a sheet is renamed. Internal only.
Imports System.Globalization
Imports System.Text

Namespace Microsoft.Office.Interop.Excel

    Friend Enum TokKind
        Num
        Str
        Bool
        Err
        Ref
        Func
        Name
        Op
        LParen
        RParen
        Comma
    End Enum

    Friend Class Token
        Public Kind As TokKind
        Public Text As String
        Public Pos As Integer
        Public Len As Integer
        Public Num As Double
        ' references
        Public Sheet As String
        Public R1, C1, R2, C2 As Integer
        Public AbsR1, AbsC1, AbsR2, AbsC2 As Boolean
        Public IsRange As Boolean
        Public WholeCols As Boolean
        Public WholeRows As Boolean

        Public Function Clone() As Token
            Return DirectCast(MemberwiseClone(), Token)
        End Function
    End Class

    ''' <summary>A reference as a formula value: a sheet and an area of it.</summary>
    Friend Class RangeRef
        Public Sheet As Worksheet
        Public Area As Area
        Public Sub New(ByVal ws As Worksheet, ByVal a As Area)
            Sheet = ws
            Area = a
        End Sub
    End Class

    Friend MustInherit Class Node
    End Class

    Friend Class ConstNode
        Inherits Node
        Public Value As Object
    End Class

    Friend Class RefNode
        Inherits Node
        Public Tok As Token
    End Class

    Friend Class FuncNode
        Inherits Node
        Public Name As String
        Public Args As New List(Of Node)
    End Class

    Friend Class OpNode
        Inherits Node
        Public Op As String
        Public Left As Node
        Public Right As Node ' Nothing for unary minus/plus and percent
    End Class

    Friend Class EvalContext
        Public Sheet As Worksheet
        Public Row As Integer
        Public Col As Integer
        Public ArrayMode As Boolean
    End Class

    Friend Module FormulaEngine

        Private ReadOnly ErrorTexts As String() = {"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}
        Private ReadOnly Parsed As New Dictionary(Of String, Node)
        Private ReadOnly TokenCache As New Dictionary(Of String, List(Of Token))

        ''' <summary>Incremented on every change of a cell anywhere; formula results of an older
        ''' generation are computed again (automatic calculation).</summary>
        Public Generation As Long = 1

        Public Sub Touch()
            Generation += 1
        End Sub

#Region "Tokens"
        Public Function Tokenize(ByVal f As String) As List(Of Token)
            Dim toks As New List(Of Token)
            Dim i As Integer = 0
            While i < f.Length
                Dim ch As Char = f(i)
                ' Whitespace is dropped wherever it stands. A space between two references, which
                ' Excel reads as the intersection operator (as in =SUM(A1:B5 B2:C3)), therefore
                ' leaves two Ref tokens in a row, and the parser throws on the rest.
                If Char.IsWhiteSpace(ch) Then
                    i += 1
                    Continue While
                End If
                Dim t As New Token With {.Pos = i}
                If ch = """"c Then
                    Dim sb As New StringBuilder
                    Dim j As Integer = i + 1
                    Dim closed As Boolean = False
                    While j < f.Length
                        If f(j) = """"c Then
                            If j + 1 < f.Length AndAlso f(j + 1) = """"c Then
                                sb.Append(""""c)
                                j += 2
                                Continue While
                            End If
                            closed = True
                            Exit While
                        End If
                        sb.Append(f(j))
                        j += 1
                    End While
                    If Not closed Then Throw New FormatException("string")
                    t.Kind = TokKind.Str
                    t.Text = sb.ToString
                    t.Len = j + 1 - i
                ElseIf Char.IsDigit(ch) OrElse (ch = "."c AndAlso i + 1 < f.Length AndAlso Char.IsDigit(f(i + 1))) Then
                    ' a number, or a row range like 3:5
                    Dim m = RegularExpressions.Regex.Match(f.Substring(i), "^\$?\d+:\$?\d+")
                    If m.Success Then
                        ParseRefToken(m.Value, t, Nothing)
                        t.Len = m.Length
                    Else
                        m = RegularExpressions.Regex.Match(f.Substring(i), "^(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?")
                        t.Kind = TokKind.Num
                        t.Num = Double.Parse(m.Value, NumberStyles.Float, CultureInfo.InvariantCulture)
                        t.Text = m.Value
                        t.Len = m.Length
                    End If
                ElseIf ch = "#"c Then
                    Dim found As String = Nothing
                    For Each e In ErrorTexts
                        If String.Compare(f, i, e, 0, e.Length, StringComparison.OrdinalIgnoreCase) = 0 Then found = e
                    Next
                    If found Is Nothing Then Throw New FormatException("#")
                    t.Kind = TokKind.Err
                    t.Text = found
                    t.Len = found.Length
                    ' #REF!A1 as Excel writes a reference to a deleted sheet
                ElseIf ch = "'"c Then
                    Dim j As Integer = i + 1
                    Dim sb As New StringBuilder
                    While j < f.Length
                        If f(j) = "'"c Then
                            If j + 1 < f.Length AndAlso f(j + 1) = "'"c Then
                                sb.Append("'"c)
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        sb.Append(f(j))
                        j += 1
                    End While
                    If j >= f.Length OrElse j + 1 >= f.Length OrElse f(j + 1) <> "!"c Then Throw New FormatException("sheet")
                    Dim m = RegularExpressions.Regex.Match(f.Substring(j + 2), "^(\$?[A-Za-z]{1,3}\$?\d+(:\$?[A-Za-z]{1,3}\$?\d+)?|\$?[A-Za-z]{1,3}:\$?[A-Za-z]{1,3}|\$?\d+:\$?\d+)")
                    If Not m.Success Then Throw New FormatException("ref")
                    ParseRefToken(m.Value, t, sb.ToString)
                    t.Len = j + 2 + m.Length - i
                ElseIf Char.IsLetter(ch) OrElse ch = "$"c OrElse ch = "_"c Then
                    Dim m = RegularExpressions.Regex.Match(f.Substring(i), "^[A-Za-z0-9_.$\u00C0-\u017F]+")
                    Dim word As String = m.Value
                    Dim after As Integer = i + word.Length
                    If after < f.Length AndAlso f(after) = "!"c Then
                        Dim mr = RegularExpressions.Regex.Match(f.Substring(after + 1), "^(\$?[A-Za-z]{1,3}\$?\d+(:\$?[A-Za-z]{1,3}\$?\d+)?|\$?[A-Za-z]{1,3}:\$?[A-Za-z]{1,3}|\$?\d+:\$?\d+)")
                        If Not mr.Success Then Throw New FormatException("ref")
                        ParseRefToken(mr.Value, t, word)
                        t.Len = after + 1 + mr.Length - i
                    Else
                        Dim k As Integer = after
                        While k < f.Length AndAlso f(k) = " "c
                            k += 1
                        End While
                        Dim mr = RegularExpressions.Regex.Match(f.Substring(i), "^(\$?[A-Za-z]{1,3}\$?\d+(:\$?[A-Za-z]{1,3}\$?\d+)?|\$?[A-Za-z]{1,3}:\$?[A-Za-z]{1,3})(?![A-Za-z0-9_(.!])")
                        If k < f.Length AndAlso f(k) = "("c AndAlso Not word.Contains("$") Then
                            t.Kind = TokKind.Func
                            t.Text = word.ToUpperInvariant
                            t.Len = word.Length
                        ElseIf mr.Success AndAlso ParseRefToken(mr.Value, t, Nothing) Then
                            t.Len = mr.Length
                        ElseIf word.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse word.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then
                            t.Kind = TokKind.Bool
                            t.Text = word.ToUpperInvariant
                            t.Len = word.Length
                        Else
                            t.Kind = TokKind.Name
                            t.Text = word
                            t.Len = word.Length
                        End If
                    End If
                ElseIf ch = "("c Then
                    t.Kind = TokKind.LParen : t.Text = "(" : t.Len = 1
                ElseIf ch = ")"c Then
                    t.Kind = TokKind.RParen : t.Text = ")" : t.Len = 1
                ElseIf ch = ","c Then
                    t.Kind = TokKind.Comma : t.Text = "," : t.Len = 1
                ElseIf "+-*/^&%".IndexOf(ch) >= 0 Then
                    t.Kind = TokKind.Op : t.Text = ch : t.Len = 1
                ElseIf ch = "="c OrElse ch = "<"c OrElse ch = ">"c Then
                    Dim two As String = If(i + 1 < f.Length, f.Substring(i, 2), "")
                    t.Kind = TokKind.Op
                    If two = "<=" OrElse two = ">=" OrElse two = "<>" Then
                        t.Text = two
                    Else
                        t.Text = ch
                    End If
                    t.Len = t.Text.Length
                Else
                    ' Any other character throws, so the braces of an array constant such as
                    ' {1,2,3}, which Excel accepts, make the formula malformed here.
                    Throw New FormatException("char " & ch)
                End If
                toks.Add(t)
                i += t.Len
            End While
            Return toks
        End Function

        Private Function ParseRefToken(ByVal s As String, ByVal t As Token, ByVal sheet As String) As Boolean
            t.Kind = TokKind.Ref
            t.Sheet = sheet
            Dim parts() As String = s.Split(":"c)
            Dim a = ParseRefPart(parts(0))
            Dim b = If(parts.Length > 1, ParseRefPart(parts(1)), a)
            If a Is Nothing OrElse b Is Nothing Then Return False
            t.IsRange = parts.Length > 1
            t.R1 = a.Item1 : t.C1 = a.Item2 : t.AbsR1 = a.Item3 : t.AbsC1 = a.Item4
            t.R2 = b.Item1 : t.C2 = b.Item2 : t.AbsR2 = b.Item3 : t.AbsC2 = b.Item4
            t.WholeCols = t.R1 = 0
            t.WholeRows = t.C1 = 0
            If t.WholeCols Then t.R1 = 1 : t.R2 = MaxRows
            If t.WholeRows Then t.C1 = 1 : t.C2 = MaxCols
            If t.R1 > MaxRows OrElse t.R2 > MaxRows OrElse t.C1 > MaxCols OrElse t.C2 > MaxCols Then Return False
            Return True
        End Function

        Private Function ParseRefPart(ByVal s As String) As Tuple(Of Integer, Integer, Boolean, Boolean)
            Dim m = RegularExpressions.Regex.Match(s, "^(\$?)([A-Za-z]{0,3})(\$?)(\d*)$")
            If Not m.Success Then Return Nothing
            Dim col As Integer = If(m.Groups(2).Value = "", 0, ColNumber(m.Groups(2).Value))
            Dim row As Integer = If(m.Groups(4).Value = "", 0, CInt(Math.Min(Long.Parse(m.Groups(4).Value, CultureInfo.InvariantCulture), Integer.MaxValue)))
            If col = 0 AndAlso row = 0 Then Return Nothing
            If m.Groups(2).Value = "" Then
                Return Tuple.Create(row, 0, m.Groups(1).Value = "$", False)
            End If
            Return Tuple.Create(row, col, m.Groups(3).Value = "$", m.Groups(1).Value = "$")
        End Function

        Public Function RenderRef(ByVal t As Token) As String
            Dim sb As New StringBuilder
            If t.Sheet IsNot Nothing Then sb.Append(QuoteSheet(t.Sheet)).Append("!"c)
            If t.WholeCols Then
                sb.Append(If(t.AbsC1, "$", "")).Append(ColName(t.C1)).Append(":"c).Append(If(t.AbsC2, "$", "")).Append(ColName(t.C2))
            ElseIf t.WholeRows Then
                sb.Append(If(t.AbsR1, "$", "")).Append(t.R1).Append(":"c).Append(If(t.AbsR2, "$", "")).Append(t.R2)
            Else
                sb.Append(If(t.AbsC1, "$", "")).Append(ColName(t.C1)).Append(If(t.AbsR1, "$", "")).Append(t.R1)
                If t.IsRange Then
                    sb.Append(":"c).Append(If(t.AbsC2, "$", "")).Append(ColName(t.C2)).Append(If(t.AbsR2, "$", "")).Append(t.R2)
                End If
            End If
            Return sb.ToString
        End Function

        Public Function QuoteSheet(ByVal name As String) As String
            If RegularExpressions.Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_.]*$") AndAlso Not RegularExpressions.Regex.IsMatch(name, "^[A-Za-z]{1,3}\d+$") Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        ''' <summary>Rebuilds a formula ("=..."), passing each reference through map; map answers the
        ''' changed token, or Nothing for a reference that is gone (#REF!).</summary>
        Public Function Rewrite(ByVal formula As String, ByVal map As Func(Of Token, Token)) As String
            Dim body As String = formula.Substring(1)
            Dim toks As List(Of Token) = Nothing
            SyncLock TokenCache
                TokenCache.TryGetValue(body, toks)
            End SyncLock
            If toks Is Nothing Then
                Try
                    toks = Tokenize(body)
                Catch
                    Return formula
                End Try
                SyncLock TokenCache
                    If TokenCache.Count > 20000 Then TokenCache.Clear()
                    TokenCache(body) = toks
                End SyncLock
            End If
            If map IsNot Nothing AndAlso Not toks.Any(Function(t) t.Kind = TokKind.Ref) Then Return formula
            Dim sb As New StringBuilder("=")
            Dim pos As Integer = 0
            For Each t In toks
                sb.Append(body, pos, t.Pos - pos)
                Select Case t.Kind
                    Case TokKind.Ref
                        Dim n As Token = If(map Is Nothing, t, map(t.Clone))
                        If n Is Nothing Then
                            sb.Append(If(t.Sheet IsNot Nothing, QuoteSheet(t.Sheet) & "!", "")).Append("#REF!")
                        Else
                            sb.Append(RenderRef(n))
                        End If
                    Case TokKind.Func, TokKind.Bool
                        sb.Append(t.Text)
                    Case Else
                        sb.Append(body, t.Pos, t.Len)
                End Select
                pos = t.Pos + t.Len
            Next
            sb.Append(body.Substring(pos))
            Return sb.ToString
        End Function

        ''' <summary>Checks a formula and answers it in Excel's stored form (upper-case names and
        ''' references; parentheses left open at the end are closed, as Excel closes them). Throws
        ''' the automation error on a malformed formula.</summary>
        Public Function NormalizeFormula(ByVal formula As String) As String
            Try
                If formula.StartsWith("=") Then
                    Dim toks As List(Of Token) = Tokenize(formula.Substring(1))
                    Dim offen As Integer = toks.Where(Function(t) t.Kind = TokKind.LParen).Count - toks.Where(Function(t) t.Kind = TokKind.RParen).Count
                    If offen > 0 Then formula &= New String(")"c, offen)
                End If
                GetTree(formula)
            Catch ex As FormatException
                Throw XlError("Die Formel enthält einen Fehler: " & formula)
            End Try
            Return Rewrite(formula, Nothing)
        End Function

        ''' <summary>The formula as it reads in a cell dr rows and dc columns further (relative
        ''' references move, absolute ones stay).</summary>
        Public Function Offset(ByVal formula As String, ByVal dr As Integer, ByVal dc As Integer) As String
            If dr = 0 AndAlso dc = 0 Then Return formula
            Return Rewrite(formula, Function(t)
                                        If Not t.WholeRows Then
                                            If Not t.AbsC1 Then t.C1 += dc
                                            If Not t.AbsC2 Then t.C2 += dc
                                        End If
                                        If Not t.WholeCols Then
                                            If Not t.AbsR1 Then t.R1 += dr
                                            If Not t.AbsR2 Then t.R2 += dr
                                        End If
                                        If t.R1 < 1 OrElse t.C1 < 1 OrElse t.R2 > MaxRows OrElse t.C2 > MaxCols OrElse t.R2 < 1 OrElse t.C2 < 1 Then Return Nothing
                                        Return t
                                    End Function)
        End Function

        Public Function RenameSheet(ByVal formula As String, ByVal oldName As String, ByVal newName As String) As String
            Return Rewrite(formula, Function(t)
                                        If t.Sheet IsNot Nothing AndAlso String.Equals(t.Sheet, oldName, StringComparison.OrdinalIgnoreCase) Then t.Sheet = newName
                                        Return t
                                    End Function)
        End Function

        ''' <summary>Moves references into a sheet when its rows (byRows) or columns shift: from
        ''' index 'from' on by delta (negative: -delta rows/columns from 'from' are gone), for the
        ''' span lo..hi of the other dimension. onTarget tells whether a reference points at the
        ''' sheet that shifts.</summary>
        Public Function Shift(ByVal formula As String, ByVal onTarget As Func(Of Token, Boolean), ByVal byRows As Boolean,
                              ByVal from As Integer, ByVal delta As Integer, ByVal lo As Integer, ByVal hi As Integer) As String
            Return Rewrite(formula, Function(t)
                                        If Not onTarget(t) Then Return t
                                        Dim a1, a2, b1, b2 As Integer
                                        If byRows Then
                                            If t.WholeRows = False AndAlso t.WholeCols Then Return t
                                            a1 = t.R1 : a2 = t.R2 : b1 = t.C1 : b2 = t.C2
                                        Else
                                            If t.WholeCols = False AndAlso t.WholeRows Then Return t
                                            a1 = t.C1 : a2 = t.C2 : b1 = t.R1 : b2 = t.R2
                                        End If
                                        If b1 < lo OrElse b2 > hi Then Return t
                                        If delta > 0 Then
                                            If a1 >= from Then a1 += delta
                                            If a2 >= from Then a2 += delta
                                        Else
                                            Dim gone2 As Integer = from - delta - 1
                                            If a1 >= from AndAlso a2 <= gone2 Then Return Nothing
                                            If a1 > gone2 Then
                                                a1 += delta
                                            ElseIf a1 >= from Then
                                                a1 = from
                                            End If
                                            If a2 > gone2 Then
                                                a2 += delta
                                            ElseIf a2 >= from Then
                                                a2 = from - 1
                                            End If
                                        End If
                                        If byRows Then
                                            t.R1 = a1 : t.R2 = a2
                                        Else
                                            t.C1 = a1 : t.C2 = a2
                                        End If
                                        If t.R2 > MaxRows OrElse t.C2 > MaxCols Then Return Nothing
                                        Return t
                                    End Function)
        End Function

        ''' <summary>A formula as German Excel takes it typed in (decimal comma, ";" between
        ''' arguments, German function names) in the English form.</summary>
        Public Function FromGerman(ByVal formula As String) As String
            Return Translate(formula, False)
        End Function

        ''' <summary>A formula in the English form as German Excel shows it for editing
        ''' (FormulaLocal).</summary>
        Public Function ToGerman(ByVal formula As String) As String
            Return Translate(formula, True)
        End Function

        Private Function Translate(ByVal formula As String, ByVal toGerman As Boolean) As String
            ' Only the words in this table are translated, in either direction; any other function
            ' keeps its name exactly as typed, while German Excel translates every built-in
            ' function name.
            Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"SUMME", "SUM"}, {"SUMMENPRODUKT", "SUMPRODUCT"}, {"RUNDEN", "ROUND"}, {"AUFRUNDEN", "ROUNDUP"},
                {"ABRUNDEN", "ROUNDDOWN"}, {"WENN", "IF"}, {"MITTELWERT", "AVERAGE"}, {"ANZAHL", "COUNT"},
                {"ANZAHL2", "COUNTA"}, {"WURZEL", "SQRT"}, {"GANZZAHL", "INT"}, {"UND", "AND"}, {"ODER", "OR"},
                {"NICHT", "NOT"}, {"WAHR", "TRUE"}, {"FALSCH", "FALSE"}, {"POTENZ", "POWER"}}
            If toGerman Then names = names.ToDictionary(Function(p) p.Value, Function(p) p.Key, StringComparer.OrdinalIgnoreCase)
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Dim s As String = formula
            While i < s.Length
                Dim ch As Char = s(i)
                If ch = """"c Then
                    Dim j As Integer = s.IndexOf(""""c, i + 1)
                    While j >= 0 AndAlso j + 1 < s.Length AndAlso s(j + 1) = """"c
                        j = s.IndexOf(""""c, j + 2)
                    End While
                    If j < 0 Then j = s.Length - 1
                    sb.Append(s, i, j - i + 1)
                    i = j + 1
                ElseIf ch = "'"c Then
                    Dim j As Integer = s.IndexOf("'"c, i + 1)
                    If j < 0 Then j = s.Length - 1
                    sb.Append(s, i, j - i + 1)
                    i = j + 1
                ElseIf ch = If(toGerman, ","c, ";"c) Then
                    sb.Append(If(toGerman, ";"c, ","c))
                    i += 1
                ElseIf ch = If(toGerman, "."c, ","c) Then
                    sb.Append(If(toGerman, ","c, "."c))
                    i += 1
                ElseIf Char.IsLetter(ch) Then
                    Dim m = RegularExpressions.Regex.Match(s.Substring(i), "^[A-Za-z0-9_\u00C0-\u017F]+")
                    Dim w As String = m.Value
                    Dim en As String = Nothing
                    If names.TryGetValue(w, en) Then
                        sb.Append(en)
                    Else
                        sb.Append(w)
                    End If
                    i += w.Length
                Else
                    sb.Append(ch)
                    i += 1
                End If
            End While
            Return sb.ToString
        End Function
#End Region

#Region "Parser"
        Public Function GetTree(ByVal formula As String) As Node
            Dim n As Node = Nothing
            SyncLock Parsed
                If Parsed.TryGetValue(formula, n) Then Return n
            End SyncLock
            If Not formula.StartsWith("=") Then Throw New FormatException("=")
            Dim p As New Parser(Tokenize(formula.Substring(1)))
            n = p.ParseAll
            SyncLock Parsed
                Parsed(formula) = n
            End SyncLock
            Return n
        End Function

        Private Class Parser
            Private ReadOnly m_t As List(Of Token)
            Private m_i As Integer

            Public Sub New(ByVal t As List(Of Token))
                m_t = t
            End Sub

            Private Function Peek() As Token
                Return If(m_i < m_t.Count, m_t(m_i), Nothing)
            End Function

            Private Function IsOp(ByVal ParamArray ops() As String) As Boolean
                Dim t = Peek()
                Return t IsNot Nothing AndAlso t.Kind = TokKind.Op AndAlso ops.Contains(t.Text)
            End Function

            Public Function ParseAll() As Node
                If m_t.Count = 0 Then Throw New FormatException("empty")
                Dim n = Comparison()
                If m_i <> m_t.Count Then Throw New FormatException("rest")
                Return n
            End Function

            Private Function Comparison() As Node
                Dim l = Concat()
                While IsOp("=", "<>", "<", ">", "<=", ">=")
                    Dim op = m_t(m_i).Text
                    m_i += 1
                    l = New OpNode With {.Op = op, .Left = l, .Right = Concat()}
                End While
                Return l
            End Function

            Private Function Concat() As Node
                Dim l = Additive()
                While IsOp("&")
                    m_i += 1
                    l = New OpNode With {.Op = "&", .Left = l, .Right = Additive()}
                End While
                Return l
            End Function

            Private Function Additive() As Node
                Dim l = Term()
                While IsOp("+", "-")
                    Dim op = m_t(m_i).Text
                    m_i += 1
                    l = New OpNode With {.Op = op, .Left = l, .Right = Term()}
                End While
                Return l
            End Function

            Private Function Term() As Node
                Dim l = Power()
                While IsOp("*", "/")
                    Dim op = m_t(m_i).Text
                    m_i += 1
                    l = New OpNode With {.Op = op, .Left = l, .Right = Power()}
                End While
                Return l
            End Function

            Private Function Power() As Node
                Dim l = Unary()
                While IsOp("^")
                    m_i += 1
                    l = New OpNode With {.Op = "^", .Left = l, .Right = Unary()}
                End While
                Return l
            End Function

            Private Function Unary() As Node
                If IsOp("-", "+") Then
                    Dim op = m_t(m_i).Text
                    m_i += 1
                    Return New OpNode With {.Op = "u" & op, .Left = Unary()}
                End If
                Dim n = Primary()
                While IsOp("%")
                    m_i += 1
                    n = New OpNode With {.Op = "%", .Left = n}
                End While
                Return n
            End Function

            Private Function Primary() As Node
                Dim t = Peek()
                If t Is Nothing Then Throw New FormatException("end")
                m_i += 1
                Select Case t.Kind
                    Case TokKind.Num : Return New ConstNode With {.Value = t.Num}
                    Case TokKind.Str : Return New ConstNode With {.Value = t.Text}
                    Case TokKind.Bool : Return New ConstNode With {.Value = (t.Text = "TRUE")}
                    Case TokKind.Err : Return New ConstNode With {.Value = ErrorValue.FromText(t.Text)}
                    Case TokKind.Ref : Return New RefNode With {.Tok = t}
                    ' A word that is not a function, reference or boolean always evaluates to
                    ' #NAME? here, even if the workbook defines it as a name; Excel would resolve
                    ' such a name to its range or value.
                    Case TokKind.Name : Return New ConstNode With {.Value = ErrorValue.Name}
                    Case TokKind.LParen
                        Dim n = Comparison()
                        ' A comma is taken only as an argument separator, so a parenthesised list
                        ' of references such as (A1,C3), which Excel reads as its union operator,
                        ' throws here.
                        If Peek() Is Nothing OrElse Peek().Kind <> TokKind.RParen Then Throw New FormatException(")")
                        m_i += 1
                        Return n
                    Case TokKind.Func
                        Dim fn As New FuncNode With {.Name = t.Text}
                        m_i += 1 ' (
                        If Peek() IsNot Nothing AndAlso Peek().Kind = TokKind.RParen Then
                            m_i += 1
                            Return fn
                        End If
                        Do
                            If Peek() IsNot Nothing AndAlso (Peek().Kind = TokKind.Comma OrElse Peek().Kind = TokKind.RParen) Then
                                fn.Args.Add(New ConstNode With {.Value = Nothing})
                            Else
                                fn.Args.Add(Comparison())
                            End If
                            Dim nx = Peek()
                            If nx Is Nothing Then Throw New FormatException(")")
                            m_i += 1
                            If nx.Kind = TokKind.RParen Then Exit Do
                            If nx.Kind <> TokKind.Comma Then Throw New FormatException(",")
                        Loop
                        Return fn
                End Select
                Throw New FormatException("token " & t.Text)
            End Function
        End Class
#End Region

#Region "Evaluation"
        ''' <summary>The result of a cell's formula.</summary>
        Public Function EvaluateCell(ByVal ws As Worksheet, ByVal row As Integer, ByVal col As Integer, ByVal formula As String) As Object
            Dim tree As Node
            Try
                tree = GetTree(formula)
            Catch
                Return ErrorValue.Name
            End Try
            Dim ctx As New EvalContext With {.Sheet = ws, .Row = row, .Col = col}
            Dim v As Object = Scalar(Eval(tree, ctx), ctx)
            If v Is Nothing Then Return 0.0
            If TypeOf v Is Double Then
                Dim d As Double = CDbl(v)
                If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then Return ErrorValue.Num
                If d = 0 Then Return 0.0
            End If
            Return v
        End Function

        Private Function Eval(ByVal n As Node, ByVal ctx As EvalContext) As Object
            If TypeOf n Is ConstNode Then Return DirectCast(n, ConstNode).Value
            If TypeOf n Is RefNode Then
                Dim t = DirectCast(n, RefNode).Tok
                Dim ws As Worksheet = ctx.Sheet
                If t.Sheet IsNot Nothing Then
                    ws = ctx.Sheet.WorkbookOf.FindSheet(t.Sheet)
                    If ws Is Nothing Then Return ErrorValue.Ref
                End If
                Return New RangeRef(ws, New Area(t.R1, t.C1, t.R2, t.C2))
            End If
            If TypeOf n Is OpNode Then Return EvalOp(DirectCast(n, OpNode), ctx)
            Return EvalFunc(DirectCast(n, FuncNode), ctx)
        End Function

        ''' <summary>A value in a one-value place: a one-cell reference gives its value, a larger
        ''' one the cell in the formula's row or column (implicit intersection).</summary>
        Private Function Scalar(ByVal v As Object, ByVal ctx As EvalContext) As Object
            If TypeOf v Is RangeRef Then
                Dim r = DirectCast(v, RangeRef)
                Dim a = r.Area
                If a.Rows = 1 AndAlso a.Cols = 1 Then Return r.Sheet.CellValue(a.R1, a.C1)
                If a.Cols = 1 AndAlso ctx.Row >= a.R1 AndAlso ctx.Row <= a.R2 Then Return r.Sheet.CellValue(ctx.Row, a.C1)
                If a.Rows = 1 AndAlso ctx.Col >= a.C1 AndAlso ctx.Col <= a.C2 Then Return r.Sheet.CellValue(a.R1, ctx.Col)
                Return ErrorValue.Value
            End If
            If TypeOf v Is Object(,) Then
                Dim arr = DirectCast(v, Object(,))
                Return arr(0, 0)
            End If
            Return v
        End Function

        Private Function ToArray(ByVal v As Object) As Object(,)
            If TypeOf v Is Object(,) Then Return DirectCast(v, Object(,))
            If TypeOf v Is RangeRef Then
                Dim r = DirectCast(v, RangeRef)
                Dim a = r.Area
                Dim arr(a.Rows - 1, a.Cols - 1) As Object
                For Each key In r.Sheet.CellKeysIn(a)
                    arr(key.Item1 - a.R1, key.Item2 - a.C1) = r.Sheet.CellValue(key.Item1, key.Item2)
                Next
                Return arr
            End If
            Dim one(0, 0) As Object
            one(0, 0) = v
            Return one
        End Function

        ''' <summary>Applies f element by element when an operand is an array (array formulas
        ''' such as the argument of SUMPRODUCT); else on the two values.</summary>
        Private Function Lift(ByVal a As Object, ByVal b As Object, ByVal ctx As EvalContext, ByVal f As Func(Of Object, Object, Object)) As Object
            If ctx.ArrayMode AndAlso (TypeOf a Is RangeRef OrElse TypeOf a Is Object(,) OrElse TypeOf b Is RangeRef OrElse TypeOf b Is Object(,)) Then
                Dim x = ToArray(a), y = ToArray(b)
                Dim rows As Integer = Math.Max(x.GetLength(0), y.GetLength(0))
                Dim cols As Integer = Math.Max(x.GetLength(1), y.GetLength(1))
                Dim res(rows - 1, cols - 1) As Object
                For i As Integer = 0 To rows - 1
                    For j As Integer = 0 To cols - 1
                        ' Only a 1x1 operand is repeated over the result. Excel also repeats a
                        ' single row downwards and a single column across, so A1:C1+E1:E2 gives a
                        ' full 2x3 array in Excel. Here only element (0,0) pairs two real values;
                        ' every other element gets #N/A from one side, and Arith passes that error
                        ' through.
                        Dim xv As Object = If(x.GetLength(0) = 1 AndAlso x.GetLength(1) = 1, x(0, 0), If(i < x.GetLength(0) AndAlso j < x.GetLength(1), x(i, j), ErrorValue.NA))
                        Dim yv As Object = If(y.GetLength(0) = 1 AndAlso y.GetLength(1) = 1, y(0, 0), If(i < y.GetLength(0) AndAlso j < y.GetLength(1), y(i, j), ErrorValue.NA))
                        res(i, j) = f(xv, yv)
                    Next
                Next
                Return res
            End If
            Return f(Scalar(a, ctx), Scalar(b, ctx))
        End Function

        Public Function ToNumber(ByVal v As Object) As Object
            If v Is Nothing Then Return 0.0
            If TypeOf v Is Double Then Return v
            If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
            If TypeOf v Is ErrorValue Then Return v
            If TypeOf v Is String Then
                Dim d As Double
                If TryParseGerman(CStr(v), d) Then Return d
                Return ErrorValue.Value
            End If
            Return ErrorValue.Value
        End Function

        Private Function Arith(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
            Dim x = ToNumber(a)
            If TypeOf x Is ErrorValue Then Return x
            Dim y = ToNumber(b)
            If TypeOf y Is ErrorValue Then Return y
            Dim p As Double = CDbl(x), q As Double = CDbl(y)
            Select Case op
                Case "+" : Return p + q
                Case "-" : Return p - q
                Case "*" : Return p * q
                Case "/"
                    If q = 0 Then Return ErrorValue.Div0
                    Return p / q
                Case "^"
                    ' Math.Pow(0, 0) is 1, so 0^0 and POWER(0,0) give 1 in this stub, while Excel
                    ' answers #NUM!.
                    Dim r As Double = Math.Pow(p, q)
                    If Double.IsNaN(r) OrElse Double.IsInfinity(r) Then Return ErrorValue.Num
                    Return r
            End Select
            Return ErrorValue.Value
        End Function

        Private Function TextOf(ByVal v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "WAHR", "FALSCH")
            If TypeOf v Is Double Then Return GeneralText(CDbl(v))
            Return v.ToString
        End Function

        Private Function Compare(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
            If TypeOf a Is ErrorValue Then Return a
            If TypeOf b Is ErrorValue Then Return b
            ' an empty cell compares as 0, "" or FALSE, whatever the other side is
            If a Is Nothing Then a = If(TypeOf b Is String, CObj(""), If(TypeOf b Is Boolean, CObj(False), CObj(0.0)))
            If b Is Nothing Then b = If(TypeOf a Is String, CObj(""), If(TypeOf a Is Boolean, CObj(False), CObj(0.0)))
            Dim rank = Function(v As Object) As Integer
                           If TypeOf v Is Double Then Return 0
                           If TypeOf v Is String Then Return 1
                           Return 2
                       End Function
            Dim c As Integer
            If rank(a) <> rank(b) Then
                c = rank(a).CompareTo(rank(b))
            ElseIf TypeOf a Is Double Then
                c = CDbl(a).CompareTo(CDbl(b))
            ElseIf TypeOf a Is String Then
                c = String.Compare(CStr(a), CStr(b), True, German)
            Else
                c = CBool(a).CompareTo(CBool(b)) * -1
                c = If(CBool(a) = CBool(b), 0, If(CBool(a), 1, -1))
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case ">=" : Return c >= 0
            End Select
            Return ErrorValue.Value
        End Function

        Private Function EvalOp(ByVal n As OpNode, ByVal ctx As EvalContext) As Object
            Select Case n.Op
                Case "u-"
                    Return Lift(Eval(n.Left, ctx), 0.0, ctx, Function(a, b) Arith("-", 0.0, a))
                Case "u+"
                    Return Eval(n.Left, ctx)
                Case "%"
                    Return Lift(Eval(n.Left, ctx), 100.0, ctx, Function(a, b) Arith("/", a, b))
            End Select
            Dim l = Eval(n.Left, ctx)
            Dim r = Eval(n.Right, ctx)
            Select Case n.Op
                Case "+", "-", "*", "/", "^"
                    Dim op = n.Op
                    Return Lift(l, r, ctx, Function(a, b) Arith(op, a, b))
                Case "&"
                    Return Lift(l, r, ctx, Function(a, b)
                                               If TypeOf a Is ErrorValue Then Return a
                                               If TypeOf b Is ErrorValue Then Return b
                                               Return TextOf(a) & TextOf(b)
                                           End Function)
                Case Else
                    Dim op = n.Op
                    Return Lift(l, r, ctx, Function(a, b) Compare(op, a, b))
            End Select
        End Function

        ''' <summary>Every value an aggregate sees: the cells of references (fromRef True) and the
        ''' direct arguments.</summary>
        Private Iterator Function Values(ByVal args As List(Of Node), ByVal ctx As EvalContext) As IEnumerable(Of Tuple(Of Object, Boolean))
            For Each a In args
                Dim v = Eval(a, ctx)
                If TypeOf v Is RangeRef Then
                    Dim r = DirectCast(v, RangeRef)
                    For Each key In r.Sheet.CellKeysIn(r.Area)
                        Yield Tuple.Create(r.Sheet.CellValue(key.Item1, key.Item2), True)
                    Next
                ElseIf TypeOf v Is Object(,) Then
                    For Each x In DirectCast(v, Object(,))
                        Yield Tuple.Create(x, True)
                    Next
                Else
                    Yield Tuple.Create(v, False)
                End If
            Next
        End Function

        Private Function RoundExcel(ByVal x As Double, ByVal digits As Integer, ByVal mode As Integer) As Double
            ' mode 0 half away from zero, 1 up (away from zero), -1 down (towards zero)
            Try
                Dim d As Decimal = CDec(x)
                Dim scale As Decimal = 1D
                If digits < 0 Then
                    For i As Integer = 1 To -digits
                        scale *= 10D
                    Next
                    d /= scale
                    digits = 0
                End If
                Dim r As Decimal
                Select Case mode
                    Case 0
                        r = Math.Round(d, Math.Min(digits, 28), MidpointRounding.AwayFromZero)
                    Case Else
                        Dim p As Decimal = 1D
                        For i As Integer = 1 To Math.Min(digits, 20)
                            p *= 10D
                        Next
                        r = If(mode = 1, If(d >= 0, Math.Ceiling(d * p), Math.Floor(d * p)), Decimal.Truncate(d * p)) / p
                End Select
                Return CDbl(r * scale)
            Catch ex As OverflowException
                Return x
            End Try
        End Function

        Private Function EvalFunc(ByVal n As FuncNode, ByVal ctx As EvalContext) As Object
            Select Case n.Name
                Case "SUM"
                    Dim s As Double = 0
                    For Each v In Values(n.Args, ctx)
                        If TypeOf v.Item1 Is ErrorValue Then Return v.Item1
                        If v.Item2 Then
                            If TypeOf v.Item1 Is Double Then s += CDbl(v.Item1)
                        Else
                            Dim x = ToNumber(v.Item1)
                            If TypeOf x Is ErrorValue Then Return x
                            s += CDbl(x)
                        End If
                    Next
                    Return s
                Case "SUMPRODUCT"
                    If n.Args.Count = 0 Then Return ErrorValue.Value
                    Dim arrays As New List(Of Object(,))
                    Dim sub_ As New EvalContext With {.Sheet = ctx.Sheet, .Row = ctx.Row, .Col = ctx.Col, .ArrayMode = True}
                    For Each a In n.Args
                        Dim v = Eval(a, sub_)
                        If TypeOf v Is ErrorValue Then Return v
                        arrays.Add(ToArray(v))
                    Next
                    Dim rows = arrays(0).GetLength(0), cols = arrays(0).GetLength(1)
                    For Each a In arrays
                        If a.GetLength(0) <> rows OrElse a.GetLength(1) <> cols Then Return ErrorValue.Value
                    Next
                    Dim total As Double = 0
                    For i As Integer = 0 To rows - 1
                        For j As Integer = 0 To cols - 1
                            Dim p As Double = 1
                            For Each a In arrays
                                Dim x = a(i, j)
                                If TypeOf x Is ErrorValue Then Return x
                                p *= If(TypeOf x Is Double, CDbl(x), 0.0)
                            Next
                            total += p
                        Next
                    Next
                    Return total
                Case "ROUND", "ROUNDUP", "ROUNDDOWN"
                    If n.Args.Count <> 2 Then Return ErrorValue.Value
                    Dim mode As Integer = If(n.Name = "ROUND", 0, If(n.Name = "ROUNDUP", 1, -1))
                    Return Lift(Eval(n.Args(0), ctx), Eval(n.Args(1), ctx), ctx,
                                Function(a, b)
                                    Dim x = ToNumber(a)
                                    If TypeOf x Is ErrorValue Then Return x
                                    Dim y = ToNumber(b)
                                    If TypeOf y Is ErrorValue Then Return y
                                    Return RoundExcel(CDbl(x), CInt(Math.Truncate(CDbl(y))), mode)
                                End Function)
                Case "IF"
                    If n.Args.Count < 2 OrElse n.Args.Count > 3 Then Return ErrorValue.Value
                    Dim c = Scalar(Eval(n.Args(0), ctx), ctx)
                    If TypeOf c Is ErrorValue Then Return c
                    Dim b As Boolean
                    If c Is Nothing Then
                        b = False
                    ElseIf TypeOf c Is Boolean Then
                        b = CBool(c)
                    ElseIf TypeOf c Is Double Then
                        b = CDbl(c) <> 0
                    ElseIf String.Equals(CStr(c), "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(c), "WAHR", StringComparison.OrdinalIgnoreCase) Then
                        b = True
                    ElseIf String.Equals(CStr(c), "FALSE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(c), "FALSCH", StringComparison.OrdinalIgnoreCase) Then
                        b = False
                    Else
                        Return ErrorValue.Value
                    End If
                    If b Then Return Eval(n.Args(1), ctx)
                    If n.Args.Count = 3 Then Return Eval(n.Args(2), ctx)
                    Return False
                Case "ABS", "INT", "SQRT"
                    If n.Args.Count <> 1 Then Return ErrorValue.Value
                    Dim name = n.Name
                    Return Lift(Eval(n.Args(0), ctx), 0.0, ctx,
                                Function(a, b)
                                    Dim x = ToNumber(a)
                                    If TypeOf x Is ErrorValue Then Return x
                                    Dim d As Double = CDbl(x)
                                    If name = "ABS" Then Return Math.Abs(d)
                                    If name = "INT" Then Return Math.Floor(d)
                                    If d < 0 Then Return ErrorValue.Num
                                    Return Math.Sqrt(d)
                                End Function)
                Case "POWER"
                    If n.Args.Count <> 2 Then Return ErrorValue.Value
                    Return Lift(Eval(n.Args(0), ctx), Eval(n.Args(1), ctx), ctx, Function(a, b) Arith("^", a, b))
                Case "PI"
                    Return Math.PI
                Case "MIN", "MAX", "AVERAGE", "COUNT", "COUNTA"
                    Dim nums As New List(Of Double)
                    Dim countA As Integer = 0
                    For Each v In Values(n.Args, ctx)
                        If v.Item1 IsNot Nothing Then countA += 1
                        If n.Name = "COUNTA" Then Continue For
                        If TypeOf v.Item1 Is ErrorValue Then
                            If n.Name = "COUNT" Then Continue For
                            Return v.Item1
                        End If
                        If TypeOf v.Item1 Is Double Then
                            nums.Add(CDbl(v.Item1))
                        ElseIf Not v.Item2 AndAlso v.Item1 IsNot Nothing Then
                            Dim x = ToNumber(v.Item1)
                            If TypeOf x Is Double Then
                                nums.Add(CDbl(x))
                            ElseIf n.Name <> "COUNT" Then
                                Return x
                            End If
                        End If
                    Next
                    Select Case n.Name
                        Case "COUNT" : Return CDbl(nums.Count)
                        Case "COUNTA" : Return CDbl(countA)
                        Case "MIN" : Return If(nums.Count = 0, 0.0, nums.Min)
                        Case "MAX" : Return If(nums.Count = 0, 0.0, nums.Max)
                        Case Else
                            If nums.Count = 0 Then Return ErrorValue.Div0
                            Return nums.Average
                    End Select
                Case "AND", "OR"
                    Dim any As Boolean = False, all As Boolean = True, seen As Boolean = False
                    For Each v In Values(n.Args, ctx)
                        If TypeOf v.Item1 Is ErrorValue Then Return v.Item1
                        Dim b As Boolean
                        If TypeOf v.Item1 Is Boolean Then
                            b = CBool(v.Item1)
                        ElseIf TypeOf v.Item1 Is Double Then
                            b = CDbl(v.Item1) <> 0
                        Else
                            Continue For
                        End If
                        seen = True
                        any = any OrElse b
                        all = all AndAlso b
                    Next
                    If Not seen Then Return ErrorValue.Value
                    Return If(n.Name = "AND", all, any)
                Case "NOT"
                    If n.Args.Count <> 1 Then Return ErrorValue.Value
                    Dim x = ToNumber(Scalar(Eval(n.Args(0), ctx), ctx))
                    If TypeOf x Is ErrorValue Then Return x
                    Return CDbl(x) = 0
            End Select
            ' Any function name not handled above, such as MOD or VLOOKUP, evaluates to #NAME? in
            ' this stub, where Excel would compute it.
            Return ErrorValue.Name
        End Function
#End Region

    End Module

End Namespace
