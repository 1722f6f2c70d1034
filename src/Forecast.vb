' Keeps a forecast quantity for each bill-of-quantities position, keyed by its GAEB ordinal
' number, and moves these figures between an LV, summed Aufmaß data and an Excel forecast sheet. A
' forecast is seeded from an LV or read back from the sheet. If a workbook is attached, the sheet
' is read through interop; otherwise it is read from the file through an ADODB connection.
' SynchronisiereForecastMitLV then aligns the positions with the LV, and AufmassDatenHinzufügen
' merges summed Aufmaß quantities into them. PrintToWorksheet rebuilds the sheet with formulas,
' totals and an editable forecast column. Reader and writer share one layout: position in column
' A, forecast quantity in G, total Aufmaß in I, and Aufmaß k as a quantity/value pair starting at
' column 11 + 2·(k − 1).
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports ADODB

''' <summary>
''' Only the file name goes through XML serialization via ReadXml and WriteXml; the position table
''' and the workbook reference are not written.
''' </summary>
<Serializable()> _
Public Class Forecast
    Implements IXmlSerializable


    ''' <summary>
    ''' Maps the GAEB ordinal number string to its ForecastPosition. Keys are unique, so a second
    ''' sheet row with the same OZ is rejected by Hashtable.Add and reported, and the first row's
    ''' data is kept.
    ''' </summary>
    Protected m_forecast As Hashtable
    ''' <summary>
    ''' File name, the only state that is written to and read from XML.
    ''' </summary>
    Protected m_dateiname As String
    ''' <summary>
    ''' The attached Excel workbook, or Nothing. Whether it is set decides if Einlesen reads through
    ''' interop or through ADODB.
    ''' </summary>
    Protected m_wb As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Returning Nothing is the usual IXmlSerializable answer when no schema is supplied.
    ''' </summary>
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads exactly one element named Dateiname, matching what WriteXml writes; the position table
    ''' is not touched.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        m_dateiname = reader.ReadElementString("Dateiname")
    End Sub

    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        writer.WriteElementString("Dateiname", m_dateiname)
    End Sub

    ''' <summary>
    ''' Starts with an empty position table. XmlSerializer needs this parameterless constructor
    ''' before it calls ReadXml.
    ''' </summary>
    Public Sub New()
        m_forecast = New Hashtable
    End Sub

    ''' <summary>
    ''' Seeds one entry per distinct GAEB OZ of the LV. When the LV lists an OZ twice, the first
    ''' occurrence wins, because the ContainsKey check skips later ones.
    ''' </summary>
    Public Sub New(ByRef i_lv As LV)
        m_forecast = New Hashtable

        'Füllen mit OZs aus dem LV
        For Each position In i_lv.GetPositionen
            If Not m_forecast.ContainsKey(position.OZGAEB) Then
                Dim pos As New ForecastPosition()
                pos.OZGAEB = position.OZGAEB
                ' The GAEB and the formatted OZ are both stored, so PrintToWorksheet can fall back
                ' to OZFormat if reformatting the GAEB form throws.
                pos.OZFormat = position.OZFormat

                'Menge wird übernommen, damit Forecast beim ersten Mal nicht komplett manuell eingegeben werden muss
                pos.ForecastMenge = position.MengeLV

                'Hinzufügen
                m_forecast.Add(position.OZGAEB, pos)
            End If
        Next

    End Sub

#Region "Workbook, Kontrolle offen"

    ''' <summary>
    ''' Setting the workbook reformats its number columns at once through ZahlenFormatieren.
    ''' Assigning Nothing only detaches it, since ZahlenFormatieren does nothing without a workbook.
    ''' </summary>
    Public Property Workbook() As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return m_wb
        End Get
        Set(ByVal Value As Microsoft.Office.Interop.Excel.Workbook)
            m_wb = Value

            'Zahlen formatieren, falls bereits Daten eingelesen wurden, aber das WB noch nicht offen war
            ZahlenFormatieren()
        End Set
    End Property

    ''' <summary>
    ''' True while a workbook is attached; Einlesen uses this to pick the interop reader over the
    ''' ADODB reader.
    ''' </summary>
    Public Function IstOffen() As Boolean
        Return Not m_wb Is Nothing
    End Function

#End Region

