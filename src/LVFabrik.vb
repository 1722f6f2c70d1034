Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Text
Imports System.Drawing
Imports Microsoft.Office.Interop

''' <summary>
''' Shared entry points that build an LV from several sources: Excel workbooks (read closed through
''' ADODB, or open through Excel interop), tab- or comma-separated text files loaded through a query
''' table, and GAEB files. GAEB files are tried as XML first, then as fixed-column "00" records or
''' "#begin" blocks, and the actual parsing is handed to LVFabrikDA2000XML, LVFabrikDA1990 and
''' LVFabrikDA2000 instances. Errors that should reach the user are raised as LVFabrikException or
''' its subclasses; row-level problems go into error lists instead.
''' </summary>
Public MustInherit Class LVFabrik
    'Statischer Logger für Ausgaben
    Protected Shared m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance

    'Enum für das Verhalten beim Einfügen eines LVs
    Enum LVOption
        'Wenn eine Pos bereits vorhanden ist, wird sie aktualisiert
        'sonst wird eine neue Pos eingefügt
        LVInsertOrUpdate
        'Eine Pos wird am Ende eingefügt, auch wenn sie bereits existiert
        LVInsert
        'Eine Pos wird aktualisiert, wenn sie bereits existiert
        'sonst wird sie ignoriert
        LVUpdate
        'Bereits bestehende Positionen werden nur preislich aktualisiert
        LVOverwritePrices
    End Enum
    'Customized Exception für LV-Fehler
    Public Class LVFabrikException : Inherits System.ApplicationException
        ''' <summary>
        ''' Default text used when the exception is thrown without a specific message.
        ''' </summary>
        Public Sub New()
            MyBase.New("Die Datei konnte nicht importiert werden!")
        End Sub
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class
    ''' <summary>
    ''' Raised when a GAEB file matches none of the recognised layouts, when a header record is too
    ''' short to slice, or when no formatter can be built from the file's OZ mask.
    ''' </summary>
    Public Class LVFabrikUnknownFormatException : Inherits LVFabrikException
        Public Sub New()
            MyBase.New("Das Format der Datei konnte nicht ermittelt werden!")
        End Sub
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class
    ''' <summary>
    ''' Raised only when the user answers No to strFormatWarning, which aborts the import before
    ''' anything is read into the LV.
    ''' </summary>
    Public Class LVFabrikIncompatibleFormatException : Inherits LVFabrikException
        Public Sub New()
            MyBase.New("Das Format der zu importierenden Datei ist nicht mit dem GAEB-Format des Aufmaßes kompatibel!")
        End Sub
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class
    ''' <summary>
    ''' Yes/No question shown by LVEinlesen when the OZ mask of a GAEB 90 file differs from the
    ''' current formatter. Answering No becomes LVFabrikIncompatibleFormatException, and answering
    ''' Yes replaces the caller's formatter with one built from the file.
    ''' </summary>
    Protected Shared strFormatWarning As String = "Das OZ-Format des zu importierenden LV stimmt nicht mit dem OZ-Format des Aufmaßes überein." & _
                                                  " Wenn der Import fortgesetzt wird, können Positionen in den bestehenden Aufmaßen ungültig werden." & _
                                                  " Soll der Vorgang fortgesetzt werden?"
#Region "Importfunktionen"
    ''' <summary>
    ''' Tries three ways in turn, each only after the previous one threw. First the closed file is
    ''' read through ADODB; next a workbook already open in g_ExcelApplication is looked up by its
    ''' file name; finally the file is opened read-only, read and closed again. An empty table name
    ''' means the first sheet. An exception from the last attempt is not caught here and reaches the
    ''' caller.
    ''' </summary>
    Public Shared Function LVEinlesen(ByRef i_datei As String, ByRef i_tabellenName As String, _
             ByRef i_formatter As OZFormatter, ByRef i_fehlerListe As List(Of String)) As LV
        Try
            Return LVEinlesenGeschlossen(i_datei, i_tabellenName, i_formatter, i_fehlerListe)
        Catch ex As Exception
            m_logger.SendeDebugNachricht("LV aus Geschlossen Einlesen fehlgeschlagen: " & ex.Message, "LVEinlesen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Dim offeneMappe As Excel.Workbook
            Dim offenesBlatt As Excel.Worksheet
            Try
                ' The Workbooks indexer throws when no open workbook has this name, which moves
                ' control to the branch that opens the file itself.
                offeneMappe = GlobaleVariablen.g_ExcelApplication.Workbooks(WorksheetFunktionen.ExtrahiereDateiName(i_datei))
                If i_tabellenName = "" Then
                    ' Sheets is 1-based, so index 1 is the first sheet of the workbook.
                    offenesBlatt = offeneMappe.Sheets(1)
                    Return LVEinlesenOffen(offenesBlatt, i_formatter, i_fehlerListe)
                Else
                    offenesBlatt = offeneMappe.Sheets(i_tabellenName)
                    Return LVEinlesenOffen(offenesBlatt, i_formatter, i_fehlerListe)
                End If
            Catch exOffeneMappe As Exception
                m_logger.SendeDebugNachricht("Öffne LV zum Import", "LVEinlesen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                ' The third argument is ReadOnly = True, so the import cannot change the file on
                ' disk.
                Dim mappe As Excel.Workbook = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(i_datei, , True)
                Dim blatt As Excel.Worksheet
                Dim neuesLV As LV
                If i_tabellenName = "" Then
                    blatt = mappe.Sheets(1)
                    neuesLV = LVEinlesenOffen(blatt, i_formatter, i_fehlerListe)
                Else
                    blatt = mappe.Sheets(i_tabellenName)
                    neuesLV = LVEinlesenOffen(blatt, i_formatter, i_fehlerListe)
                End If
                m_logger.SendeDebugNachricht("Schließe LV nach Import", "LVEinlesen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                ' Only the workbook opened in this branch is closed, and Close(False) discards any
                ' changes; a workbook the user already had open is left open by the branch above.
                mappe.Close(False)
                Return neuesLV
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Clears the target sheet and loads the text file into it through a query table. It then
    ''' deletes the second column, removes rows whose third column is blank and repairs mis-encoded
    ''' characters before reading the sheet with LVEinlesenOffen. The resulting LV is handed back
    ''' through the ByRef i_LVcurrent.
    ''' </summary>
    Public Shared Function LVEinlesenText(ByRef i_LVcurrent As LV, ByRef i_sheet As Excel.Worksheet, ByVal i_strFileName As String, _
            ByRef i_formatter As OZFormatter, ByRef i_strFehlerliste As List(Of String)) As Integer
        ' Spaltentypen(6) has seven elements (indexes 0 to 6), and the value 1 sets the General
        ' data type for each of the first seven columns of the text file.
        Dim Spaltentypen(6) As Integer
        For i As Integer = 0 To Spaltentypen.GetUpperBound(0)
            Spaltentypen(i) = 1
        Next
        ' Without this, rows left over from an earlier import would mix with the new data, because
        ' the query table inserts cells rather than clearing the sheet.
        i_sheet.UsedRange.Delete()
        ' The "TEXT;" prefix makes the connection a text-file import, and the data is placed
        ' starting at A2.
        With i_sheet.QueryTables.Add("TEXT;" & i_strFileName, i_sheet.Range("A2"))
            .Name = "LV_1"
            .FieldNames = True
            .RowNumbers = False
            .FillAdjacentFormulas = False
            .PreserveFormatting = True
            .RefreshOnFileOpen = False
            .RefreshStyle = Excel.XlCellInsertionMode.xlInsertDeleteCells
            .SavePassword = False
            .SaveData = True
            .AdjustColumnWidth = True
            .RefreshPeriod = 0

            .TextFilePromptOnRefresh = False
            .TextFilePlatform = 2
            .TextFileStartRow = 1
            .TextFileParseType = Excel.XlTextParsingType.xlDelimited
            ' Fields wrapped in double quotes keep embedded commas or tabs instead of being split
            ' at them.
            .TextFileTextQualifier = Excel.XlTextQualifier.xlTextQualifierDoubleQuote
            .TextFileConsecutiveDelimiter = False
            ' Tab and comma are both active, so a field ends at whichever of the two comes first.
            .TextFileTabDelimiter = True
            .TextFileSemicolonDelimiter = False
            .TextFileCommaDelimiter = True
            .TextFileSpaceDelimiter = False
            .TextFileColumnDataTypes = Spaltentypen
            ' BackgroundQuery:=False makes the refresh finish before the next statement, so the
            ' cleanup below already sees the imported rows.
            .Refresh(BackgroundQuery:=False)
        End With
        With i_sheet
            ' Deleting with xlToLeft shifts every later column one place left, so all column
            ' numbers below refer to the shifted layout.
            .Columns(2).Delete(Excel.XlDirection.xlToLeft)
            'Zuerst die Zeilen mit leerer OZ löschen
            Dim iZ As Integer, iMaxZ As Integer
            Dim strOZ As String
            ' The last row is found by jumping up from the bottom of column 2.
            iMaxZ = .Cells(.Rows.Count, 2).End(Excel.XlDirection.xlUp).Row
            ' Walking upward means deleting a row never shifts a row that has not been checked
            ' yet.
            For iZ = iMaxZ To 2 Step -1
                ' An empty cell returns Nothing as its value, so it is treated like a cell that
                ' holds only spaces.
                If .Cells(iZ, 3).Value Is Nothing Then
                    strOZ = ""
                Else
                    strOZ = .Cells(iZ, 3).Value.ToString.Trim
                End If
                If strOZ = "" Then
                    .Rows(iZ).Delete()
                    iMaxZ -= 1
                End If
            Next iZ
            'Fehlerhafte Zeichen entfernen
            .Columns(1).Replace(" ", "", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
            ' All replacements match parts of cell contents and ignore case (MatchCase False). For
            ' example "õ" anywhere in columns B to D becomes "ä", and every underscore in those
            ' columns becomes "Ü".
            With .Columns("B:D")
                .Replace("õ", "ä", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("³", "ü", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("¯", "ß", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("_", "Ü", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("mm¦", "mm²", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("m¦", "m²", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
                .Replace("÷", "ö", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
            End With
            ' Column 4 lies inside B:D, so it has already passed through the character repairs
            ' above before this unit replacement runs.
            .Columns(4).Replace("Stüc", "Stk", Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, False)
            ' The cleaned sheet is read like any open worksheet, and the error list receives one
            ' entry per rejected row.
            i_LVcurrent = LVEinlesenOffen(i_sheet, i_formatter, i_strFehlerliste)
        End With
        ' Always returns 0, even when rows were rejected; failures are reported only through
        ' i_strFehlerliste.
        Return 0
    End Function

    ''' <summary>
    ''' Reads rows 2 up to the last used row of column 1. Columns 1 to 6 hold OZ, short text,
    ''' quantity, unit, unit price and total price. Each accepted row becomes an LVPosition that is
    ''' inserted with LVInsert, and bad rows are recorded with their sheet row number instead of
    ''' stopping the import.
    ''' </summary>
    Private Shared Function LVEinlesenOffen(ByRef sheet As Excel.Worksheet, ByRef formatter As OZFormatter, _
                ByRef i_strFehlerliste As List(Of String)) As LV
        Dim LVcurrent As New LV

        Dim i As Integer = 2 'Start hinter Überschrift
        Dim index As Integer = 0
        With sheet
            Dim strOZ As String, newLVPos As LVPosition
            'Durchlaufe die Tabelle zeilenweise
            For i = 2 To .Cells(.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                'Setzen von Variablen für die aktuelle Zeile
                newLVPos = New LVPosition
                ' Only text cells count as OZ. A cell Excel stored as a number, such as 1.1, is
                ' skipped without any error entry.
                If TypeOf .Cells(i, 1).Value Is String Then
                    'Bestimme den Wert der OZ
                    strOZ = WorksheetFunktionen.GetCellValueAsString(sheet, i, 1).Trim
                    If strOZ <> "" Then
                        ' A row whose OZ does not fit the formatter's mask is reported, for
                        ' example as "Zeile 7: ...", and is not inserted.
                        If Not formatter.CheckFormattedOZ(strOZ) Then
                            'Fehlerhaft formatierte OZ: Fehler ausgeben
                            i_strFehlerliste.Add("Zeile " & i.ToString & ": " & Nachrichtensteuerung.FehlertextFalschesOZFormat(strOZ, formatter))
                        Else
                            'Wandel die OZ in die formatierte OZ um
                            Dim strOZ_GAEB As String = formatter.Formatted2GAEB(strOZ, False)
                            'Erstelle einen LV-Eintrag
                            index += 1
                            ' The index is incremented before insertion, so a row that
                            ' PositionEinfuegen rejects still uses up a number. Valid rows A, B
                            ' (rejected) and C end up with indexes 1 and 3.
                            newLVPos.Index = index
                            newLVPos.OZFormat = formatter.GAEB2Formatted(strOZ_GAEB)
                            newLVPos.OZGAEB = strOZ_GAEB
                            newLVPos.KurzText = WorksheetFunktionen.GetCellValueAsString(sheet, i, 2)
                            newLVPos.MengeLV = WorksheetFunktionen.GetCellValueAsDouble(sheet, i, 3)
                            newLVPos.Einheit = WorksheetFunktionen.GetCellValueAsString(sheet, i, 4)
                            newLVPos.Einzelpreis = WorksheetFunktionen.GetCellValueAsDouble(sheet, i, 5)
                            newLVPos.Gesamtpreis = WorksheetFunktionen.GetCellValueAsDouble(sheet, i, 6)
                            'Versuche, die neue Pos einzufügen
                            Try
                                ' An LV.LVException from the insert is recorded with row and OZ,
                                ' and the loop continues with the next row.
                                LVcurrent.PositionEinfuegen(newLVPos, LVFabrik.LVOption.LVInsert)
                            Catch ex As LV.LVException
                                i_strFehlerliste.Add("Zeile " & i.ToString & ", Position " & strOZ & ": " & ex.Message)
                            End Try
                        End If
                    End If
                    'Schleife läuft bis zur letzten belegten Zeile
                End If
            Next
        End With
        Return LVcurrent
    End Function

    ''' <summary>
    ''' Imports a GAEB file into LVcurrent and returns whatever the delegated reader returns, or 0
    ''' when the user cancels or a price-only file has no LV to go into. It tries XML first, and any
    ''' exception other than LVFabrikException switches to reading the file as text. Both the
    ''' exchange phase and any existing positions decide whether the user is asked how to merge.
    ''' Because formatter is ByRef, a formatter created or replaced here reaches the caller.
    ''' </summary>
    Public Shared Function LVEinlesen(ByRef LVcurrent As LV, ByVal strFileName As String, _
                    ByRef formatter As OZFormatter) As Integer
        Dim f11 As New LVFabrikDA2000XML
        Dim strAustauschphase As String = "" 'Hier steht drin, ob die Datei nur einzelne cs Positionen (P) 
        '  oder weitere Daten wie Langtexte enthält (PU)
        Dim strOZformatVersion As String = ""
        Dim strOZFormat As String = ""
        Dim i_pos As Integer
        Dim i_FehlerListe As New List(Of String)

        'Ignorieren-Option setzen
        Dim lvOptionen As New List(Of String)
        ' The position in this list matters: choice 0 leaves i_overwritePrices False, choice 1
        ' sets it True, and any other return value cancels the import.
        lvOptionen.Add("LV überschreiben")
        lvOptionen.Add("Positionen an LV anhängen (vorhandene überschreiben)")
        Dim i_option As Integer
        Dim i_overwritePrices As Boolean

        'Open ...d81-file. Txt-Reader + XMl-Reader
        Try
            'Open the LV
            Dim xmllvdoc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            xmllvdoc.XmlResolver = Nothing
            ' Load throws for a file that is not well-formed XML, which sends control to the text
            ' branch at the bare Catch.
            xmllvdoc.Load(strFileName)
            Dim xmlSettings As New XmlReaderSettings
            xmlSettings.DtdProcessing = DtdProcessing.Parse
            xmlSettings.XmlResolver = Nothing
            Dim xpdocLV As XPathDocument
            ' The file is parsed twice: the XmlDocument only supplies the name table and the root
            ' namespace, while the XPathDocument built here is what gets navigated.
            Using xmlLeser As XmlReader = XmlReader.Create(strFileName, xmlSettings)
                xpdocLV = New XPathDocument(xmlLeser)
            End Using
            Dim nsmgr As New XmlNamespaceManager(xmllvdoc.NameTable)
            ' XPath 1.0 has no default namespace, so the root's namespace is bound to the prefix
            ' "def"; unprefixed element names would match nothing in a namespaced GAEB file.
            nsmgr.AddNamespace("def", xmllvdoc.DocumentElement.NamespaceURI)
            Dim xpngLVstartpoint As XPathNavigator = xpdocLV.CreateNavigator

            'find the correct OZ-Format section
            Dim ndlList As XPathNodeIterator 'List of Nodes
            ' The exchange phase (DP) is taken from the first matching node under GAEB/Award.
            ndlList = xpngLVstartpoint.Select("/def:GAEB/def:Award/def:DP", nsmgr)
            ndlList.MoveNext()
            strAustauschphase = ndlList.Current.Value
            ' Phase "84" carries prices only. Every other phase is treated as a full LV, and the
            ' user is asked how to merge only when positions already exist.
            If strAustauschphase <> "84" Then
                'Phase "81" muß gefüllt sein mit LV-Positionen.
                'Bei Phase "83" ist LV bereits vor Import im Aufmaß
                If LVcurrent IsNot Nothing AndAlso LVcurrent.AnzahlPositionen > 0 Then
                    ' The third argument 0 preselects "LV überschreiben".
                    i_option = m_logger.ErhalteNutzerAuswahl("Es ist bereits ein LV vorhanden. " & _
                                                                "Wie soll damit verfahren werden?", lvOptionen, 0)
                    If i_option = 0 Then
                        i_overwritePrices = False
                    ElseIf i_option = 1 Then
                        i_overwritePrices = True
                    Else
                        ' A cancelled choice returns 0 without touching LVcurrent.
                        Return 0
                    End If
                End If
            Else
                'Die Datei ist im GAEB-Format der "Phase 84", d.h. nur Preise importieren
                '"Phase 84" muß dann in ein vorhandenes LV importiert werden
                If LVcurrent Is Nothing OrElse LVcurrent.AnzahlPositionen = 0 Then
                    'Es ist bisher kein LV vorhanden.
                    m_logger.SendeNutzerNachricht("Es ist kein LV vorhanden, um die Preise zu importieren!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    ' Prices cannot be imported without existing positions, so the user is told
                    ' and 0 is returned.
                    Return 0
                End If
            End If

            'Rufe den Import auf
            Dim f_LVeinlesenv08 As New LVFabrikDA2000XML
            ' The XML reader gets the navigator, the "def" namespace binding, the phase and the
            ' overwrite flag, and its return value is passed on unchanged.
            i_pos = f_LVeinlesenv08.LVEinlesen(LVcurrent, xpngLVstartpoint, nsmgr, strAustauschphase, formatter, i_FehlerListe, i_overwritePrices)

            'Zeige Fehlerliste an
            If i_FehlerListe.Count > 0 Then
                ' In overwrite mode the collected entries are shown as an information list of
                ' overwritten positions; otherwise they are listed as positions that failed to
                ' import.
                If i_overwritePrices Then
                    m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen waren bereits im LV vorhanden und wurden überschrieben: ", i_FehlerListe, System.Drawing.SystemIcons.Information.ToBitmap)
                Else
                    m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht importiert werden: ", i_FehlerListe, Nothing)
                End If
            End If

            'Return Fehlerwert
            Return i_pos
        Catch lvImportEx As LVFabrikException
            'Dies sind alle Exceptions, die innerhalb der Funktion geschmissen und abgefangen werden
            'und dem Anwender als Nachricht angezeigt werden.
            Throw lvImportEx
        Catch
            'Nicht-XML-Datei einlesen
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(strFileName, System.Text.Encoding.GetEncoding(1252))
            Dim strLine As String
            Dim lngPos As Integer
            strLine = reader.ReadLine
            'Die erste Zeile finden
            Do While strLine IsNot Nothing
                If strLine.Length >= 2 Then
                    ' A line starting with "00" is taken as the header of the fixed-column format:
                    ' the OZ mask is at offset 62 (9 characters), the phase at offset 10 (2
                    ' characters) and the format version at offset 71 (2 characters). Any header
                    ' shorter than 73 characters makes Substring throw, which becomes
                    ' LVFabrikUnknownFormatException.
                    If strLine.Substring(0, 2) = "00" Then
                        Try
                            strOZFormat = strLine.Substring(62, 9)
                            strAustauschphase = strLine.Substring(10, 2)
                            strOZformatVersion = strLine.Substring(71, 2)
                        Catch
                            Throw New LVFabrikUnknownFormatException
                        End Try
                        ' The same merge decision as in the XML branch; the reader is closed on
                        ' each early return.
                        If strAustauschphase <> "84" Then
                            'Phase "81" muß gefüllt sein mit LV-Positionen.
                            'Bei Phase "83" ist LV bereits vor Import im Aufmaß
                            If LVcurrent IsNot Nothing AndAlso LVcurrent.AnzahlPositionen > 0 Then
                                i_option = m_logger.ErhalteNutzerAuswahl("Es ist bereits ein LV vorhanden. " & _
                                                    "Wie soll damit verfahren werden?", lvOptionen, 0)
                                If i_option = 0 Then
                                    i_overwritePrices = False
                                ElseIf i_option = 1 Then
                                    i_overwritePrices = True
                                Else
                                    reader.Close()
                                    Return 0
                                End If
                            End If
                        Else
                            'Die Datei ist im GAEB-Format der "Phase 84", d.h. nur Preise importieren
                            '"Phase 84" muß dann in ein vorhandenes LV importiert werden
                            If LVcurrent Is Nothing OrElse LVcurrent.AnzahlPositionen = 0 Then
                                'Es ist bisher kein LV vorhanden.
                                m_logger.SendeNutzerNachricht("Es ist kein LV vorhanden, um die Preise zu importieren!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                                reader.Close()
                                Return 0
                            End If
                        End If
                        ' Only version "90" is handled in this layout, and any other version in a
                        ' "00" header ends the import as an unknown format.
                        If strOZformatVersion = "90" Then
                            'Erzeuge einen geeigneten Formatter
                            Dim istInkompatibel As Boolean = False
                            ' With no formatter yet, one is built from the file's mask and
                            ' returned to the caller through the ByRef parameter.
                            If formatter Is Nothing Then
                                Try
                                    formatter = New OZFormatter90(strOZFormat)
                                Catch ex As OZFormatter.InvalidFormatException
                                    Throw New LVFabrikUnknownFormatException
                                End Try
                            ElseIf strOZFormat.Trim("0"c) = formatter.GetShortMaskStringGAEB Then
                                'Teste, ob die Rundungswerte kompatibel sind
                                'Erzeuge ein 5stelliges bool-Array mit den verwendeten Pref
                                If TypeOf CObj(formatter) Is OZFormatter2000XML Then
                                    ' The masks match once the zeros at both ends are trimmed, but
                                    ' for an OZFormatter2000XML the hierarchy levels and entry 5
                                    ' of its mask array must also be set. If any of them is False
                                    ' the formats count as incompatible.
                                    Dim maskiert As Boolean() = CType(CObj(formatter), OZFormatter2000XML).GetMaskNumArray
                                    For i As Integer = 0 To formatter.AnzahlHierarchieebenen - 1
                                        If maskiert(i) = False Then istInkompatibel = True
                                    Next i
                                    If maskiert(5) = False Then istInkompatibel = True
                                End If
                                If istInkompatibel = True Then
                                    ' On Yes the caller's formatter is replaced by one built from
                                    ' the file's mask, so OZ values already in existing takeoffs
                                    ' are then interpreted with the new mask.
                                    Dim benutzerwahl As Nachrichtensteuerung.Antwort = m_logger.ErwarteNutzerAntwort(strFormatWarning, Nachrichtensteuerung.AntwortArt.JaNein)
                                    If benutzerwahl = Nachrichtensteuerung.Antwort.Nein Then
                                        Throw New LVFabrikIncompatibleFormatException
                                    End If
                                    'forciere die neue Formatterauflösung
                                    Try
                                        formatter = New OZFormatter90(strOZFormat)
                                    Catch ex As OZFormatter.InvalidFormatException
                                        Throw New LVFabrikUnknownFormatException
                                    End Try
                                End If
                            Else
                                'Bei inkompatiblem Format diese Nachricht: 
                                Dim benutzerwahl As Nachrichtensteuerung.Antwort = m_logger.ErwarteNutzerAntwort(strFormatWarning, Nachrichtensteuerung.AntwortArt.JaNein)
                                ' A mask that differs after trimming always triggers the warning,
                                ' whatever kind of formatter is in use.
                                If benutzerwahl = Nachrichtensteuerung.Antwort.Nein Then
                                    Throw New LVFabrikIncompatibleFormatException
                                Else
                                    'forciere die neue Formatterauflösung
                                    Try
                                        formatter = New OZFormatter90(strOZFormat)
                                    Catch ex As OZFormatter.InvalidFormatException
                                        Throw New LVFabrikUnknownFormatException
                                    End Try
                                End If
                            End If
                            Dim f9 As New LVFabrikDA1990
                            Dim i_start As Integer
                            ' The reader is already past the "00" header, so LVFabrikDA1990
                            ' continues from the next line.
                            i_start = f9.LVEinlesen(LVcurrent, reader, strAustauschphase, formatter, i_FehlerListe, i_overwritePrices)
                            'Zeige Fehlerliste an
                            If i_FehlerListe.Count > 0 Then
                                If i_overwritePrices Then
                                    m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen waren bereits im LV vorhanden und wurden überschrieben: ", i_FehlerListe, System.Drawing.SystemIcons.Information.ToBitmap)
                                Else
                                    m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht importiert werden: ", i_FehlerListe, Nothing)
                                End If
                            End If
                            'Return Fehlerwert
                            reader.Close()
                            Return i_start
                        Else
                            Throw New LVFabrikUnknownFormatException
                        End If
                    End If
                    'Prüfe, ob das GAEB-Format Version 2.0 oder höher ist.
                    If strLine.Contains("#begin") Then
                        'Bezeichnungs-Zeile gefunden
                        Do While strLine IsNot Nothing
                            'finde das Vorkommen von "[DP]" in der String-Zeile
                            lngPos = strLine.IndexOf("[DP]")
                            If strLine.Length > lngPos + 6 AndAlso lngPos > -1 Then
                                ' A later "[DP]" line overwrites an earlier one, so the value last
                                ' seen before "#begin[LV]" is the one used.
                                strAustauschphase = strLine.Substring(lngPos + 4, 2)
                            End If
                            'Hat die Zeile ein Vorkommen von '"#begin[LV]"?
                            If strLine.Contains("#begin[LV]") Then
                                ' The phase has to appear before the "#begin[LV]" line, otherwise
                                ' the file is rejected with a specific message.
                                If strAustauschphase = "" Then
                                    Throw New LVFabrikUnknownFormatException("Die Austauschphase der GAEB-Datei konnte nicht ermittelt werden!")
                                ElseIf strAustauschphase <> "84" Then
                                    'Phase "81" muß gefüllt sein mit LV-Positionen.
                                    'Bei Phase "83" ist LV bereits vor Import im Aufmaß
                                    If LVcurrent IsNot Nothing AndAlso LVcurrent.AnzahlPositionen > 0 Then
                                        i_option = m_logger.ErhalteNutzerAuswahl("Es ist bereits ein LV vorhanden. " & _
                                                                                 "Wie soll damit verfahren werden?", lvOptionen, 0)
                                        If i_option = 0 Then
                                            i_overwritePrices = False
                                        ElseIf i_option = 1 Then
                                            i_overwritePrices = True
                                        Else
                                            reader.Close()
                                            Return 0
                                        End If
                                    End If
                                Else
                                    'Die Datei ist im GAEB-Format der "Phase 84", d.h. nur Preise importieren
                                    '"Phase 84" muß dann in ein vorhandenes LV importiert werden
                                    If LVcurrent Is Nothing OrElse LVcurrent.AnzahlPositionen = 0 Then
                                        'Es ist bisher kein LV vorhanden.
                                        m_logger.SendeNutzerNachricht("Es ist kein LV vorhanden, um die Preise zu importieren!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                                        reader.Close()
                                        Return 0
                                    End If
                                End If
                                'Version 2.0, 3.1 und ca. 10 andere Werte möglich 
                                Dim f10 As New LVFabrikDA2000
                                Dim i_start As Integer
                                ' LVFabrikDA2000 continues reading right after the "#begin[LV]"
                                ' line and uses whatever phase was collected above.
                                i_start = f10.LVEinlesen(LVcurrent, reader, strAustauschphase, formatter, i_FehlerListe, i_overwritePrices)
                                'Zeige Fehlerliste an
                                If i_FehlerListe.Count > 0 Then
                                    If i_overwritePrices Then
                                        m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen waren bereits im LV vorhanden und wurden überschrieben: ", i_FehlerListe, System.Drawing.SystemIcons.Information.ToBitmap)
                                    Else
                                        m_logger.SendeNutzerFehlerlisteNachricht("Folgende Positionen konnten nicht importiert werden: ", i_FehlerListe, Nothing)
                                    End If
                                End If

                                'Close file
                                reader.Close()
                                'Return Fehlerwert
                                Return i_start
                            End If
                            ' The inner loop consumes lines itself, so the outer loop does not see
                            ' them again.
                            strLine = reader.ReadLine
                        Loop
                        ' This point is reached only when the file ends without a "#begin[LV]"
                        ' line, and it leads to the unknown-format exception below.
                        Exit Do
                    End If
                End If
                strLine = reader.ReadLine
            Loop
            ' Reached when no line started with "00" or contained "#begin"; every successful path
            ' has already returned.
            reader.Close()
        End Try
        Throw New LVFabrikUnknownFormatException
    End Function

    ''' <summary>
    ''' Reads only the LV name and description into the ByRef arguments, using the same XML-first
    ''' and then text detection as LVEinlesen. The GAEB 90 path fills only i_name. Unlike
    ''' LVEinlesen, the "#begin" test here ignores case and is checked only on lines that are not
    ''' "00" headers.
    ''' </summary>
    Public Shared Sub LVBezeichnungEinlesen(ByVal strFileName As String, ByRef i_name As String, ByRef i_bezeichnung As String)
        Dim f11 As New LVFabrikDA2000XML
        Dim strOZformatVersion As String = ""

        'Open ...d81-file. Txt-Reader + XML-Reader
        Try
            Dim xmllvdoc As New XmlDocument
            xmllvdoc.XmlResolver = Nothing
            xmllvdoc.Load(strFileName)
            Dim xmlSettings As New XmlReaderSettings
            xmlSettings.DtdProcessing = DtdProcessing.Parse
            xmlSettings.XmlResolver = Nothing
            Dim xpdocLV As XPathDocument
            Using xmlLeser As XmlReader = XmlReader.Create(strFileName, xmlSettings)
                xpdocLV = New XPathDocument(xmlLeser)
            End Using
            Dim nsmgr As New XmlNamespaceManager(xmllvdoc.NameTable)
            nsmgr.AddNamespace("def", xmllvdoc.DocumentElement.NamespaceURI)
            Dim xpngLVstartpoint As XPathNavigator = xpdocLV.CreateNavigator

            Dim Fabrik As New LVFabrikDA2000XML
            ' Both values are filled by the XML reader from the navigator and the "def" namespace
            ' binding.
            Fabrik.LVBezeichnungEinlesen(xpngLVstartpoint, nsmgr, i_name, i_bezeichnung)
        Catch lvException As LVFabrikException
            ' Rethrown so that format errors from the XML reader are not retried as text.
            Throw lvException
        Catch    ' Nicht-XML-Datei einlesen
            Dim reader As System.IO.StreamReader
            Dim strLine As String
            reader = New System.IO.StreamReader(strFileName, System.Text.Encoding.GetEncoding(1252))
            strLine = reader.ReadLine
            'Die erste Zeile finden
            Do While strLine IsNot Nothing
                'Finde die erste Kopfzeile
                If strLine.Length >= 2 Then
                    If strLine.Substring(0, 2) = "00" Then
                        Try
                            ' Only the version at offset 71 is needed here, and a header shorter
                            ' than 73 characters ends as an unknown format.
                            strOZformatVersion = strLine.Substring(71, 2)
                        Catch
                            Throw New LVFabrikUnknownFormatException
                        End Try
                        If strOZformatVersion = "90" Then
                            Dim f9 As New LVFabrikDA1990
                            ' The reader is positioned after the header when it is handed over,
                            ' and i_bezeichnung is left unchanged on this path.
                            f9.LVBezeichnungEinlesen(reader, i_name)
                            reader.Close()
                            Exit Sub
                        Else
                            Throw New LVFabrikUnknownFormatException
                        End If
                    ElseIf strLine.ToLower.Contains("#begin") Then
                        Dim f10 As New LVFabrikDA2000
                        f10.LVBezeichnungEinlesen(reader, i_name, i_bezeichnung)
                        reader.Close()
                        Exit Sub
                    End If
                End If
                strLine = reader.ReadLine
            Loop
            reader.Close()
        End Try
        ' Reached only when the text file has neither a "00" header nor a "#begin" line.
        Throw New LVFabrikUnknownFormatException
    End Sub

    Public Shared Function LVEinlesenGeschlossen(ByRef i_datei As String, ByRef i_tabellenName As String, _
                         ByRef i_formatter As OZFormatter, ByRef i_fehlerListe As List(Of String)) As LV
        m_logger.SendeDebugNachricht("LVEinlesenGeschlossen", "Versuche ADODB-Verbindung aufzubauen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim ADOconnection As New ADODBVerbindung(i_datei)
        m_logger.SendeDebugNachricht("LVEinlesenGeschlossen", "ADODB-Verbindung steht", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim newLV As New LV
        Dim strOZ As String, i As Integer, iZ As Integer, newLVPos As LVPosition
        'Iteriere durch die Tabelle
        i = 2
        iZ = 0
        Dim dataRange As Object(,)
        'Lese Zellwerte in ein Array ein
        Dim Range As New AufmaßLayout.Zellbereich(1, 1, ADOconnection.LetzteBelegteZeile(i_tabellenName), 8)
        dataRange = ADOconnection.LeseBereich(i_tabellenName, Range)
        'Schließe Verbindung
        ADOconnection.Close()
        'Lese Array ein
        'Verwende zur Iteration nicht die oberste Zeile des Arrays, da in dieser die Feldnamen stehen
        For i = 1 To dataRange.GetUpperBound(1)
            'Setzen von Variablen für die aktuelle Zeile
            newLVPos = New LVPosition
            ' The array is indexed as (column, row), so dataRange(0, i) is the OZ cell of data row
            ' i.
            If Not dataRange(0, i) Is Nothing AndAlso Not TypeOf dataRange(0, i) Is DBNull Then
                strOZ = dataRange(0, i).ToString.Trim
            Else
                strOZ = ""
            End If
            If strOZ <> "" Then
                If Not i_formatter.CheckFormattedOZ(strOZ) Then
                    'Fehlerhaft formatierte OZ: Fehler ausgeben
                    i_fehlerListe.Add("Zeile " & i.ToString & ": " & Nachrichtensteuerung.FehlertextFalschesOZFormat(strOZ, i_formatter))
                Else
                    'Wandel die OZ in die formatierte OZ um
                    Dim strOZ_GAEB As String = i_formatter.Formatted2GAEB(strOZ, False)
                    'Erstelle einen LV-Eintrag
                    iZ += 1
                    ' As in LVEinlesenOffen, the counter advances only for correctly formatted OZ
                    ' values, but a position rejected by the insert still uses up its number.
                    newLVPos.Index = iZ
                    newLVPos.OZFormat = i_formatter.GAEB2Formatted(strOZ_GAEB)
                    newLVPos.OZGAEB = strOZ_GAEB
                    If Not dataRange(1, i) Is Nothing AndAlso Not TypeOf dataRange(1, i) Is DBNull Then
                        newLVPos.KurzText = dataRange(1, i).ToString.Trim
                    Else
                        newLVPos.KurzText = ""
                    End If
                    If Not dataRange(2, i) Is Nothing AndAlso Not TypeOf dataRange(2, i) Is DBNull Then
                        newLVPos.MengeLV = Convert.ToDouble(dataRange(2, i))
                    Else
                        newLVPos.MengeLV = 0
                    End If
                    If Not dataRange(3, i) Is Nothing AndAlso Not TypeOf dataRange(3, i) Is DBNull Then
                        newLVPos.Einheit = dataRange(3, i).ToString.Trim
                    Else
                        newLVPos.Einheit = ""
                    End If
                    If Not dataRange(4, i) Is Nothing AndAlso Not TypeOf dataRange(4, i) Is DBNull Then
                        newLVPos.Einzelpreis = Convert.ToDouble(dataRange(4, i))
                    Else
                        newLVPos.Einzelpreis = 0
                    End If
                    If Not dataRange(5, i) Is Nothing AndAlso Not TypeOf dataRange(5, i) Is DBNull Then
                        newLVPos.Gesamtpreis = Convert.ToDouble(dataRange(5, i))
                    Else
                        newLVPos.Gesamtpreis = 0
                    End If
                    'Versuche, die neue Pos einzufügen
                    Try
                        ' The insert uses LVInsert, the same option used for open sheets.
                        newLV.PositionEinfuegen(newLVPos, LVFabrik.LVOption.LVInsert)
                    Catch ex As LV.LVException
                        i_fehlerListe.Add("Zeile " & i.ToString & ", Position " & strOZ & ": " & ex.Message)
                        ' The rejection is both added to the user's list and written to the debug
                        ' log.
                        m_logger.SendeDebugNachricht("LVFabrik LVEinlesen über SQL", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                    End Try
                End If
            End If
            'Schleife läuft bis zur letzten belegten Zeile
        Next
        ' The LV may be empty when no row held a usable OZ; callers see problems only through
        ' i_fehlerListe.
        Return newLV
    End Function
#End Region

End Class
