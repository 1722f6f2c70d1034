' Stand-in for ADODB's Connection with the OLE DB providers Microsoft.Jet.OLEDB.4.0 and
' Microsoft.ACE.OLEDB.12.0 reading closed Excel workbooks (Extended Properties "Excel 8.0" /
' "Excel 12.0", HDR=No, IMEX=1). The providers cannot be had here; the workbook is read with NPOI.
' It answers the SQL forms the add-in sends: SELECT COUNT(*) FROM [sheet$], SELECT * FROM
' [sheet$A1:H10], SELECT * FROM [A1:A1] (first sheet), and OpenSchema(adSchemaTables).

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel

Namespace ADODB

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum SchemaEnum
        adSchemaTables = 20
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection

        ' HRESULTs as ADO raises them: object not found, error in the command, no current record.
        Friend Const DB_E_NOTABLE As Integer = &H80040E37
        Friend Const DB_E_ERRORSINCOMMAND As Integer = &H80040E14
        Friend Const AD_E_NOCURRENTRECORD As Integer = &H800A0BCD

        ' Jet guesses a column's type from this many rows (its TypeGuessRows), and keeps at most this
        ' many characters of a text cell unless one of those rows is longer (then the column is memo).
        Private Const TYPE_GUESS_ROWS As Integer = 8
        Private Const TEXT_LENGTH As Integer = 255

        Private m_workbook As IWorkbook
        Private m_engine As String = "Jet"

        Public Property Provider() As String = "MSDASQL"
        Public Property ConnectionString() As String = ""
        Public Property CursorLocation() As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property State() As Integer
            Get
                Return If(m_workbook Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Dim teile As Dictionary(Of String, String) = Zerlege(Me.ConnectionString)
            If teile.ContainsKey("provider") Then Provider = teile("provider")
            Dim ext As String = If(teile.ContainsKey("extended properties"), teile("extended properties"), "")
            Dim datei As String = If(teile.ContainsKey("data source"), teile("data source"), "")

            Select Case Provider.ToLowerInvariant
                Case "microsoft.jet.oledb.4.0"
                    m_engine = "Jet"
                Case "microsoft.ace.oledb.12.0"
                    m_engine = "Access"
                Case Else
                    Throw New COMException("Der Provider wurde nicht gefunden. Er ist möglicherweise nicht richtig installiert.", &H800A0E7A)
            End Select
            If Not ext.TrimStart.StartsWith("Excel", StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("Installierbares ISAM nicht gefunden.", &H80004005)
            End If

            Dim fs As System.IO.FileStream
            Try
                fs = New System.IO.FileStream(datei, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Catch ex As Exception
                Throw New COMException("Die Datei '" & datei & "' konnte nicht gefunden werden.", &H80004005)
            End Try
            Try
                If m_engine = "Jet" Then
                    m_workbook = New NPOI.HSSF.UserModel.HSSFWorkbook(fs)
                Else
                    m_workbook = WorkbookFactory.Create(fs)
                End If
            Catch ex As Exception
                Throw New COMException("Die externe Tabelle hat nicht das erwartete Format.", &H80004005)
            Finally
                fs.Close()
            End Try
        End Sub

        Public Sub Close()
            If m_workbook IsNot Nothing Then m_workbook.Close()
            m_workbook = Nothing
        End Sub

        ''' <summary>
        ''' One row per sheet, sorted by name as Jet lists them: "Name$", or "'Name$'" when the
        ''' name starts with a digit or holds anything but letters, digits and "_".
        ''' </summary>
        Public Function OpenSchema(ByVal Schema As SchemaEnum, Optional ByVal Restrictions As Object = Nothing, Optional ByVal SchemaID As Object = Nothing) As Recordset
            Dim namen As New List(Of String)
            For i As Integer = 0 To m_workbook.NumberOfSheets - 1
                Dim name As String = m_workbook.GetSheetName(i)
                If Char.IsDigit(name(0)) OrElse Not name.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
                    namen.Add("'" & name & "$'")
                Else
                    namen.Add(name & "$")
                End If
            Next
            namen.Sort(StringComparer.OrdinalIgnoreCase)
            Dim zeilen As New List(Of Object())
            For Each name As String In namen
                zeilen.Add(New Object() {DBNull.Value, DBNull.Value, name, "TABLE"})
            Next
            Return New Recordset(New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}, zeilen, CursorLocation)
        End Function

        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim m As Match = Regex.Match(CommandText, "^\s*SELECT\s+(COUNT\(\*\)|\*)\s+FROM\s+\[([^\]]*)\]\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then
                Throw New COMException("Syntaxfehler in der FROM-Klausel.", DB_E_ERRORSINCOMMAND)
            End If
            Dim tabelle As String = m.Groups(2).Value
            Dim blattName As String = ""
            Dim bereich As String = tabelle
            Dim dollar As Integer = tabelle.LastIndexOf("$"c)
            If dollar >= 0 Then
                blattName = tabelle.Substring(0, dollar).Trim("'"c)
                bereich = tabelle.Substring(dollar + 1)
            End If

            ' Without a sheet name the range lies on the first sheet.
            Dim blatt As ISheet = Nothing
            If dollar < 0 Then
                If m_workbook.NumberOfSheets > 0 AndAlso Regex.IsMatch(bereich, "^[A-Za-z]+\d+(:[A-Za-z]+\d+)?$") Then blatt = m_workbook.GetSheetAt(0)
            Else
                For i As Integer = 0 To m_workbook.NumberOfSheets - 1
                    If String.Equals(m_workbook.GetSheetName(i), blattName, StringComparison.OrdinalIgnoreCase) Then blatt = m_workbook.GetSheetAt(i)
                Next
            End If
            If blatt Is Nothing Then
                Throw New COMException("Das Microsoft " & m_engine & "-Datenbankmodul konnte das Objekt '" & tabelle & "' nicht finden. Stellen Sie sicher, dass das Objekt existiert und dass Sie den Namen und den Pfad richtig angegeben haben.", DB_E_NOTABLE)
            End If

            ' The table: the given range, or without one the sheet's used cells.
            Dim ersteZeile, letzteZeile, ersteSpalte, letzteSpalte As Integer
            If bereich = "" Then
                GenutzterBereich(blatt, ersteZeile, letzteZeile, ersteSpalte, letzteSpalte)
            Else
                Dim r As Match = Regex.Match(bereich, "^([A-Za-z]+)(\d+)(?::([A-Za-z]+)(\d+))?$")
                If Not r.Success Then
                    Throw New COMException("Das Microsoft " & m_engine & "-Datenbankmodul konnte das Objekt '" & tabelle & "' nicht finden. Stellen Sie sicher, dass das Objekt existiert und dass Sie den Namen und den Pfad richtig angegeben haben.", DB_E_NOTABLE)
                End If
                ersteSpalte = SpaltenNummer(r.Groups(1).Value)
                ersteZeile = CInt(r.Groups(2).Value) - 1
                letzteSpalte = If(r.Groups(3).Success, SpaltenNummer(r.Groups(3).Value), ersteSpalte)
                letzteZeile = If(r.Groups(4).Success, CInt(r.Groups(4).Value) - 1, ersteZeile)
            End If

            If m.Groups(1).Value = "*" Then
                Return Lies(blatt, ersteZeile, letzteZeile, ersteSpalte, letzteSpalte)
            End If
            Dim anzahl As Integer = Math.Max(0, letzteZeile - ersteZeile + 1)
            Return New Recordset(New String() {"Expr1000"}, New List(Of Object()) From {New Object() {anzahl}}, CursorLocation)
        End Function

        ''' <summary>
        ''' Rows and columns (from 0) from the first to the last cell the sheet holds, formatted
        ''' blanks included; an empty sheet gives no rows.
        ''' </summary>
        Private Sub GenutzterBereich(ByVal i_blatt As ISheet, ByRef o_ersteZeile As Integer, ByRef o_letzteZeile As Integer, ByRef o_ersteSpalte As Integer, ByRef o_letzteSpalte As Integer)
            o_ersteZeile = Integer.MaxValue : o_letzteZeile = -1
            o_ersteSpalte = Integer.MaxValue : o_letzteSpalte = -1
            For Each zeile As IRow In i_blatt
                For Each zelle As ICell In zeile
                    o_ersteZeile = Math.Min(o_ersteZeile, zelle.RowIndex)
                    o_letzteZeile = Math.Max(o_letzteZeile, zelle.RowIndex)
                    o_ersteSpalte = Math.Min(o_ersteSpalte, zelle.ColumnIndex)
                    o_letzteSpalte = Math.Max(o_letzteSpalte, zelle.ColumnIndex)
                Next
            Next
            If o_letzteZeile < 0 Then
                o_ersteZeile = 0 : o_ersteSpalte = 0 : o_letzteSpalte = 0
            End If
        End Sub

        ''' <summary>
        ''' Reads the range as Jet does with HDR=No and IMEX=1: fields F1, F2, ...; each column
        ''' takes the type its first rows show (Double, String, Date or Boolean), a column whose
        ''' first rows mix types, or have no value, is text; cells that do not fit the column's
        ''' type give DBNull, as do empty cells.
        ''' </summary>
        Private Function Lies(ByVal i_blatt As ISheet, ByVal i_ersteZeile As Integer, ByVal i_letzteZeile As Integer, ByVal i_ersteSpalte As Integer, ByVal i_letzteSpalte As Integer) As Recordset
            Dim spalten As Integer = i_letzteSpalte - i_ersteSpalte + 1
            Dim namen(spalten - 1) As String
            Dim zeilen As New List(Of Object())
            For r As Integer = i_ersteZeile To i_letzteZeile
                Dim werte(spalten - 1) As Object
                Dim zeile As IRow = i_blatt.GetRow(r)
                For c As Integer = 0 To spalten - 1
                    werte(c) = ZellWert(If(zeile Is Nothing, Nothing, zeile.GetCell(i_ersteSpalte + c)))
                Next
                zeilen.Add(werte)
            Next

            For c As Integer = 0 To spalten - 1
                namen(c) = "F" & (c + 1).ToString
                Dim typ As Type = Nothing
                Dim gemischt As Boolean = False
                Dim memo As Boolean = False
                For r As Integer = 0 To Math.Min(TYPE_GUESS_ROWS, zeilen.Count) - 1
                    Dim wert As Object = zeilen(r)(c)
                    If wert Is DBNull.Value Then Continue For
                    If typ IsNot Nothing AndAlso typ IsNot wert.GetType Then gemischt = True
                    typ = wert.GetType
                    If TypeOf wert Is String AndAlso CStr(wert).Length > TEXT_LENGTH Then memo = True
                Next
                If gemischt OrElse typ Is Nothing Then typ = GetType(String)
                For Each werte As Object() In zeilen
                    werte(c) = Umwandeln(werte(c), typ, memo)
                Next
            Next
            Return New Recordset(namen, zeilen, CursorLocation)
        End Function

        ''' <summary>
        ''' The cell's value as Jet sees it: Double, or Date for a date format, String, Boolean;
        ''' a formula gives its last result; empty cells, empty text and errors give DBNull.
        ''' </summary>
        Private Function ZellWert(ByVal i_zelle As ICell) As Object
            If i_zelle Is Nothing Then Return DBNull.Value
            Dim typ As CellType = i_zelle.CellType
            If typ = CellType.Formula Then typ = i_zelle.CachedFormulaResultType
            Select Case typ
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(i_zelle) Then Return DateTime.FromOADate(i_zelle.NumericCellValue)
                    Return i_zelle.NumericCellValue
                Case CellType.String
                    Dim text As String = i_zelle.StringCellValue
                    Return If(text = "", CObj(DBNull.Value), text)
                Case CellType.Boolean
                    Return i_zelle.BooleanCellValue
                Case Else
                    Return DBNull.Value
            End Select
        End Function

        Private Function Umwandeln(ByVal i_wert As Object, ByVal i_typ As Type, ByVal i_memo As Boolean) As Object
            If i_wert Is DBNull.Value OrElse i_wert.GetType Is i_typ Then
                If TypeOf i_wert Is String AndAlso Not i_memo AndAlso CStr(i_wert).Length > TEXT_LENGTH Then Return CStr(i_wert).Substring(0, TEXT_LENGTH)
                Return i_wert
            End If
            If i_typ Is GetType(String) Then
                If TypeOf i_wert Is DateTime Then Return CDate(i_wert).ToOADate.ToString
                Return CStr(i_wert)
            End If
            If i_typ Is GetType(Double) AndAlso TypeOf i_wert Is DateTime Then Return CDate(i_wert).ToOADate
            If i_typ Is GetType(DateTime) AndAlso TypeOf i_wert Is Double Then Return DateTime.FromOADate(CDbl(i_wert))
            Return DBNull.Value
        End Function

        Private Shared Function SpaltenNummer(ByVal i_buchstaben As String) As Integer
            Dim nummer As Integer = 0
            For Each b As Char In i_buchstaben.ToUpperInvariant
                nummer = nummer * 26 + (AscW(b) - AscW("A"c) + 1)
            Next
            Return nummer - 1
        End Function

        ''' <summary>
        ''' Splits "Key=Value;Key=""Value;with;semicolons"";..." into lower-case keys and values.
        ''' </summary>
        Private Shared Function Zerlege(ByVal i_text As String) As Dictionary(Of String, String)
            Dim teile As New Dictionary(Of String, String)
            For Each m As Match In Regex.Matches(i_text, "\s*([^=;]+?)\s*=\s*(""(?:[^""]|"""")*""|'(?:[^']|'')*'|[^;]*)\s*(;|$)")
                Dim wert As String = m.Groups(2).Value
                If wert.Length >= 2 AndAlso (wert(0) = """"c OrElse wert(0) = "'"c) Then
                    wert = wert.Substring(1, wert.Length - 2).Replace(wert(0) & wert(0), wert(0))
                End If
                teile(m.Groups(1).Value.ToLowerInvariant) = wert
            Next
            Return teile
        End Function

    End Class

End Namespace