#Region "Aufmaßdaten zuordnen if*"
    ''' <summary>
    ''' Passes the raw Aufmaß data through three nested summing stages (row/column, room, sheet),
    ''' each wrapping the previous one, and evaluates only the outermost stage. Each result row
    ''' carries an Aufmaß number, a GAEB OZ and a quantity, which are written into the matching
    ''' forecast position.
    ''' </summary>
    Public Sub AufmassDatenHinzufügen(ByRef i_daten As AbstrakteDatensammlung)

        Dim Summiererzeilespalte As AbstrakteDatensammlung = New SummiereZeileSpalte(i_daten)
        Dim Summiererraum As AbstrakteDatensammlung = New SummiereRaum(Summiererzeilespalte)
        Dim Summiererblatt As New SummiereBlatt(Summiererraum)

        'Aufmass je Leistungsposition zusammenfassen
        Summiererblatt.Auswerten()

        'Ergebnis hineinschreiben
        Dim daten As List(Of AuswertePosition) = Summiererblatt.GetDaten

        ' Rows without a GAEB OZ are skipped, and a missing quantity becomes 0. For example, a row
        ' with Aufmaß number 2, OZ key X and quantity 12.5 calls SetzeAufmaßMenge(2, 12.5) on
        ' position X.
        For Each pos In daten

            '****IF****
            Dim ifAufmaßNummer As Integer = pos.GetAttribut(Of AttributAufmaßNummer).Wert
            Dim ifAufmaßMenge As Double = 0
            Dim ifAufmaßOZ As String = ""
            If Not pos.GetAttribut(Of AttributOrdnungszahlGAEB) Is Nothing Then
                ifAufmaßOZ = pos.GetAttribut(Of AttributOrdnungszahlGAEB).Wert
            End If
            If Not pos.GetAttribut(Of AttributMengeAufmaß) Is Nothing Then
                ifAufmaßMenge = pos.GetAttribut(Of AttributMengeAufmaß).Wert
            End If

            '****FIND Position im Aufmaß zur AufmaßOZ****
            If Not ifAufmaßOZ = "" Then
                ' The OZ is used directly as the hashtable key, so it has to be the GAEB form that
                ' the constructor and the readers store, not the formatted form.
                CType(m_forecast.Item(ifAufmaßOZ), ForecastPosition).SetzeAufmaßMenge(ifAufmaßNummer, ifAufmaßMenge)
            End If

        Next

    End Sub
#End Region

#Region "Synchronisation mit LV"
    ''' <summary>
    ''' Order matters. The sheet is read first, which clears the table; then LV positions missing
    ''' from it are added; then positions the LV no longer contains are dropped. Afterwards the key
    ''' set equals the LV's set of GAEB OZs. i_anz_aufmasse sets how many Aufmaß columns the
    ''' closed-file reader fetches.
    ''' </summary>
    Public Sub SynchronisiereForecastMitLV(ByRef i_dateinameMitPfad As String, ByRef i_lv As LV, ByRef i_formatter As OZFormatter, ByRef i_anz_aufmasse As Integer, ByRef i_fehlerliste As List(Of String))
        '** Lese das Forecast aus **'
        Einlesen(i_dateinameMitPfad, i_formatter, i_anz_aufmasse, i_fehlerliste)

        '** Ergänze LV-Positionen, die nicht im Forecast aufgeführt sind **'
        For Each lvPosition In i_lv.GetPositionen
            ' Added positions keep ForecastPosition's default forecast quantity, unlike the LV
            ' constructor, which copies MengeLV.
            If Not m_forecast.ContainsKey(lvPosition.OZGAEB) Then
                Dim forecastpos = New ForecastPosition
                forecastpos.OZGAEB = lvPosition.OZGAEB
                forecastpos.OZFormat = lvPosition.OZFormat
                m_forecast.Add(lvPosition.OZGAEB, forecastpos)
            End If
        Next

        '** Entferne Forecast-Positionen, die nicht im LV auftauchen **'
        Dim liste_OZs_zu_entfernen = New List(Of String)

        ' Keys are collected first and removed in a second loop, because a Hashtable must not be
        ' modified while its Values are being enumerated.
        For Each pos As ForecastPosition In m_forecast.Values
            If Not i_lv.EnthältOZGAEB(pos.OZGAEB) Then
                'Wenn in Forecast nicht im LV vorhanden -> Logeintrag und Marker zum Löschen
                If Not pos.ForecastMenge = 0 Then
                    i_fehlerliste.Add("Die Position " & pos.OZFormat & " ist im Forecast vorhanden, aber nicht im LV und wird aus dem Forecast gelöscht!")
                End If
                liste_OZs_zu_entfernen.Add(pos.OZGAEB)
            End If
        Next

        For Each OZ In liste_OZs_zu_entfernen
            m_forecast.Remove(OZ)
        Next

    End Sub
#End Region

