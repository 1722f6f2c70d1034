' Builds a compact Excel report of quantities and prices grouped by sheet number and GAEB
' position, then writes, formats and page-sets it on a given worksheet. The input collection is
' wrapped in summing decorators and evaluated, its sub-totals are merged back into the data, and a
' copy wrapped by LVRLDekorierer is evaluated again to supply the rows. Those rows are sorted,
' copied into one object array and written in a single range assignment. Row grouping in column A
' then drives the borders, shading and the grand total, and the print layout is applied last.
Imports AufmassAddIn.AuswertePosition
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Report variant whose rows are per-position sums per sheet, without room detail.
''' </summary>
Public Class AuswertungBlätterPositionenKompakt
    Inherits Auswertung

    ''' <summary>
    ''' Format: "[Beschreibung]" (wird in der Form "nach [Beschreibung]" verwendet.
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        ' The text is inserted after "nach" wherever the evaluation is named, including both
        ' status messages below.
        Return "nach Blättern und Positionen (kompakt)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Order matters: evaluation, merge of sub-totals, re-evaluation, sorting, writing, formatting,
    ''' then page setup; the grouping and total steps read the sheet as written by the earlier
    ''' steps.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        'neues Datensammlung-Objekt erzeugen und durch Dekorierer anreichern
        Dim sam As AbstrakteDatensammlung = New SummiereZeileSpalte(i_datensammlung)
        ' Each decorator wraps the previous one, so the outermost Auswerten call runs the whole
        ' chain from row/column sums through room sums to the position sub-totals.
        sam = New SummiereRaum(sam)
        sam = New ZwischenSummiereGAEBPositionen(sam) 'nach Blatt und Position
        'berechnen
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " berechnen")
        sam.Auswerten()

        'Zwischenergebnisse zurückgeben (das sind die Positionssummen pro Blatt)
        Dim pos As List(Of AuswertePosition) = sam.GetDaten()
        Dim zwengp As List(Of AuswertePosition) = sam.GetZwischenergebnisse()
        ' Sub-totals are combined with the plain data before the copy is taken, so LVRLDekorierer
        ' sees both kinds of rows.
        AbstrakteDatensammlung.Merge(pos, zwengp)

        'Neues LVRLDekorierer herstellen
        sam = sam.GetCopy
        ' The second evaluation works on a copy, and its GetDaten result is the list that gets
        ' sorted and written.
        sam = New LVRLDekorierer(sam)
        sam.Auswerten()

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " formatieren")
        'sortieren
        Dim liste As List(Of AuswertePosition) = sam.GetDaten
        ' Sort keys apply in list order: sheet number first, then GAEB ordinal within a sheet.
        Dim sortierAttribute As New List(Of Type)
        sortierAttribute.Add(GetType(AttributBlattNummer))
        sortierAttribute.Add(GetType(AttributOrdnungszahlGAEB))

        Dim sortCo As New AuswertePositionComparerLeeresAmAnfang(sortierAttribute)
        liste.Sort(sortCo)

        'daten schreiben
        '-------------------------
        Dim timeFormat As Stopwatch = New Stopwatch
        timeFormat.Start()

        'create Array for Kopfzeilen
        Dim arrayKopf(liste.Count + 3, 6) As Object
        arrayKopf(0, 0) = "Objekt:"
        arrayKopf(0, 1) = i_projekt.BV1
        arrayKopf(1, 1) = i_projekt.BV2
        arrayKopf(2, 0) = "Blattnr."
        arrayKopf(2, 1) = "Position"
        arrayKopf(2, 2) = "Kurztext"
        arrayKopf(2, 3) = "Einh"
        arrayKopf(2, 4) = "Menge"
        arrayKopf(3, 4) = "Aufmaß"
        arrayKopf(2, 5) = "Einzelpreis"
        arrayKopf(3, 5) = "LV"
        arrayKopf(2, 6) = "Gesamtpreis"
        arrayKopf(3, 6) = "Aufmaß"

        Dim i As Integer = 4
        ' Positions are written in sorted order; i only advances for rows that are actually
        ' written.
        For Each position As AuswertePosition In liste
            'daten kümmern
            If Not position.GetAttribut(Of AttributMengeAufmaß)() Is Nothing Then
                arrayKopf(i, 4) = position.GetAttribut(Of AttributMengeAufmaß).Wert
            ElseIf Not position.GetAttribut(Of AttributOrdnungszahlFormat)() Is Nothing Then
                ' A position with a formatted ordinal but no measured quantity gets no row, and i
                ' is not advanced, so the next position reuses this row index.
                Continue For
            Else
                arrayKopf(i, 4) = ""
            End If

            If Not position.GetAttribut(Of AttributOrdnungszahlFormat)() Is Nothing Then
                arrayKopf(i, 1) = position.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
            Else
                arrayKopf(i, 1) = ""
            End If
            If Not position.GetAttribut(Of AttributKurztextLV)() Is Nothing Then
                arrayKopf(i, 2) = position.GetAttribut(Of AttributKurztextLV).Wert
            Else
                arrayKopf(i, 2) = ""
            End If

            If Not position.GetAttribut(Of AttributEinheitLV)() Is Nothing Then
                arrayKopf(i, 3) = position.GetAttribut(Of AttributEinheitLV).Wert
            Else
                arrayKopf(i, 3) = ""
            End If

            If Not position.GetAttribut(Of AttributEinzelpreisLV)() Is Nothing Then
                arrayKopf(i, 5) = position.GetAttribut(Of AttributEinzelpreisLV).Wert
            Else
                arrayKopf(i, 5) = ""
            End If
            If Not position.GetAttribut(Of AttributGesamtpreisAufmaß)() Is Nothing Then
                arrayKopf(i, 6) = position.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            Else
                ' Missing total prices become 0 rather than an empty string, so column G stays
                ' numeric for the later summing.
                arrayKopf(i, 6) = 0
            End If

            If Not position.GetAttribut(Of AttributBlattNummer)() Is Nothing Then
                arrayKopf(i, 0) = position.GetAttribut(Of AttributBlattNummer)().Wert
            Else
                arrayKopf(i, 0) = ""
            End If
            i = i + 1
        Next

        'schreiben
        With i_ws
            'anstatt in grosse Range beide Formate gleichzeitig reinschreiben
            .Columns("A:D").NumberFormat = "@"
            ' The whole array is written in one call; columns A:D were set to text format
            ' beforehand so sheet and position numbers keep their written form.
            .Range(.Cells(1, 1), .Cells(liste.Count + 4, 7)).Value = arrayKopf
            'damit die Bereiche nicht mit Summe verbunden werden
            AuswertungFormatierer.VerbindeGleicheZellenInRange(i_ws, .Range(.Cells(5, 1), .Cells(.UsedRange.Rows.Count, 1)), False)
            AuswertungFormatierer.VerbindeLeereZellen(i_ws, .Range(.Cells(5, 2), i_ws.Cells(.UsedRange.Rows.Count, 6)), "Summe Blatt")

            'daten optisch aufbereiten
            'kopfzeilen
            .UsedRange.Rows("1:4").Font.Bold = True
            With .Range("B1:C1")
                .Merge()
                .HorizontalAlignment = XlHAlign.xlHAlignLeft
            End With
            With .Range("B2:C2")
                .Merge()
                .HorizontalAlignment = XlHAlign.xlHAlignLeft
            End With
            .Range("D3:G4").HorizontalAlignment = XlHAlign.xlHAlignCenter
            'rahmen
            With .Range("A3:G4")
                .Borders(XlBordersIndex.xlInsideVertical).LineStyle = XlLineStyle.xlContinuous
                .Borders(XlBordersIndex.xlInsideVertical).Weight = XlBorderWeight.xlThin
                .BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic)
            End With

            'zeilen färben
            Dim zeile As Integer = 5
            Dim _zeilenanz As Integer
            Dim merge As Integer
            Dim gesamtpreis As Double = 0
            ' Captured before the loop so the grand-total rows added afterwards do not extend the
            ' loop.
            Dim letzteZeile As Integer = .UsedRange.Rows.Count
            While zeile <= letzteZeile
                ' The merge area of the column A cell gives the group height; for example, if
                ' A5:A8 is merged, _zeilenanz is 4, merge is 8 and the next pass starts at row 9.
                ' An unmerged cell yields 1.
                _zeilenanz = CType(.Rows(zeile).Cells(1, 1), Object).MergeArea.Rows.Count
                merge = zeile + _zeilenanz - 1

                'zeile färben (noch einfachen weise)
                With .Range(.Cells(zeile, 1), .Cells(merge, 7))
                    .Borders.LineStyle = XlLineStyle.xlContinuous
                    .Borders.Weight = XlBorderWeight.xlThin
                    .BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium)
                End With


                With .Range(.Cells(zeile, 1), .Cells(merge, 1))
                    .Interior.Color = RGB(210, 210, 210)
                    .Font.Bold = True
                    .VerticalAlignment = XlVAlign.xlVAlignTop
                    .WrapText = True
                End With
                ' Only the first row of each group gets the shaded bold right-aligned look across
                ' B:G.
                With .Range(.Cells(zeile, 2), .Cells(zeile, 7))
                    .Interior.Color = RGB(210, 210, 210)
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With

                ' Only column G of the group's first row is added, e.g. for group 5–8 only G5
                ' counts toward the grand total.
                gesamtpreis = gesamtpreis + WorksheetFunktionen.GetCellValueAsDouble(i_ws, zeile, 7)
                zeile = merge + 1
            End While
            'gesamtsumme
            With .Cells(letzteZeile + 1, 7)
                .Value = gesamtpreis
                .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                .Font.Bold = True
            End With

            With .Range(.Cells(letzteZeile + 1, 5), .Cells(letzteZeile + 1, 6))
                .Merge()
                .Value = "Gesamtsumme"
                .HorizontalAlignment = XlHAlign.xlHAlignRight
                .Font.Bold = True
            End With


            'zahlenformate und Ausrichtung
            .UsedRange.Columns("E:E").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
            .UsedRange.Columns("F:G").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            .UsedRange.Columns("A:A").HorizontalAlignment = XlHAlign.xlHAlignCenter
            .UsedRange.Columns.AutoFit()
            ' After AutoFit, column A is capped at width 17 so long sheet numbers wrap in their
            ' top-aligned cells instead of widening the page.
            If CInt(.Columns(1).ColumnWidth) > 17 Then
                .Columns(1).ColumnWidth = 17
            End If

            'rabatt und nettosumme
            If Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso i_projekt.Rabatt > 0 Then
                With .Cells(letzteZeile + 3, 7)
                    'Formel initialisieren
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                    ' Rabatt.ToString follows the current culture, so a decimal comma is replaced
                    ' for the formula: Rabatt 2,5 with a total in G20 gives "=G20*2.5/100*(-1)".
                    .Formula = "=G" & (letzteZeile + 1).ToString & "*" & _
                                i_projekt.Rabatt.ToString.Replace(",", ".") & "/100*(-1)"
                    .Font.Bold = True
                End With
                With .Cells(letzteZeile + 3, 6)
                    .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With

                With .Cells(letzteZeile + 5, 7)
                    ' Net total adds the negative discount to the grand total, e.g. 1000 + (−30) =
                    ' 970 for a 3 % discount.
                    .Formula = "=G" & (letzteZeile + 1).ToString & "+G" & (letzteZeile + 3).ToString
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                    .Font.Bold = True
                    .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                End With

                With .Cells(letzteZeile + 5, 6)
                    .Value = "Gesamtsumme"
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With
            End If
            .Select()
        End With

        Dim layout = New ExcelDruckLayout

        With layout
            ' vbCr breaks the header text into two lines.
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbCr & i_projekt.AN2, _
                                                        10, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' vbCr splits each header into two lines, here a fixed title above the passed heading.
            .CenterHeader = New ExcelDruckLayoutString("Blattweise Auswertung" & vbCr & i_überschrift, _
                                                        12, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & vbCr & i_datum, _
                                                        10, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' &P and &N are Excel header codes for the current page number and the page count.
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", _
                                                        0, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, _
                                                        ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

            .Orientation = XlPageOrientation.xlPortrait
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 0.8
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            ' Rows 1 and 4 bound the heading block written above; PrintArea covers exactly the
            ' seven written columns A:G.
            .TitleRows = New Integer() {1, 4}
            .PrintArea = "$A:$G"
            .Zoom = -1
            .BlackAndWhite = False
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With
        ' The three setup calls apply the layout to the application's active sheet, so i_ws is
        ' expected to be active; the earlier .Select() call on the sheet's used range runs inside
        ' the i_ws block.
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, layout)


        ' The stopwatch covers writing and formatting only, not the evaluation steps before it.
        timeFormat.Stop()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", timeFormat.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

End Class
