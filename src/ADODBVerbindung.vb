''' <summary>
''' Reads cell values and ranges from an Excel workbook through one ADODB connection, querying
''' sheets with SQL over the Jet or ACE OLE DB provider chosen from the running Excel version. The
''' constructor opens the connection, every read shares it, and Close ends it. Sheets whose names
''' are plain numbers are collected on first need into a sorted array, so LeseWert by index maps a
''' 1-based position onto the n-th smallest sheet number and then reads by that name. An empty sheet
''' name falls back to the first sheet in the schema, or, for single-cell reads, to a range query
''' without a sheet prefix.
''' </summary>
Public Class ADODBVerbindung

    Private m_connection As ADODB.Connection
    ''' <summary>
    ''' Holds the sorted numbers of the numbered sheets. An upper bound of 0 means not read yet,
    ''' which also holds after reading when at most one such sheet exists, so the schema is then
    ''' read again on each request.
    ''' </summary>
    Private m_blattNummern() As Integer

    Public Sub New(ByRef i_strFilename As String)
        Dim enNachrichten As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance

        Try
            m_connection = New ADODB.Connection
            ' One element, so GetUpperBound(0) returns 0 for the lazy-read checks instead of
            ' failing on an unset array.
            ReDim m_blattNummern(0)
            If g_ExcelApplication.Version = 11 Then
                'Code für Excel 2003 und älter
                enNachrichten.SendeDebugNachricht("ADODB für Excel 11", "New ADODB", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                With m_connection
                    .Provider = "Microsoft.Jet.OLEDB.4.0"
                    ' HDR=No makes the first row data rather than column names, and IMEX=1 reads
                    ' mixed columns as text.
                    .ConnectionString = "Data Source=" & i_strFilename & ";" & _
                                         "Extended Properties=""Excel 8.0;HDR=No;IMEX=1;"""
                    ' A client cursor makes RecordCount return the real row count, which the
                    ' schema loops and GetRows depend on.
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    .Open()
                End With
            ElseIf g_ExcelApplication.Version >= 12 Then
                'Code für Excel 2007 und neuer
                enNachrichten.SendeDebugNachricht("ADODB für Excel 12", "New ADODB", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                With m_connection
                    .Provider = "Microsoft.ACE.OLEDB.12.0"
                    .ConnectionString = "Data Source=" & i_strFilename & ";" & _
                                         "Extended Properties=""Excel 12.0;HDR=No;IMEX=1;"""
                    .CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    .Open()
                End With
            Else
                ' Versions below 11 end up here; the outer Catch wraps this message like any other
                ' error, adding the file name.
                Throw New Exception("Kein gültiges Excelformat")
            End If
        Catch ex As Exception
            Throw New Exception("Fehler beim Aufbau der ADODB-Verbindung zu Datei " & _
                                i_strFilename & ":" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Probes for a sheet by running a count on "Name$"; any error, including a missing sheet,
    ''' gives False.
    ''' </summary>
    Public Function HatBlattName(ByVal i_strBlattname As String) As Boolean
        Dim strSQL As String

        strSQL = "SELECT COUNT(*) FROM [" & i_strBlattname & "$]"
        Try
            m_connection.Execute(strSQL).Close()
            Return (True)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Collects the number of every sheet that GetAufmaßBlattNummer accepts, growing the array one
    ''' slot at a time, then sorts ascending. Example: schema names "'7$'", "'2$'" and "Summe$" give
    ''' [2, 7].
    ''' </summary>
    Private Sub TabellenBlätterEinlesen()
        Dim i_BlattZaehler As Integer
        Dim rs As ADODB.Recordset
        Dim strBlattName As String
        Dim iBlattNr As Integer
        Dim i As Integer
        i_BlattZaehler = 0
        rs = m_connection.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
        ' Both branches call MoveNext, so each of the RecordCount schema rows is visited once.
        For i = 1 To rs.RecordCount
            strBlattName = rs.Fields("TABLE_NAME").Value.ToString
            iBlattNr = GetAufmaßBlattNummer(strBlattName)
            If iBlattNr = -1 Then
                rs.MoveNext()
            Else
                '1. Tabellenname extrahieren
                '2. Nummer extrahieren
                '3. expandieren und Nummer reinschreiben
                ReDim Preserve m_blattNummern(i_BlattZaehler)
                m_blattNummern(i_BlattZaehler) = iBlattNr
                i_BlattZaehler = i_BlattZaehler + 1
                rs.MoveNext()
            End If
        Next
        rs.Close()
        Array.Sort(Of Integer)(m_blattNummern)
    End Sub

    ''' <summary>
    ''' Triggers the sheet read on first use; with no numbered sheet the result is the initial
    ''' single 0.
    ''' </summary>
    Public Function BlattNummernArray() As Integer()
        'ggf. Bätter einlesen:
        If m_blattNummern.GetUpperBound(0) = 0 Then
            TabellenBlätterEinlesen()
        End If

        Return (m_blattNummern)
    End Function

    ''' <summary>
    ''' Returns the first schema name ending in "$", with its "$" removed, skipping
    ''' "__Goal_Metadata$". Names without a trailing "$", and quoted names such as "'3$'", are
    ''' passed over; "" comes back when nothing matches.
    ''' </summary>
    Private Function ErstesTabellenBlatt() As String
        Dim rs As ADODB.Recordset
        Dim strBlattName As String
        Dim i As Integer
        rs = m_connection.OpenSchema(ADODB.SchemaEnum.adSchemaTables)
        For i = 1 To rs.RecordCount
            strBlattName = rs.Fields("TABLE_NAME").Value.ToString
            If strBlattName = "__Goal_Metadata$" Then
                rs.MoveNext()
            ElseIf strBlattName.Substring(strBlattName.Length - 1, 1) = "$" Then
                strBlattName = strBlattName.Replace("$", "")
                rs.Close()
                Return (strBlattName.ToString)
            Else
                rs.MoveNext()
            End If
        Next
        rs.Close()
        Return ("")
    End Function

    'Gibt die AufmaßBlattNummer des Tabellenblattes zurück.
    Private Function GetAufmaßBlattNummer(ByVal i_tabellenname As String) As Integer
        ' Accepts only names whose second-to-last character is "$". Example: "'3$'" has length 4,
        ' the character at index 2 is "$", and stripping "$" and "'" leaves "3", which is returned
        ' as 3. "Tabelle1$" fails the check, while non-numeric text, values beyond the Int16 range
        ' and names shorter than two characters throw into the Catch and give -1.
        Try
            If i_tabellenname.Substring(i_tabellenname.Length - 2, 1) <> "$" Then
                'keine Tabelle
                Return (-1)
            End If
            'ggf. $ im Tabellennamen entfernen:
            i_tabellenname = i_tabellenname.Replace("$", "").Replace("'", "")
            Return System.Convert.ToInt16(i_tabellenname)
        Catch
            Return (-1)
        End Try
    End Function

    Public Sub Close()
        m_connection.Close()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("SQL Verbindung geschlossen", "SQLVerbindung", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    ''' <summary>
    ''' Builds a one-cell range: for row 3 and a column the layout helper turns into "C", the result
    ''' is "C3:C3".
    ''' </summary>
    Private Function GetRangeString(ByVal i_zeile As Integer, ByVal i_spalte As Integer) As String
        Dim strRangeString As String

        strRangeString = AufmaßLayout.KonvSpaltenNrInBuchstabe(i_spalte) & i_zeile.ToString
        Return (strRangeString & ":" & strRangeString)
    End Function

    'liest die i_zeile, i_spalte - Zelle ein.
    Public Function LeseWert(ByRef i_zeile As Integer, ByRef i_spalte As Integer) As Object
        ' Passes an empty sheet name, so the query has no sheet prefix, e.g. "SELECT * FROM
        ' [C3:C3]".
        Return (LeseWert("", i_zeile, i_spalte))
    End Function

    Public Function LetzteBelegteZeile(ByRef i_tabellenBlatt As String) As Integer
        Dim strSQL As String
        ' The parameter is ByRef, so when it is empty the caller's variable receives the first
        ' sheet name.
        If i_tabellenBlatt = "" Then
            i_tabellenBlatt = ErstesTabellenBlatt()
        End If

        Try
            ' With HDR=No every row the provider returns is counted, including the first, and the
            ' count serves as the last used row. Counts over 32767 overflow the Int16 conversion
            ' and, like a missing sheet, yield 0.
            strSQL = "SELECT COUNT(*) FROM [" & i_tabellenBlatt & "$];"
            Dim rs As ADODB.Recordset = m_connection.Execute(strSQL)
            Try
                LetzteBelegteZeile = Convert.ToInt16(rs.Fields(0).Value)
            Finally
                rs.Close()
            End Try
        Catch
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht("LetzteBelegteZeile Fehler", "ADODB Verbindung", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return (0)
        End Try
    End Function

    Public Function LeseBereich(ByVal i_tabellenName As String, ByVal i_bereich As AufmaßLayout.Zellbereich) As System.Object(,)
        Dim strRange As String = ""

        Try
            strRange = i_bereich.GetRangeString
            If i_tabellenName = "" Then
                i_tabellenName = ErstesTabellenBlatt()
            End If

            Dim strSql As String
            ' Joins sheet name and range, e.g. "[3$A1:D20]".
            strSql = "SELECT * FROM [" & i_tabellenName & "$" & strRange & "]"
            Dim rs As ADODB.Recordset
            rs = m_connection.Execute(strSql)
            Dim arRange As Object(,)
            Try
                ' GetRows returns the array indexed by field first and record second, so element
                ' (c, r) is column c of row r.
                arRange = rs.GetRows(rs.RecordCount)
            Finally
                rs.Close()
            End Try
            Return (arRange)
        Catch ex As Exception
            Throw New System.Exception("Wert konnt nicht eingelesen werden aus Tabelle Nr. " & i_tabellenName & _
                                       " Bereich " & strRange & ":" & ex.Message)
        End Try

    End Function

    'liest die i_zeile, i_spalte - Zelle der Tabelle i_tabellenName ein. Entspricht dem Blattindex im Worksheet.
    Public Function LeseWert(ByVal i_tabellenName As String, ByRef i_zeile As Integer, ByRef i_spalte As Integer) As Object
        Dim objRecordSet As New ADODB.Recordset
        Dim strSql As String = ""
        Dim strRange As String = ""
        Dim objWert As Object
        ' iEbene counts the steps reached and goes into the error text: 1 means building the range
        ' failed, 3 the query, 4 reading the field, and 5 closing the recordset.
        Dim iEbene As Integer = 0

        Try
            iEbene = iEbene + 1
            strRange = GetRangeString(i_zeile, i_spalte)
            iEbene = iEbene + 1
            If i_tabellenName = "" Then
                strSql = "SELECT * FROM [" & strRange & "]"
            Else
                strSql = "SELECT * FROM [" & i_tabellenName & "$" & strRange & "]"
            End If
            iEbene = iEbene + 1
            Dim rs As ADODB.Recordset
            rs = m_connection.Execute(strSql)
            iEbene = iEbene + 1
            Try
                ' Only the first field of the first row is read, which for a one-cell range is the
                ' cell itself.
                objWert = rs.Fields(0).Value
                iEbene = iEbene + 1
            Finally
                rs.Close()
            End Try
            iEbene = iEbene + 1
            Return (objWert)
        Catch ex As Exception
            Throw New System.Exception("Wert konnte nicht eingelesen werden aus Tabelle Nr. " & i_tabellenName & _
                                        "Zelle(" & i_zeile & "," & i_spalte & "):" & ex.Message & vbNewLine & _
                                       "FehlerNr: " & iEbene.ToString & " Range: " & strRange & " SQL: " & strSql)
        End Try

    End Function

    'liest die i_zeile, i_spalte - Zelle der Tabelle i_tablleIndex ein. i_tabllenIndex entspricht dem Blattindex im Worksheet.
    Public Function LeseWert(ByVal i_tabellenIndex As Integer, ByRef i_zeile As Integer, ByRef i_spalte As Integer) As Object
        Dim strTabellenName As String

        ' Fills the sheet numbers first, because the index is resolved through them.
        If m_blattNummern.GetUpperBound(0) = 0 Then
            TabellenBlätterEinlesen()
        End If

        Try
            '1. Blattnamen aus dem Array holen
            strTabellenName = m_blattNummern(i_tabellenIndex - 1).ToString
            '2. Wert einlesen: Aufruf der Funktion Lesewert(strTabllenname,i_zeile, i_spalte)
            Return (LeseWert(strTabellenName, i_zeile, i_spalte))
        Catch ex As Exception
            Throw New System.Exception("Wert konnt nicht eingelesen werden aus Tabelle Nr. " & i_tabellenIndex.ToString & _
                                        "Zelle(" & i_zeile & "," & i_spalte & "):" & ex.Message)
        End Try
    End Function

End Class