#Region "Einlesen"
    ''' <summary>
    ''' Both readers clear the table first, so anything added before, such as Aufmaß data, is lost
    ''' unless it is added again after reading.
    ''' </summary>
    Private Sub Einlesen(ByRef i_dateinameMitPfad As String, ByRef i_formatter As OZFormatter, ByRef i_anz_aufmasse As Integer, ByRef strFehlerliste As List(Of String))
        If IstOffen() Then
            EinlesenOffen(i_formatter, strFehlerliste)
        Else
            EinlesenGeschlossen(i_dateinameMitPfad, i_formatter, i_anz_aufmasse, strFehlerliste)
        End If
    End Sub

    ''' <summary>
    ''' Reads the closed file through ADODB into a two-dimensional array, validates each OZ with the
    ''' formatter, and fills the table with forecast and Aufmaß quantities. Problems go to the error
    ''' list instead of stopping the read.
    ''' </summary>
    Private Sub EinlesenGeschlossen(ByRef i_dateinameMitPfad As String, ByRef i_formatter As OZFormatter, ByRef i_anz_aufmasse As Integer, ByRef i_fehlerListe As List(Of String))
        m_forecast.Clear()
        Dim nachrichtensteuerung As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance()

        'Einlesen
        nachrichtensteuerung.SendeDebugNachricht("ForecastEinlesenGeschlossen", "Versuche ADODB-Verbindung aufzubauen", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Dim connection As New ADODBVerbindung(i_dateinameMitPfad)
        nachrichtensteuerung.SendeDebugNachricht("ForecastEinlesenGeschlossen", "ADODB-Verbindung steht", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        Dim row_max As Integer = connection.LetzteBelegteZeile("")
        ' An empty forecast file, as a project without an LV has, reads as an empty forecast.
        If row_max < 2 Then
            connection.Close()
            Return
        End If

        ' Fetches from sheet row 2 across 8 + 2·n + 1 columns, where n = i_anz_aufmasse. For n = 2
        ' that is 13 columns, A to M, which reaches the quantity column of the last Aufmaß (K for
        ' Aufmaß 1, M for Aufmaß 2).
        Dim bereich As New AufmaßLayout.Zellbereich(2, 1, row_max, 8 + i_anz_aufmasse * 2 + 1)
        Dim werte As Object(,) = connection.LeseBereich("", bereich)
        connection.Close()

        ' The first array dimension runs over columns and the second over rows, both from 0. The
        ' loop starts at index 1, so the first fetched row (sheet row 2, the lower header row) is
        ' skipped.
        Dim i_max As Integer = werte.GetUpperBound(1)

        For zeile As Integer = 1 To i_max
            Dim Forecast_ZeilenPosition As New ForecastPosition()
            Dim formattedOZ As String

            ' Empty cells arrive as Nothing or DBNull, and both count as an empty OZ. Rows without
            ' an OZ, such as total rows, are ignored.
            If (Not werte(0, zeile) Is Nothing AndAlso Not TypeOf (werte(0, zeile)) Is System.DBNull) Then
                formattedOZ = werte(0, zeile).ToString.Trim
            Else
                formattedOZ = ""
            End If


            If Not formattedOZ = "" Then
                ' An OZ that fails the formatter's check is reported with its row index and
                ' skipped.
                If Not i_formatter.CheckFormattedOZ(formattedOZ) Then
                    i_fehlerListe.Add("Zeile " & zeile.ToString & ": " & Nachrichtensteuerung.FehlertextFalschesOZFormat(formattedOZ, i_formatter))
                Else
                    ' Converting to GAEB and back normalises the OZ text, so the stored OZFormat
                    ' is the formatter's spelling rather than the raw cell text.
                    Dim OZ As String = i_formatter.Formatted2GAEB(formattedOZ, False)
                    Forecast_ZeilenPosition.OZFormat = i_formatter.GAEB2Formatted(OZ)
                    Forecast_ZeilenPosition.OZGAEB = OZ

                    'Forecast-Menge eintragen
                    If Not werte(6, zeile) Is Nothing AndAlso Not TypeOf (werte(6, zeile)) Is System.DBNull Then
                        Forecast_ZeilenPosition.ForecastMenge = Convert.ToDouble(werte(6, zeile))
                    Else
                        Forecast_ZeilenPosition.ForecastMenge = 0
                    End If


                    'Aufmaßeinträge eintragen
                    For Spalte As Integer = 10 To werte.GetUpperBound(0) Step 2
                        If Not werte(Spalte, zeile) Is Nothing AndAlso Not TypeOf (werte(Spalte, zeile)) Is System.DBNull Then
                            'Wert und Kommentar
                            Forecast_ZeilenPosition.SetzeAufmaßMenge((Spalte - 10) / 2 + 1, Convert.ToDouble(werte(Spalte, zeile)))
                        End If
                    Next

                    'Forecast_ZeilenPosition in Forecast eintragen, wenn nicht schon existent
                    'Hash-Index ist OZGAEB
                    Try
                        ' A duplicate OZ makes Hashtable.Add throw ArgumentException. The first
                        ' row is kept, and the duplicate is logged both to the error list and as a
                        ' debug message.
                        m_forecast.Add(Forecast_ZeilenPosition.OZGAEB, Forecast_ZeilenPosition)
                    Catch ex As ArgumentException
                        i_fehlerListe.Add("Zeile " & zeile.ToString & ", Position " & formattedOZ & ": " & ex.Message)
                        nachrichtensteuerung.SendeDebugNachricht("Forecast über SQL", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
                    End Try

                End If 'Check OZ Format
            End If 'OZ nicht leer
        Next 'Zeileniteration
    End Sub

    ''' <summary>
    ''' Reads sheet 1 of the attached workbook through interop, from row 3 down to the last filled
    ''' cell in column A. Rows 1 and 2 are the two header rows PrintToWorksheet writes.
    ''' </summary>
    Private Sub EinlesenOffen(ByRef formatter As OZFormatter, ByRef i_strFehlerliste As List(Of String))
        Dim zaehler As Integer
        Dim Forecast_ZeilenPosition As ForecastPosition
        Dim GAEB_OZ As String
        Dim formated_oz As String
        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet

        'Mathematisches Hashmap-Prinzip
        m_forecast.Clear()
        Dim aktuellesLV As New LV

        zaehler = 0
        With m_wb
            xlSheet = DirectCast(m_wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' The upper bound is the row that End(xlUp) reaches from the bottom of column A, i.e.
            ' the lowest non-empty cell in that column.
            For zeile As Integer = 3 To xlSheet.Cells(xlSheet.Rows.Count, 1).End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row 'Header ist len 2

                Forecast_ZeilenPosition = New ForecastPosition
                'Nicht alle Zeilen müssen eine OZ haben. Zum Beispiel die Mengensummen am Ende des Forecasts
                If TypeOf xlSheet.Cells(zeile, 1).Value() Is String Then
                    formated_oz = WorksheetFunktionen.GetCellValueAsString(m_wb.Sheets(1), zeile, 1).Trim

                    If Not formated_oz = "" Then

                        'Prüfen ob OZ-Format noch richtig
                        If Not formatter.CheckFormattedOZ(formated_oz) Then
                            i_strFehlerliste.Add("Zeile " & zeile.ToString & ": " & Nachrichtensteuerung.FehlertextFalschesOZFormat(formated_oz, formatter))
                        Else
                            GAEB_OZ = formatter.Formatted2GAEB(formated_oz, False)
                            zaehler = zaehler + 1


                            Forecast_ZeilenPosition.OZFormat = formatter.GAEB2Formatted(GAEB_OZ) 'Formatierung geht einfacher als Hinzufügen, da immer am Anfang eine 0 angehängt wird
                            Forecast_ZeilenPosition.OZGAEB = GAEB_OZ
                            ' The forecast quantity comes from sheet column G (7), the same column
                            ' the ADODB reader reads at index 6.
                            Forecast_ZeilenPosition.ForecastMenge = WorksheetFunktionen.GetCellValueAsDouble(m_wb.Sheets(1), zeile, 7)

                            'Aufmaßeinträge eintragen
                            For Spalte As Integer = 11 To xlSheet.Cells(zeile, xlSheet.Columns.Count).End(Microsoft.Office.Interop.Excel.XlDirection.xlToLeft).Column Step 2
                                Forecast_ZeilenPosition.SetzeAufmaßMenge((Spalte - 11) / 2 + 1, WorksheetFunktionen.GetCellValueAsDouble(xlSheet.Cells(zeile, Spalte)))
                            Next

                            'Forecast_ZeilenPosition in Forecast eintragen, wenn nicht schon existent

                            'Hash-Index ist OZGAEB
                            Try
                                ' Duplicates are handled as in EinlesenGeschlossen, but only the
                                ' error list receives the message.
                                m_forecast.Add(Forecast_ZeilenPosition.OZGAEB, Forecast_ZeilenPosition)
                            Catch ex As ArgumentException
                                i_strFehlerliste.Add("Zeile " & zeile.ToString & ", Position " & formated_oz & ": " & ex.Message)
                            End Try

                        End If 'Check OZ Format
                    End If 'OZ nicht leer
                End If 'OZ nicht Premium, nicht zwischenzeile, nicht Leerzeile
            Next 'Zeileniteration

            xlSheet = Nothing
        End With
    End Sub
#End Region

#Region "Dateiname"
    Public Property Dateiname() As String
        Get
            Return m_dateiname
        End Get
        Set(ByVal Value As String)
            m_dateiname = Value
        End Set
    End Property
#End Region

#Region "Checks enthalten Position"
    ''' <summary>
    ''' Hashtable.Contains throws for a Nothing key; the catch turns that, and any other exception,
    ''' into False.
    ''' </summary>
    Public Function EnthältOZGAEB(ByRef i_oz As String) As Boolean
        Try
            Return m_forecast.Contains(i_oz)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts the formatted OZ to GAEB first. If that conversion throws, the position is reported
    ''' as absent.
    ''' </summary>
    Public Function EnthältOZFormatiert(ByRef i_oz As String, ByRef i_formatter As OZFormatter) As Boolean
        Try
            Return m_forecast.Contains(i_formatter.Formatted2GAEB(i_oz, False))
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "Ausgabe"
    ''' <summary>
    ''' Rebuilds the whole sheet from the table. It clears the used range, writes all rows in one
    ''' array assignment, then adds formulas, totals, optional discount rows, formatting and cell
    ''' locking. Nothing happens when the forecast is empty, so an existing sheet stays as it is.
    ''' Every key is looked up in i_lv, which SynchronisiereForecastMitLV makes match the table.
    ''' </summary>
    Public Sub PrintToWorksheet(ByRef xlSheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_lv As LV, ByRef i_formatter As OZFormatter, ByRef i_anz_aufmaße As Integer, ByVal i_rabatt As Double)


        '*******Prüfe, OB Forecast auch Einträge hat*******
        If m_forecast.Count <> 0 Then

            'Clear
            Try
                xlSheet.UsedRange.Delete() 'Aktives Blatt in Excel leeren
            Catch
                xlSheet.Unprotect() 'Ohne Unprotect klappt das Löschen nicht, da dann alte Formelintegrität gestört wird
                xlSheet.UsedRange.Delete() 'Aktives Blatt in Excel leeren
            End Try


            '*******Eintragen*******

            'Kopfzeilen 1 & 2 der Aufmaßblöcke
            Dim aufmaßblöcke_header(,) As String = New String(2, 4) {}
            ' The array is 3×5, but only rows 0–1 and columns 0–3 reach the sheet, as range G1:J2.
            ' G1 holds Voraussichtlich above Menge in G2 and Wert in H2; I1 holds Gesamtaufmaß
            ' above Menge in I2 and Wert in J2.
            aufmaßblöcke_header(1, 0) = "Menge"
            aufmaßblöcke_header(1, 1) = "Wert"
            aufmaßblöcke_header(0, 0) = "Voraussichtlich"
            aufmaßblöcke_header(1, 2) = "Menge"
            aufmaßblöcke_header(1, 3) = "Wert"
            aufmaßblöcke_header(0, 2) = "Gesamtaufmaß"

            'Kopfzeile des Blatts
            Dim blatt_header As String(,) = New String(1, 6) {}
            ' Only row 0 of this 2×7 array is used; it lands in A2:F2.
            blatt_header(0, 0) = "Position"
            blatt_header(0, 1) = "Kurzbezeichnung"
            blatt_header(0, 2) = "Anzahl"
            blatt_header(0, 3) = "Einheit"
            blatt_header(0, 4) = "Einzelpreis"
            blatt_header(0, 5) = "Gesamtpreis"


            'Auslesen aus Forecast, Sortieren und Sortiertes Ausgeben
            '********Ausgabe-Vorbereitung************
            'Sortieren
            Dim keys_forecast(m_forecast.Count - 1) As String
            ' The array holds Count + 2 rows. Rows 0 and 1 stay empty for the headers, and array
            ' column j holds sheet column j + 1.
            Dim daten_ausgabe As String(,) = New String(m_forecast.Count + 1, 10 + i_anz_aufmaße * 2) {} 'Geht mit Einlesen(Einlesen_rein) direkt rein, da nicht mehr gesplittet

            Dim LV_daten As LVPosition

            ' The keys are copied and sorted as strings, so rows come out in the text order of the
            ' GAEB OZ rather than in hashtable order.
            m_forecast.Keys.CopyTo(keys_forecast, 0)
            Array.Sort(keys_forecast)


            '********Daten erstellen************
            Dim forecast_item As ForecastPosition
            ' Array row 2 is sheet row 3, the first data row.
            Dim zaehler As Integer = 2 'Startzeile
            For Each schlüssel In keys_forecast 'OZGAEB
                '------Konvertieren in Array------
                forecast_item = CType(m_forecast.Item(schlüssel), ForecastPosition)

                'Position (= OZGAEB)
                Try 'falls Bug gefixt ist (ist ja immer noch nicht behoben!!!), als Workaround, wenn WB bereits offen
                    ' If formatting from GAEB throws, the OZFormat stored when the position was
                    ' read or seeded is used instead. With no stored OZFormat, the exception is
                    ' rethrown.
                    daten_ausgabe(zaehler, 0) = i_formatter.GAEB2Formatted(forecast_item.OZGAEB)
                Catch ex As Exception 'Fiese Lösung
                    If Not forecast_item.OZFormat Is Nothing Then
                        daten_ausgabe(zaehler, 0) = forecast_item.OZFormat
                    Else
                        Throw ex
                    End If
                End Try

                'Kurzbezeichnung, Anzahl, ...
                LV_daten = i_lv.StringGAEBToPosition(forecast_item.OZGAEB)
                ' Array columns 1–5 (sheet B–F) come from the LV position: short text, LV
                ' quantity, unit, unit price and total price. They are written as text and turned
                ' into numbers later by TextToColumns.
                daten_ausgabe(zaehler, 1) = LV_daten.KurzText
                daten_ausgabe(zaehler, 2) = LV_daten.MengeLV.ToString
                daten_ausgabe(zaehler, 3) = LV_daten.Einheit
                daten_ausgabe(zaehler, 4) = LV_daten.Einzelpreis.ToString
                daten_ausgabe(zaehler, 5) = LV_daten.Gesamtpreis.ToString

                'Forecast-Menge
                daten_ausgabe(zaehler, 6) = forecast_item.ForecastMenge.ToString

                Dim aufmaßmenge_gesamt As Double = 0
                '------Mengen aus Aufmaßsuche neu eintragen------
                'Aufmaßmenge
                For Each aufmaßindex As Integer In forecast_item.AufmaßMengen.Keys
                    daten_ausgabe(zaehler, 8 + aufmaßindex * 2) = forecast_item.AufmaßMengen(aufmaßindex).ToString
                    aufmaßmenge_gesamt += forecast_item.AufmaßMengen(aufmaßindex)
                Next

                'Gesamtmenge aufsummieren und eintragen
                daten_ausgabe(zaehler, 8) = aufmaßmenge_gesamt.ToString

                zaehler += 1
            Next


            '**Block zum Eintragen**
            With xlSheet
                'Spaltenanzahl
                Dim spaltenanzahl As Integer = i_anz_aufmaße * 2 + 10

                ' Writes the whole block in one interop call. Rows 1–2 are empty at this point and
                ' receive their headers further down, after this write.
                .Range(.Cells(1, 1), .Cells(m_forecast.Count + 2, spaltenanzahl)).Value = daten_ausgabe

                .Columns(3).TextToColumns() 'Workaround: wenn Zellen als Text formatiert und als Text eingetragen werden, ändert sich das Format nicht
                .Columns(5).TextToColumns()
                .Columns(6).TextToColumns()
                .Columns(7).TextToColumns()
                .Columns(9).TextToColumns()


                '**Formatieren**
                'Rahmen
                Dim letzte_zeile As Integer
                ' letzte_zeile is the lowest filled cell in column A, i.e. the last position row.
                ' The total rows are added below it later and write nothing into column A.
                letzte_zeile = .Cells(.Rows.Count, 1).End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row
                With .Rows(("1:" & letzte_zeile)).Columns("A:" & AufmaßLayout.KonvSpaltenNrInBuchstabe(spaltenanzahl))
                    'Gesamtrahmen
                    With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal)
                        .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
                        .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    End With
                    With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical)
                        .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
                        .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
                    End With
                    .BorderAround(Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous, Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin, Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic)
                    'Interior hellgrau
                    .Interior.ColorIndex = 15

                End With

                'Formate und Formeln
                With .Range(.Cells(3, 7), .Cells(letzte_zeile, 7)) 'Voraussichtliche Menge
                    ' Column G is the forecast quantity that users edit; it is the only range
                    ' unlocked at the end.
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString

                End With
                With .Range(.Cells(3, 8), .Cells(letzte_zeile, 8)) '= Forecast * LV Einheit
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    ' Assigning one relative formula to the whole range makes Excel shift it per
                    ' row, so row 4 gets =$E4*G4. The forecast value is unit price times forecast
                    ' quantity, with the price column E held fixed by $.
                    .Formula = "=$E3*G3"

                End With

                With .Cells(letzte_zeile + 1, 6) '= ZS von F3 bis F"letztezeilengesamtpreis"
                    ' The total row is letzte_zeile + 1. With positions in rows 3–20, F21 gets
                    ' =sum(F3:F20).
                    .Formula = "=sum(F3:F" + letzte_zeile.ToString + ")" 'exkl. Kommentarzeile
                    .Font.Bold = True
                End With

                ' Same total for the forecast value column H.
                With .Cells(letzte_zeile + 1, 8) '= ZS von F3 bis F"letztezeilengesamtpreis"
                    .Formula = "=sum(H3:H" + letzte_zeile.ToString + ")" 'exkl. Kommentarzeile
                    .Font.Bold = True
                End With

                ' With this user setting on, two more rows follow the totals. A discount row
                ' (letzte_zeile + 2) and a net-total row (letzte_zeile + 3) are added for F, H, J
                ' and, in the loop below, for each Aufmaß value column.
                If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                    'Kommentare einsetzen (Preise vor Rabatt, Rabatt (letzte Zeile), Preise nach Rabatt)
                    'vor Rabatt
                    With .Cells(letzte_zeile + 2, 6)
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        ' The discount is inserted as a literal, with commas swapped for dots
                        ' because Formula expects the invariant decimal separator. With i_rabatt
                        ' 2,5 and totals in row 21 this gives =F21*2.5/100*(-1), a negative
                        ' amount.
                        .Formula = "=F" & (letzte_zeile + 1).ToString & "*" & i_rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Font.Bold = True
                    End With
                    With .Cells(letzte_zeile + 2, 8)
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        .Formula = "=H" & (letzte_zeile + 1).ToString & "*" & i_rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Font.Bold = True
                    End With

                    'Rabatt
                    With .Cells(letzte_zeile + 1, 5)
                        .Value = "Summe"
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .ShrinkToFit = False
                    End With
                    With .Cells(letzte_zeile + 2, 10)
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        .Formula = "=J" & (letzte_zeile + 1).ToString & "*" & i_rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Font.Bold = True
                    End With
                    With .Cells(letzte_zeile + 2, 5)
                        ' The label uses i_rabatt unchanged, so it shows the current culture's
                        ' decimal separator.
                        .Value = "Projektrabatt " & i_rabatt.ToString & "%"
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .ShrinkToFit = False
                    End With

                    'danach
                    With .Cells(letzte_zeile + 3, 6)
                        ' Net total = total plus the negative discount, e.g. =F21+F22 in F23, with
                        ' a double bottom border.
                        .Formula = "=F" & (letzte_zeile + 1).ToString & "+F" & (letzte_zeile + 2).ToString
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
                    End With
                    With .Cells(letzte_zeile + 3, 8)
                        .Formula = "=H" & (letzte_zeile + 1).ToString & "+H" & (letzte_zeile + 2).ToString
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
                    End With
                    With .Cells(letzte_zeile + 3, 10)
                        .Formula = "=J" & (letzte_zeile + 1).ToString & "+J" & (letzte_zeile + 2).ToString
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
                    End With
                    With .Cells(letzte_zeile + 3, 5)
                        .Value = "Gesamtsumme"
                        .Font.Bold = True
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                        .ShrinkToFit = False
                    End With
                End If


                ' Same per-row formula for the total Aufmaß value: J = E × I, e.g. =$E3*I3.
                With .Range(.Cells(3, 10), .Cells(letzte_zeile, 10)) '= Gesamtaufmaß * LV Einheit
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    .Formula = "=$E3*I3"
                End With

                With .Cells(letzte_zeile + 1, 10) '= ZS von F3 bis F"letztezeilengesamtpreis"
                    .Formula = "=sum(J3:J" + letzte_zeile.ToString + ")" 'exkl. Kommentarzeile
                    .Font.Bold = True
                End With

                'Rahmen
                With .Range(.Cells(1, 9), .Cells(letzte_zeile, 10))
                    .BorderAround(Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous, Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium, Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic)
                End With
                .Rows("1:2").Font.Bold = True
                .Range(.Cells(1, 7), .Cells(2, spaltenanzahl)).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter


                'Aufmaßblöcke
                For Spalte As Integer = 11 To spaltenanzahl Step 2


                    Try
                        ' TextToColumns turns the text quantities into numbers; any exception it
                        ' throws here is swallowed.
                        .Columns(Spalte).TextToColumns()
                    Catch
                    End Try
                    With .Range(.Cells(1, Spalte), .Cells(1, Spalte + 1))
                        .Merge()
                        .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                        ' & binds looser than arithmetic, so (Spalte − 11) / 2 + 1 is computed
                        ' before concatenation; Spalte 13 gives "Aufmaß 2".
                        .Value = ("Aufmaß " & (Spalte - 11) / 2 + 1)
                    End With
                    With .Range(.Cells(1, Spalte), .Cells(letzte_zeile, Spalte + 1))
                        .BorderAround(Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous, Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium, Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic)
                    End With


                    'Menge
                    .Cells(2, Spalte).Value = "Menge"

                    With .Range(.Cells(3, Spalte), .Cells(letzte_zeile, Spalte)) 'Triviale Formel, da Werte Direkt eingesetzt werden
                        .ColumnWidth = 8
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                    End With

                    'Wert
                    .Cells(2, Spalte + 1).Value = "Wert"

                    With .Range(.Cells(3, Spalte + 1), .Cells(letzte_zeile, Spalte + 1))
                        .ColumnWidth = 8
                        .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                        ' The value column is unit price times this Aufmaß's quantity, e.g.
                        ' =$E3*K3 for the first pair, shifted per row by Excel.
                        .Formula = "=$E3*" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte) & "3"
                    End With


                    'Summen-Errechnen
                    With .Cells(letzte_zeile + 1, Spalte + 1)
                        ' Column total in the row below the last position, e.g. =sum(L3:L20) in
                        ' L21.
                        .Formula = "=sum(" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte + 1) & "3:" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte + 1) & letzte_zeile.ToString & ")" 'exkl. Kommentarzeile
                        .Font.Bold = True
                    End With

                    ' Discount and net total for this Aufmaß value column, built the same way as
                    ' those for F, H and J.
                    If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                        'Kommentare einsetzen (Preise vor Rabatt, Rabatt (letzte Zeile), Preise nach Rabatt)
                        'vor Rabatt
                        With .Cells(letzte_zeile + 2, Spalte + 1)
                            .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                            .Formula = "=" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte + 1) & (letzte_zeile + 1).ToString & "*" & i_rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                            .Font.Bold = True
                        End With

                        'danach
                        With .Cells(letzte_zeile + 3, Spalte + 1)
                            .Formula = "=" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte + 1) & (letzte_zeile + 1).ToString & "+" & AufmaßLayout.KonvSpaltenNrInBuchstabe(Spalte + 1) & (letzte_zeile + 2).ToString
                            .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                            .Font.Bold = True
                            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                            .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
                        End With
                    End If

                Next

                '******Zweite Kopfzeile Einfügen******
                With .Range(.Cells(2, 1), .Cells(2, 6))
                    ' Written after the data block, because the block's empty rows 0–1 would
                    ' otherwise blank these headers.
                    .Value = blatt_header
                    .Font.Bold = True
                End With

                'Spaltenbreiten der ersten 6 Spalten immer gleich
                'Spalte 1: Text
                With .Columns("A")
                    .ColumnWidth = 10
                    ' Text format keeps column A entries as text. The interop reader only accepts
                    ' string cells in column A as an OZ.
                    .NumberFormat = "@"
                End With
                'Spalte 2: Text
                With .Columns("B")
                    .ColumnWidth = 70
                    .NumberFormat = "@"
                End With
                'Spalte 3,4,: Zahlen 10
                With .Columns("C")
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                End With
                With .Columns("D")
                    .ColumnWidth = 8
                    .NumberFormat = "General"
                End With
                'Spalte 5, 6, Zahlen mit Nachkommastellen
                With .Columns("E")
                    .ColumnWidth = 11
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                End With
                With .Columns("F")
                    .ColumnWidth = 12
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                End With

                'Spalte 1&2
                With .Range(.Cells(1, 7), .Cells(2, 10))
                    ' Places the Voraussichtlich and Gesamtaufmaß headers into G1:J2 as described
                    ' where the array is built.
                    .Value = aufmaßblöcke_header
                    .Font.Bold = True
                End With
                'Spalte 3
                With .Columns("G")
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                End With
                'Spalte 4
                With .Columns("H")
                    .ColumnWidth = 11
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                End With
                'Spalte 3
                With .Columns("I")
                    .ColumnWidth = 8
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                End With
                'Spalte 4
                With .Columns("J")
                    .ColumnWidth = 11
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                End With

                'Z1S6 und Z1S7 zusammenlegen und rahmen
                With .Range(.Cells(1, 7), .Cells(1, 8))
                    ' Merges G1:H1 so the Voraussichtlich header spans its quantity/value pair;
                    ' I1:J1 is merged the same way for Gesamtaufmaß.
                    .Merge()
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End With
                With .Range(.Cells(1, 9), .Cells(1, 10))
                    .Merge()
                    .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End With


                '*offen lassen: Eingabefelder*
                With .Rows(("1:" & letzte_zeile)).Columns("A:" & AufmaßLayout.KonvSpaltenNrInBuchstabe(spaltenanzahl))
                    ' Fits column A to its content, then frames the forecast block G:H within the
                    ' table rows.
                    .Columns("A").AutoFit()
                    .Columns("G:H").BorderAround(Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous, Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium, Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic)

                    ' Locks every table cell except the forecast quantities G3:G{letzte_zeile},
                    ' which are unlocked and recoloured as input fields. Locking only takes effect
                    ' once the sheet is protected.
                    .Locked = True
                    With .Columns("G").Rows("3:" & letzte_zeile.ToString)

                        .Interior.ColorIndex = 0
                        .Locked = False
                    End With
                End With
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reapplies the number formats to sheet 1 of the attached workbook. Workbook structure and
    ''' sheet content protection are lifted if present and restored afterwards, so the formats can
    ''' be set even on a protected sheet.
    ''' </summary>
    Public Sub ZahlenFormatieren()
        If Not m_wb Is Nothing Then
            Dim strukturgeschützt As Boolean = m_wb.ProtectStructure()
            If strukturgeschützt Then
                m_wb.Unprotect()
            End If

            Dim wks As Microsoft.Office.Interop.Excel.Worksheet = m_wb.Sheets(1)
            Dim inhaltsGeschützt As Boolean = wks.ProtectContents
            If inhaltsGeschützt Then
                wks.Unprotect()
            End If

            '* ZAHLENFORMAT * Menge 3 Nachkomma * Preis 2 Nachkomma
            wks.Columns("C").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
            wks.Columns("E:F").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
            ' From G onward, odd columns get the quantity format and even columns from H get the
            ' price format, matching G/H, I/J and each Aufmaß pair. The upper bound is
            ' UsedRange.Columns.Count.
            For c As Integer = 7 To wks.UsedRange.Columns.Count Step 2 'Aufmaßmengen
                wks.Columns(c).NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
            Next
            For c As Integer = 8 To wks.UsedRange.Columns.Count Step 2 'Aufmaßpreise
                wks.Columns(c).NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
            Next

            If inhaltsGeschützt Then
                ' Restores content protection only when it was on before the formatting.
                wks.Protect(Contents:=True)
            End If
            wks = Nothing

            If strukturgeschützt Then
                ' Restores workbook structure protection only when it was on at entry.
                m_wb.Protect()
            End If
        End If
    End Sub
#End Region

End Class
