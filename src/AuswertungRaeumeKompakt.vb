' Writes a per-room evaluation of a data collection into an Excel worksheet: the input is wrapped
' in a chain of summing decorators, evaluated, merged and copied, then wrapped by LVRLDekorierer
' and evaluated again. The positions are sorted by room and ordinal number, copied into a
' two-dimensional array and written to the sheet in one range assignment. Formatting then uses the
' merged cells in column A to find room blocks, totals column G, optionally adds a discount, and
' ends with header, footer and page setup.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

Public Class AuswertungRäumeKompakt
    Inherits Auswertung

    Public Overrides Function Beschreibung() As String
        Return "nach Räumen und Positionen (kompakt)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return True
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        'Zusammenfassen    
        Dim l_Datensammlung As AbstrakteDatensammlung = New SummiereZeileSpalte(i_datensammlung)
        ' Each step wraps the previous collection, so construction order sets the wrapping order
        ' and the outermost object, ZwischenSummiereGAEBPositionen, is the one evaluated below.
        l_Datensammlung = New SummiereBlatt(l_Datensammlung)
        l_Datensammlung = New SummiereAufmaß(l_Datensammlung)
        'Summendifferenzen erzeugen
        l_Datensammlung = New ZwischenSummiereGAEBPositionen(l_Datensammlung)
        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " + Me.Beschreibung() + " berechnen")
        l_Datensammlung.Auswerten()
        ' Evaluated data and intermediate results are combined by the class-level Merge before
        ' GetCopy; LVRLDekorierer then wraps that copy.
        AbstrakteDatensammlung.Merge(l_Datensammlung.GetDaten(), l_Datensammlung.GetZwischenergebnisse())
        l_Datensammlung = l_Datensammlung.GetCopy()

        'Raumweise layouten
        l_Datensammlung = New LVRLDekorierer(l_Datensammlung)
        l_Datensammlung.Auswerten()

        'formatieren
        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " + Me.Beschreibung() + " formatieren")

        'sortieren

        'erzeuge Ausgabestruktur
        Dim l_AuswerteListe As List(Of AuswertePosition) = l_Datensammlung.GetDaten()

        Dim l_sortierkriterien As List(Of Type) = New List(Of Type)
        ' Sort keys: room number first, then ordinal number; the empty-first comparer puts
        ' positions without a room number ahead of all rooms.
        l_sortierkriterien.Add(GetType(AttributRaumNummer))
        l_sortierkriterien.Add(GetType(AttributOrdnungszahlGAEB))

        Dim l_Comparer As New AuswertePositionComparerLeeresAmAnfang(l_sortierkriterien)
        l_AuswerteListe.Sort(l_Comparer)


        'erzeuge Listenkopf im Arbeitsblatt

        'Ausgabetabelle füllen 
        Dim hilfsstoppuhr As New Stopwatch
        hilfsstoppuhr.Start()
        ' VB array bounds are inclusive, so this is Count + 4 rows by 7 columns: rows 0 to 3 hold
        ' the header, data starts at row 4. E.g. 10 positions give a 14 x 7 array written to
        ' A1:G14.
        Dim werte(l_AuswerteListe.Count + 3, 7 - 1) As Object

        werte(0, 0) = "Objekt:"
        werte(0, 1) = i_projekt.BV1
        werte(1, 1) = i_projekt.BV2
        werte(2, 0) = "Raumnr."
        werte(2, 1) = "Position"
        werte(2, 2) = "Kurztext"
        werte(2, 3) = "Einh"
        werte(2, 4) = "Menge"
        werte(3, 4) = "Aufmaß"
        werte(2, 5) = "Einzelpreis"
        werte(3, 5) = "LV"
        werte(2, 6) = "Gesamtpreis"
        werte(3, 6) = "Aufmaß"

        ' Output row index; it advances only for rows actually written, so skipped headings leave
        ' unused rows at the end of the array, which land on the sheet as empty cells.
        Dim l_ausgabezeiger As Integer = 4
        For Each l_Position As AuswertePosition In l_AuswerteListe
            'alle belegten Spalten werden übertragen
            If Not l_Position.GetAttribut(Of AttributMengeAufmaß) Is Nothing Then
                ' A quantity fills column E; a position with no quantity but a formatted ordinal
                ' number is treated as a heading and skipped entirely, while one with neither gets
                ' an empty cell and is still written.
                werte(l_ausgabezeiger, 4) = l_Position.GetAttribut(Of AttributMengeAufmaß).Wert
            ElseIf Not l_Position.GetAttribut(Of AttributOrdnungszahlFormat) Is Nothing Then
                'keine Mengen, aber Ordnungszahl? - überschrift, überspringen
                Continue For
            Else
                werte(l_ausgabezeiger, 4) = ""
            End If
            'alles, was gleich bleibt und einen Wert hat, kommt von alleine dort hin.
            If Not l_Position.GetAttribut(Of AttributOrdnungszahlFormat) Is Nothing Then
                werte(l_ausgabezeiger, 1) = l_Position.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            Else
                werte(l_ausgabezeiger, 1) = ""
            End If
            If Not l_Position.GetAttribut(Of AttributKurztextLV) Is Nothing Then
                werte(l_ausgabezeiger, 2) = l_Position.GetAttribut(Of AttributKurztextLV).Wert
            Else
                werte(l_ausgabezeiger, 2) = ""
            End If
            If Not l_Position.GetAttribut(Of AttributEinheitLV) Is Nothing Then
                werte(l_ausgabezeiger, 3) = l_Position.GetAttribut(Of AttributEinheitLV).Wert
            Else
                werte(l_ausgabezeiger, 3) = ""
            End If
            If Not l_Position.GetAttribut(Of AttributEinzelpreisLV) Is Nothing Then
                werte(l_ausgabezeiger, 5) = l_Position.GetAttribut(Of AttributEinzelpreisLV).Wert
            Else
                werte(l_ausgabezeiger, 5) = ""
            End If
            ' A missing total price becomes 0 rather than an empty string, keeping column G
            ' numeric for the sum read later.
            If Not l_Position.GetAttribut(Of AttributGesamtpreisAufmaß) Is Nothing Then
                'ein Gesamtpreis - nichts besonderes
                werte(l_ausgabezeiger, 6) = l_Position.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            Else
                'kein Gesamtpreis - 0 rein
                werte(l_ausgabezeiger, 6) = 0
            End If
            ' Column A gets the room number, which the sort has grouped so that equal values sit
            ' in adjacent rows.
            If Not l_Position.GetAttribut(Of AttributRaumNummer) Is Nothing Then
                werte(l_ausgabezeiger, 0) = l_Position.GetAttribut(Of AttributRaumNummer).Wert
            Else
                werte(l_ausgabezeiger, 0) = ""
            End If
            l_ausgabezeiger += 1
        Next
        
        With i_ws
            ' Columns A to D are set to text format before the values arrive, so room and ordinal
            ' numbers are stored as given rather than converted by Excel into numbers or dates.
            .Columns("A:D").NumberFormat = "@"
            .Range(.Cells(1, 1), .Cells(l_AuswerteListe.Count + 4, 7)).Value = werte
        End With

        'verbinde gleiche Zellen
        AuswertungFormatierer.VerbindeGleicheZellenInRange(i_ws, i_ws.Range(i_ws.Cells(5, 1), i_ws.Cells(i_ws.UsedRange.Rows.Count, 1)), False)
        'VerbindeLeere Zellen
        AuswertungFormatierer.VerbindeLeereZellen(i_ws, i_ws.Range(i_ws.Cells(5, 2), i_ws.Cells(i_ws.UsedRange.Rows.Count, 6)), "Summe Raum")
        'ÜberschriftFormatieren
        With i_ws
            .UsedRange.Rows("1:4").Font.Bold = True
            'Projektadresse
            With .Range("B1:C1")
                .Merge()
                .HorizontalAlignment = XlHAlign.xlHAlignLeft
            End With
            'Projektbezeichnung
            With .Range("B2:C2")
                .Merge()
                .HorizontalAlignment = XlHAlign.xlHAlignLeft
            End With
            .Range("D3:G4").HorizontalAlignment = XlHAlign.xlHAlignCenter
            'rahmen 
            With .Range("A3:G4")
                'alle Innenlinien
                .Borders(XlBordersIndex.xlInsideVertical).LineStyle = XlLineStyle.xlContinuous
                .Borders(XlBordersIndex.xlInsideVertical).Weight = XlBorderWeight.xlThin
                'rundherum
                .BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic)
            End With
        End With

        'verbinden Gruppen "
        Dim l_überschrift_start_zeile As Integer = 5
        Dim überschrift_teil As Integer
        Dim überschrift_end_zeile As Integer
        Dim summe_meng_Raum As Double = 0
        Dim l_endzeile As Integer
        With i_ws
            ' UsedRange.Rows.Count works as the last row number because the used range starts at
            ' A1 with "Objekt:". It is read once before the total rows are added, so l_endzeile
            ' stays the last data row.
            l_endzeile = .UsedRange.Rows.Count
            ' Walks room blocks from row 5: the merge area of the column A cell gives the block
            ' height, 1 if unmerged. E.g. a block merged over rows 5 to 8 gives überschrift_teil =
            ' 4, end row 8, next start 9.
            While l_überschrift_start_zeile <= l_endzeile

                überschrift_teil = .Rows(l_überschrift_start_zeile).Cells(1, 1).MergeArea.Rows.Count

                'neu , in einem Rutsch
                überschrift_end_zeile = l_überschrift_start_zeile + überschrift_teil - 1
                With .Range(.Cells(l_überschrift_start_zeile, 1), .Cells(überschrift_end_zeile, 7))
                    .Borders.LineStyle = XlLineStyle.xlContinuous
                    .Borders.Weight = XlBorderWeight.xlThin
                    .BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic)
                End With
                With .Range(.Cells(l_überschrift_start_zeile, 1), .Cells(überschrift_end_zeile, 1))
                    .Interior.Color = RGB(210, 210, 210)
                    .Font.Bold = True
                    .VerticalAlignment = XlVAlign.xlVAlignTop
                    .WrapText = True
                End With
                With .Range(.Cells(l_überschrift_start_zeile, 2), .Cells(l_überschrift_start_zeile, 7))
                    .Interior.Color = RGB(210, 210, 210)
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With
                ' Only column G of each block's first row is added, so the grand total is the sum
                ' of those first-row values; other rows of the block are not counted.
                summe_meng_Raum = summe_meng_Raum + WorksheetFunktionen.GetCellValueAsDouble(i_ws, l_überschrift_start_zeile, 7)
                l_überschrift_start_zeile = überschrift_end_zeile + 1
            End While

            'Spalte Gesamtpreis aufsummieren
            'endzeile ist noch richtig 
            With .Cells(l_endzeile + 1, 7)
                ' Written one row below the last data row with a double bottom border; the label
                ' goes into merged E:F of the same row.
                .Value = summe_meng_Raum
                .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                .Font.Bold = True
            End With
            'und Aufsummierung markieren: 
            'rechte, doppelte Unterstreichung
            '"Gesamtsumme"
            With .Range(.Cells(l_endzeile + 1, 5), .Cells(l_endzeile + 1, 6))
                .Merge()
                .Value = "Gesamtsumme"
                .HorizontalAlignment = XlHAlign.xlHAlignRight
                .Font.Bold = True
            End With

        End With
        'formatieren: Spalten
        With i_ws
            ' Formats come from the user settings and apply through UsedRange, so they reach the
            ' total row but not rows added later.
            .UsedRange.Columns("E:E").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
            .UsedRange.Columns("F:G").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString

            ' After AutoFit column A is capped at width 17; its block cells have wrap enabled
            ' above, so longer text wraps there.
            .UsedRange.Columns.AutoFit()
            'breite von A zu weit ?
            If .Columns(1).ColumnWidth > 17 Then .Columns(1).ColumnWidth = 17

            'rabattberechnung, wenn Kommentare gesetzt und Rabatt groesser null
            If Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso i_projekt.Rabatt > 0 Then
                'Projektrabatt in Spalte G einsetzen
                With .Cells(l_endzeile + 3, 7)
                    ' The discount rows lie outside the used range when the column formats were
                    ' set, so the price format is applied here directly.
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    ' Builds the discount as a negative share of the total, e.g. total in G21 and
                    ' Rabatt 3.5 give "=G21*3.5/100*(-1)". A decimal comma from ToString is
                    ' replaced by a dot because Formula expects English formula syntax.
                    .Formula = "=G" & CType(l_endzeile + 1, Integer).ToString & "*" & CType(i_projekt.Rabatt, Double).ToString.Replace(","c, "."c) & "/100*(-1)"
                    .Font.Bold = True
                End With
                With .Cells(l_endzeile + 3, 6)
                    .Value = "Projektrabatt " & CType(i_projekt.Rabatt, String) & "%"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With

                'Gesamtpreis wie in Zeile + 3 berechnen
                With .Cells(l_endzeile + 5, 7)
                    ' Final total two rows below the discount: grand total plus the negative
                    ' discount, e.g. "=G21+G23".
                    .Formula = "=G" & CType(l_endzeile + 1, Integer).ToString & "+G" & CType(l_endzeile + 3, Integer).ToString
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    .Font.Bold = True
                    .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                End With
                'mit "Gesamtsumme" beschriften
                With .Cells(l_endzeile + 5, 6)
                    .Value = "Gesamtsumme"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With
            End If
        End With

        ' The sheet is selected because the page setup calls below receive only the Application,
        ' not the worksheet.
        i_ws.Select()

        'Layout erzeugen
        Dim l_LayoutDaten As New ExcelDruckLayout
        With l_LayoutDaten
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbNewLine & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterHeader = New ExcelDruckLayoutString("Raumweise Auswertung" & vbNewLine & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & vbNewLine & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = XlPageOrientation.xlPortrait
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 0.8
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            .TitleRows = New Integer() {1, 4}
            .PrintArea = _
            "$A:$G"
            .Zoom = -1
            .BlackAndWhite = False
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With
        'Layout aktivieren
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, l_LayoutDaten)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, l_LayoutDaten)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, l_LayoutDaten)
        ' The stopwatch covers filling the array, writing, formatting and page setup, not the
        ' evaluation steps above.
        hilfsstoppuhr.Stop()
        Nachrichtensteuerung.GetInstance().SendeDebugNachricht("Formatierung in ms", hilfsstoppuhr.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub
End Class
