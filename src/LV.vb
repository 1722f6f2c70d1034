' Holds a bill of quantities as a table of positions keyed by their GAEB ordinal number (OZ),
' together with the project file name and an optional Excel workbook. Positions enter through
' PositionEinfuegen, whose option decides between insert, update, insert-or-update and price-only
' overwrite. The lookup and list methods convert between the formatted OZ and the GAEB key through
' an OZFormatter. PrintToWorksheet writes the positions, sorted by key, to a sheet, and
' ZahlenFormatieren applies the user's number formats to the first sheet of the project workbook.
' XML serialization stores only the file name, so positions and the workbook must be restored by
' other code after ReadXml.
Imports Microsoft.Office.Interop

Imports System.Xml.Serialization

<Serializable()> Public Class LV
    Implements IXmlSerializable

    'Exceptions
    Public Class LVException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("Das LV konnte nicht vollständig eingelesen werden!")
        End Sub
        Public Sub New(messageValue As String)
            MyBase.New(messageValue)
        End Sub
    End Class
    Public Class LVDoppeltePositionenException
        Inherits LVException

        Public Sub New()
            MyBase.New("Die Position ist bereits im LV vorhanden!")
        End Sub
        Public Sub New(position As String)
            MyBase.New("Die Position " & position & " ist bereits im LV vorhanden!")
        End Sub
    End Class
    Public Class LVIncompatibleFormatException
        Inherits LVException

        Public Sub New()
            MyBase.New("Das Format der Ordnungszahl ist nicht mit dem GAEB-Format des Projektes kompatibel!")
        End Sub
        Public Sub New(position As String)
            MyBase.New("Das Format der Ordnungszahl " & position & " ist nicht mit dem GAEB-Format des Projektes kompatibel!")
        End Sub
    End Class
    Public Class LVPositionNichtVorhandenException
        Inherits LVException

        Public Sub New()
            MyBase.New("Die zu aktualisierende Ordnungszahl ist nicht im LV vorhanden!")
        End Sub
        Public Sub New(position As String)
            MyBase.New("Die zu aktualisierende Ordnungszahl " & position & " ist nicht im LV vorhanden!")
        End Sub
    End Class

    'Instanzvariablen
    Protected m_lv As Hashtable
    ''' <summary>
    ''' The only state written by WriteXml and read back by ReadXml.
    ''' </summary>
    Protected m_dateiname As String

    ''' <summary>
    ''' Nothing until a workbook is assigned; IstOffen and ZahlenFormatieren test for Nothing before
    ''' using it.
    ''' </summary>
    Protected m_wb As Excel.Workbook

    'IXmlSerializable
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        ' Returning Nothing is the usual IXmlSerializable answer when no schema is supplied.
        Return Nothing
    End Function
    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        ' Reads only the file name element; m_lv keeps whatever positions it held before, which is
        ' an empty table right after the constructor.
        m_dateiname = reader.ReadElementString("Dateiname")
    End Sub
    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteElementString("Dateiname", m_dateiname)
    End Sub

    'Konstruktor
    Public Sub New()
        m_lv = New Hashtable
    End Sub

    'Öffentliche Eigenschaften

    Public Property Workbook() As Excel.Workbook
        Get
            Return m_wb
        End Get
        Set(value As Excel.Workbook)
            ' Assigning Nothing skips the formatting, because ZahlenFormatieren does nothing
            ' without a workbook.
            m_wb = value
            ' damit die Zahlen in der Projektdatei korrekt formatiert werden
            Me.ZahlenFormatieren()
        End Set
    End Property
    Public Function IstOffen() As Boolean
        Return Not m_wb Is Nothing
    End Function

    Public Function AnzahlPositionen() As Integer
        Return m_lv.Count
    End Function

    Public Property Dateiname() As String
        Get
            Return m_dateiname
        End Get
        Set(value As String)
            m_dateiname = value
        End Set
    End Property

    ''' <summary>
    ''' Expects the key already in GAEB form; a null key makes Hashtable.Contains throw, and the
    ''' Catch turns that into False.
    ''' </summary>
    Public Function EnthältOZGAEB(ByRef i_oz As String) As Boolean
        Try
            Return m_lv.Contains(i_oz)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any failure, including a formatted OZ the formatter cannot convert, is reported as False
    ''' rather than raised.
    ''' </summary>
    Public Function EnthältOZFormatiert(ByRef i_oz As String, ByRef i_formatter As OZFormatter) As Boolean
        Try
            Return m_lv.Contains(i_formatter.Formatted2GAEB(i_oz, False))
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Formatter errors propagate unchanged; a converted OZ that is not a key raises
    ''' LVPositionNichtVorhandenException without the OZ in its message.
    ''' </summary>
    Public Function GetPositionOZFormatiert(ByRef i_oz As String, ByRef i_formatter As OZFormatter) As LVPosition
        Dim oz As String = i_formatter.Formatted2GAEB(i_oz, False)
        'hier flog noch eine unhandled exception, überprüfung daher hinzugefügt
        If m_lv.Contains(oz) Then
            Return CType(m_lv.Item(oz), LVPosition)
        Else
            Throw New LVPositionNichtVorhandenException
        End If

    End Function
    ''' <summary>
    ''' Expects combobox text built by ToDropdownStringArray, e.g. "01.02 - Mauerwerk": the first
    ''' dash is at index 6, so Substring(0, 5) gives "01.02" and the space before the dash is
    ''' dropped. Text without a dash gives IndexOf -1 and a negative length, which makes Substring
    ''' throw. An unknown OZ returns Nothing instead of throwing.
    ''' </summary>
    Public Function StringToPosition(ByRef i_position As String, ByRef i_formatter As OZFormatter) As LVPosition
        'Parameter = Text der Combobox, lässt sich elegant in formatiertes OZ und Kurztext aufteilen
        Dim ozFormat As String = i_position.Substring(0, i_position.IndexOf("-") - 1).Trim
        Dim ozGAEB As String = i_formatter.Formatted2GAEB(ozFormat, False)
        If m_lv.ContainsKey(ozGAEB) Then
            Return DirectCast(m_lv.Item(ozGAEB), LVPosition)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same lookup as StringToPosition but the caller passes the GAEB key directly; unknown keys
    ''' return Nothing.
    ''' </summary>
    Public Function StringGAEBToPosition(ByRef i_position As String) As LVPosition
        If m_lv.ContainsKey(i_position) Then
            Return DirectCast(m_lv.Item(i_position), LVPosition)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Ermittelt String-Array der Positionen, z.B. zum Befüllen einer Combobox.
    ''' </summary>
    ''' <param name="i_formatter">Formatter, anhand dessen die Ordnungszahlen dargestellt werden sollen</param>
    Public Function ToDropdownStringArray(ByRef i_formatter As OZFormatter, Optional ByRef i_kbzFilter As String = "") As String()
        Dim lvPos As LVPosition
        ' Sized for every position; the ReDim below trims it to the entries that pass the filter.
        Dim result(m_lv.Count - 1) As String
        Dim counter As Integer = 0
        Dim ozList(m_lv.Count - 1) As String
        m_lv.Keys.CopyTo(ozList, 0)
        ' Sorting the GAEB keys gives the dropdown a fixed order, which the hashtable itself does
        ' not.
        Array.Sort(ozList)
        For Each key As String In ozList
            lvPos = DirectCast(m_lv.Item(key), LVPosition)
            ' The filter uses VB Like, so wildcards such as "*Beton*" match short texts; an empty
            ' filter keeps every position.
            If i_kbzFilter = "" OrElse lvPos.KurzText Like i_kbzFilter Then
                result(counter) = i_formatter.GAEB2Formatted(lvPos.OZGAEB) & " - " & lvPos.KurzText
                counter += 1
            End If
        Next key
        ' Shrinks to the filled count; with no matches counter is 0, ReDim result(-1) yields an
        ' empty array.
        ReDim Preserve result(counter - 1)
        Return result
    End Function

    ''' <summary>
    ''' Erstellt eine LV Blatt auf Basis des geladenen LVs
    ''' </summary>
    ''' <param name='xlSheet'>Arbeitsblatt, auf dem das LV gedruckt werden soll  </param>
    ''' <param name='formatter'>Format der Ordnungszahlen im LV - es erfolgt keine Nachrichtentext bei Formatabweichung, und es wird versucht, falls die OZGAEB im Format ungleich dem Projektformat ist, die originale OZ im Format zu drucken </param>
    Public Overloads Sub PrintToWorksheet(ByRef xlSheet As Excel.Worksheet, ByRef formatter As OZFormatter, Optional ByVal startZeile As Integer = 1)

        Dim ozList(m_lv.Count - 1) As String
        ' One row per position; only six of the seven columns are filled and written, the rest
        ' stay empty.
        Dim arrValuesLV(m_lv.Count - 1, 6) As String
        ' Only row 0 is filled; the six-cell range below takes just the first six values of that
        ' row.
        Dim arrTitel(1, 6) As String
        Dim counter As Integer = 0

        ' Arbeitsblatt formatieren
        Dim stoppuhr As New Stopwatch
        stoppuhr.Start()
        ' Clears the previous content so rows from an earlier, longer list do not remain below the
        ' new data.
        xlSheet.UsedRange.Delete()

        arrTitel(0, 0) = "Position"
        arrTitel(0, 1) = "Kurzbezeichnung"
        arrTitel(0, 2) = "Anzahl"
        arrTitel(0, 3) = "Einheit"
        arrTitel(0, 4) = "Einzelpreis"
        arrTitel(0, 5) = "Gesamtpreis"
        With xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(1, 6))
            .Value = arrTitel
            .Font.Bold = True
        End With
        With xlSheet.Columns("A")
            .ColumnWidth = 10
            .NumberFormat = "@"
        End With
        With xlSheet.Columns("B")
            .ColumnWidth = 70
            .NumberFormat = "@"
        End With
        With xlSheet.Columns("C")
            .ColumnWidth = 8
            ' Quantity and price formats come from the user settings, the same strings
            ' ZahlenFormatieren applies to the project sheet.
            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
        End With
        With xlSheet.Columns("D")
            .ColumnWidth = 8
            .NumberFormat = "General"
        End With
        With xlSheet.Columns("E")
            .ColumnWidth = 11
            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
        End With
        With xlSheet.Columns("F")
            .ColumnWidth = 12
            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
        End With

        stoppuhr.Stop()
        ' Sends the formatting time as a debug message.
        Nachrichtensteuerung.GetInstance().SendeDebugNachricht("LV Blatt formatieren dauert ", stoppuhr.Elapsed.TotalSeconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        'ende der Formatierung
        m_lv.Keys.CopyTo(ozList, 0)
        ' Rows are written in sorted GAEB key order, matching the dropdown order.
        Array.Sort(ozList)
        For Each key As String In ozList
            Dim lvPos As LVPosition = DirectCast(m_lv.Item(key), LVPosition)

            Try
                ' When the GAEB OZ does not fit the project format, the originally imported OZ
                ' text is printed instead; only if that is also missing does the error propagate.
                arrValuesLV(counter, 0) = formatter.GAEB2Formatted(lvPos.OZGAEB)
            Catch ex As Exception
                If lvPos.OZFormat IsNot Nothing Then
                    arrValuesLV(counter, 0) = lvPos.OZFormat
                Else
                    Throw ex
                End If
            End Try
            arrValuesLV(counter, 1) = lvPos.KurzText
            ' Numbers are written as strings; the TextToColumns calls below turn columns C, E and
            ' F back into numeric cells.
            arrValuesLV(counter, 2) = lvPos.MengeLV.ToString
            arrValuesLV(counter, 3) = lvPos.Einheit
            arrValuesLV(counter, 4) = lvPos.Einzelpreis.ToString
            arrValuesLV(counter, 5) = lvPos.Gesamtpreis.ToString
            counter += 1
        Next key
        With xlSheet
            ' Skipped for an empty list, where Cells(m_lv.Count + 1, 6) would point to the header
            ' row and the array has no rows.
            If m_lv.Count > 0 Then
                ' Data starts in row 2 directly under the header; for 3 positions the target is
                ' A2:F4.
                With .Range(.Cells(2, 1), .Cells(m_lv.Count + 1, 6))
                    .Value = arrValuesLV
                End With
            End If
            'die Option Trennzeichen funktionierte nicht mehr, derartig dürfe der Effekt gewesen sein, 
            'dass Zahlen auch dann exportiert werden, faltls das Trennzeichen von Hand eigegeben wird
            .Columns(3).TextToColumns()
            .Columns(5).TextToColumns()
            .Columns(6).TextToColumns()
            'End Trennzeichen
            'Einfügen einer neuen Zeile als Barriere um ein neu eingefügtes Doku in der obersten Zeile nicht zu verwirren
            If startZeile > 1 Then
                ' Shifts header and data down, e.g. startZeile = 3 inserts rows 1:2 so the header
                ' lands in row 3.
                .Rows("1:" & CStr(startZeile - 1)).Insert(Excel.XlInsertShiftDirection.xlShiftDown)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Formatiert die Mengen- und Preisspalten des ersten Arbeitsblatts der Projektdatei
    ''' </summary>
    Public Sub ZahlenFormatieren()
        'Zahlenformatierung auch hier nochmal forciert einsetzen
        If Not m_wb Is Nothing Then
            ' Protection state is saved first so that only protection that was on before is turned
            ' back on afterwards.
            Dim ProjektStruktur As Boolean = m_wb.ProtectStructure
            If ProjektStruktur Then
                m_wb.Unprotect()
            End If
            ' Always formats the first sheet of the workbook; the column letters match the layout
            ' written by PrintToWorksheet.
            Dim xlsProjektSheet As Excel.Worksheet = m_wb.Sheets(1)
            Dim ProjektSchutz As Boolean = xlsProjektSheet.ProtectContents
            If ProjektSchutz Then
                xlsProjektSheet.Unprotect()
            End If
            With xlsProjektSheet
                ' Column C receives the quantity format and columns E to F the price format.
                .Columns("C").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                .Columns("E:F").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            End With
            If ProjektSchutz Then
                xlsProjektSheet.Protect()
            End If
            xlsProjektSheet = Nothing

            ' Workbook protection is restored after the sheet's, reversing the order in which both
            ' were removed.
            If ProjektStruktur Then
                m_wb.Protect()
            End If
        End If
        'Ende der Zahlenformatierung
    End Sub

    ''' <summary>
    ''' Fügt LVPosition in LV ein
    ''' </summary>
    ''' <param name="position">LV Position</param>
    ''' <param name="optionen">gibt an, ob position geladen wird, oder vorhanden ist</param>
    Public Sub PositionEinfuegen(ByVal position As LVPosition, ByVal optionen As LVFabrik.LVOption)
        ' An option value not handled by any Case leaves the list unchanged without an error.
        Select Case optionen
            Case LVFabrik.LVOption.LVInsertOrUpdate
                ' Insert-or-update: an existing OZ keeps its object but takes over text, unit,
                ' quantity and both prices from the new position.
                If m_lv.ContainsKey(position.OZGAEB) Then
                    Dim existingPosition As LVPosition
                    ' Wenn OZ schon vorhanden, update
                    existingPosition = DirectCast(m_lv.Item(position.OZGAEB), LVPosition)
                    existingPosition.KurzText = position.KurzText
                    existingPosition.Einheit = position.Einheit
                    existingPosition.MengeLV = position.MengeLV
                    existingPosition.Einzelpreis = position.Einzelpreis
                    existingPosition.Gesamtpreis = position.Gesamtpreis
                    ' Remove then Add stores the updated object under the same key again.
                    m_lv.Remove(position.OZGAEB)
                    m_lv.Add(position.OZGAEB, existingPosition)
                    ' Ausnahme nach unten geschoben
                    Throw New LVDoppeltePositionenException(position.OZFormat)
                Else
                    ' Wenn OZ noch nicht vorhanden, füge ein
                    m_lv.Add(position.OZGAEB, position)
                End If
            Case LVFabrik.LVOption.LVInsert
                ' Plain insert refuses duplicates and leaves the existing entry unchanged.
                If m_lv.ContainsKey(position.OZGAEB) Then
                    Throw New LVDoppeltePositionenException(position.OZFormat)
                Else
                    m_lv.Add(position.OZGAEB, position)
                End If
            Case LVFabrik.LVOption.LVUpdate
                ' Update refuses an OZ that is not in the list instead of inserting it.
                If m_lv.ContainsKey(position.OZGAEB) Then
                    Dim existingPosition As LVPosition
                    ' Wenn OZ schon vorhanden, update
                    existingPosition = DirectCast(m_lv.Item(position.OZGAEB), LVPosition)
                    existingPosition.KurzText = position.KurzText
                    existingPosition.Einheit = position.Einheit
                    existingPosition.MengeLV = position.MengeLV
                    existingPosition.Einzelpreis = position.Einzelpreis
                    existingPosition.Gesamtpreis = position.Gesamtpreis
                    m_lv.Remove(position.OZGAEB)
                    m_lv.Add(position.OZGAEB, existingPosition)
                Else
                    Throw New LVPositionNichtVorhandenException(position.OZFormat)
                End If
            ' Price-only overwrite: text, unit and quantity of the existing position are kept,
            ' only unit and total price change.
            Case LVFabrik.LVOption.LVOverwritePrices
                If m_lv.ContainsKey(position.OZGAEB) Then
                    Dim existingPosition As LVPosition
                    ' Wenn OZ schon vorhanden, update
                    existingPosition = DirectCast(m_lv.Item(position.OZGAEB), LVPosition)
                    existingPosition.Einzelpreis = position.Einzelpreis
                    existingPosition.Gesamtpreis = position.Gesamtpreis
                    m_lv.Remove(position.OZGAEB)
                    m_lv.Add(position.OZGAEB, existingPosition)
                Else
                    Throw New LVPositionNichtVorhandenException(position.OZFormat)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Builds a new list from the hashtable values; unlike the dropdown and print methods, the
    ''' order is not sorted by OZ.
    ''' </summary>
    Public Function GetPositionen() As List(Of LVPosition)
        Dim result As New List(Of LVPosition)
        For Each element As LVPosition In m_lv.Values
            result.Add(element)
        Next
        Return result
    End Function

End Class
