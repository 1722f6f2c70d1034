Imports System.Collections.Generic
Imports Microsoft.Office.Interop

Public Class AuswertungPositionenMengenMehrung
    Inherits Auswertung

#Region "Konstrukor"

    Public Sub New()
    End Sub

#End Region

#Region "Interface"

    Public Overrides Function Beschreibung() As String
        Return "nach Positionen (mit Mengenmehrung)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        Dim sammlung As AbstrakteDatensammlung
        ' The layers stack as room, then sheet, then Aufmaß, each wrapping the previous
        ' collection, with LVRLDekorierer outermost.
        sammlung = New SummiereRaum(i_datensammlung)
        sammlung = New SummiereBlatt(sammlung)
        sammlung = New SummiereAufmaß(sammlung)

        Dim decorator As New LVRLDekorierer(sammlung)
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")
        ' The evaluation runs before GetDaten is read, and the status message changes between the
        ' two steps.
        decorator.Auswerten()

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")
        Dim daten As List(Of AuswertePosition) = decorator.GetDaten()
        ' Sorts in place by AuswertePosition's own comparison.
        daten.Sort()

        Dim timer As New Stopwatch
        timer.Start()

        ' The bounds Count+3 by 8 give Count+4 rows and nine columns (A–I). Rows 0–3 are headers,
        ' and data starts at index 4, which is sheet row 5.
        Dim o(daten.Count + 3, 8) As Object
        o(0, 0) = "Objekt:"
        o(0, 1) = i_projekt.BV1
        o(1, 1) = i_projekt.BV2

        ' Row index 2 carries the two group titles in columns A and G, while row index 3 carries
        ' the column captions.
        o(2, 0) = "HAUPTAUFTRAG"
        o(3, 0) = "LV-Pos."
        o(3, 1) = "Kurztext"
        o(3, 2) = "Einh"
        o(3, 3) = "Menge"
        o(3, 4) = "EP"
        o(3, 5) = "GP"

        o(2, 6) = "Mehrung aus Aufmaßrechnung"
        o(3, 6) = "aktuelle Menge"
        o(3, 7) = "GPaktuell"
        o(3, 8) = "GPMehrung"

        ' After the loop i equals 4 + Count, the sheet row of the last data row.
        Dim i As Integer = 4 'dynamische Zeile
        For Each pos As AuswertePosition In daten
            o(i, 0) = pos.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            o(i, 1) = pos.GetAttribut(Of AttributKurztextLV).Wert
            o(i, 2) = pos.GetAttribut(Of AttributEinheitLV).Wert
            o(i, 3) = pos.GetAttribut(Of AttributMengeLV).Wert
            o(i, 4) = pos.GetAttribut(Of AttributEinzelpreisLV).Wert
            ' GP is computed here rather than read: the LV quantity times the unit price, for
            ' example 12.5 × 8 = 100.
            o(i, 5) = pos.GetAttribut(Of AttributMengeLV).Wert * pos.GetAttribut(Of AttributEinzelpreisLV).Wert
            ' A missing Aufmaß quantity leaves column G empty for that row.
            If Not (pos.GetAttribut(Of AttributMengeAufmaß)() Is Nothing) Then o(i, 6) = pos.GetAttribut(Of AttributMengeAufmaß)().Wert
            o(i, 7) = pos.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            ' Mengenmehrung actually receives the measured total price from column H, not a
            ' quantity. Both values are read back from the array, and any conversion that throws
            ' falls back to 0.
            Dim Mengenmehrung, GPLV As Double
            Try
                Mengenmehrung = CDbl(o(i, 7))
            Catch ex As Exception
                Mengenmehrung = 0
            End Try
            Try
                GPLV = CDbl(o(i, 5))
            Catch ex As Exception
                GPLV = 0
            End Try

            ' Only a positive difference is written. For example, GP 100 with GPaktuell 130 puts
            ' 30 in column I, while GPaktuell 90 leaves the cell empty, so only increases reach
            ' the total.
            If Mengenmehrung - GPLV > 0 Then
                o(i, 8) = Mengenmehrung - GPLV
            End If
            i += 1
        Next


        'Füllen des Sheets
        With i_ws

            .Columns(1).NumberFormat = "@"
            ' The range of Count+4 rows by 9 columns matches the array bounds.
            .Range(.Cells(1, 1), .Cells(daten.Count + 4, 9)).Value = o

            ' Characters(3, 7) starts at the third character, so in GPaktuell the part "aktuell"
            ' and in GPMehrung the part "Mehrung" become subscript, while "GP" stays normal.
            .Range("H4").Characters(3, 7).Font.Subscript = True
            .Range("I4").Characters(3, 7).Font.Subscript = True

            'Formatieren
            Dim letzteZeile As Integer = i

            Dim summenZeile As Excel.Range
            ' The total goes in column I, one row below the last data row. With three positions
            ' letzteZeile is 7, so I8 gets =sumproduct(round(I5:I7,n)), where n is the
            ' price-decimals setting.
            summenZeile = .Cells(letzteZeile + 1, 9)
            ' ROUND inside SUMPRODUCT rounds each increase before adding, so the total equals the
            ' sum of the rounded values; SUMPRODUCT evaluates the array without array entry.
            summenZeile.Formula = "=sumproduct(round(I5:I" & letzteZeile & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"
            summenZeile.Font.Bold = True
            summenZeile.BorderAround(, Excel.XlBorderWeight.xlMedium)

            .Cells(letzteZeile + 1, 7).Value = "Summe Massenmehrung:"

            Dim summenZeile2 As Excel.Range
            ' Columns A to H of the sum row become one bold, right-aligned, medium-framed block.
            ' Its right edge is thinned where it meets the framed total in column I.
            summenZeile2 = .Range("A" & letzteZeile + 1 & ":H" & letzteZeile + 1)
            summenZeile2.Merge()
                summenZeile2.Font.Bold = True
                summenZeile2.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                With summenZeile2.Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
            End With
            summenZeile2.Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin


            ' The header block A3:I4 gets a medium outline with a thin inner grid.
            With .Range("A3:I4")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideVertical).Weight = Excel.XlBorderWeight.xlThin
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin
            End With
            ' A3:F4 is framed medium again, so the contract group stands apart from G–I.
            .Range("A3:F4").BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlMedium)

            .Range("C3:I4").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            ' Row 3 of each group is merged so that "HAUPTAUFTRAG" spans A–F and the increase
            ' title spans G–I.
            With .Range("A3:F3")
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                .Merge()
            End With
            .Range("G3:I3").Merge()

            'Hier die durchgehenden Linien einziehen.
            With .Range("A5:I" & letzteZeile)
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin
                .Borders(Excel.XlBordersIndex.xlInsideVertical).Weight = Excel.XlBorderWeight.xlThin
            End With
            ' The grey fill runs from the header through the total row and marks the increase
            ' column.
            .Range("I3:I" & letzteZeile + 1).Interior.Color = RGB(210, 210, 210)
            .Range("G5:I" & letzteZeile).BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlMedium)

            Dim h As Excel.Range
            h = .Range("A1:I2")
            With h.Borders
                .LineStyle = Excel.XlLineStyle.xlContinuous
                .Weight = Excel.XlBorderWeight.xlMedium
                .ColorIndex = Excel.Constants.xlAutomatic
            End With
            h.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
            h.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = 0

            .Columns(3).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            ' The quantity columns D and G share the quantity decimal format and are centred.
            With .Columns("D")
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            End With
            With .Columns("G")
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            End With

            .Columns("E:F").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            .Columns("H:I").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString

            .Columns("A:I").Font.Size = 10
            .Rows("1:4").Font.Bold = True

            'Bereichanpassungen
            .UsedRange.Columns.AutoFit()
            ' After autofit, the short-text column is capped at 60; CInt rounds the width first.
            If CInt(.Columns(2).ColumnWidth) > 60 Then .Columns(2).ColumnWidth = 60

            'Scrollposition
            .Select()
        End With

        'Seiteneinrichtung
        Dim f As New ExcelDruckLayout

        With f
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' 14 / 14 * 12 evaluates to 12.
            .CenterHeader = New ExcelDruckLayoutString("Aufstellung der Mengenmehrungen " & Chr(13) & i_überschrift, 14 / 14 * 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & Chr(13) & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = Excel.XlPageOrientation.xlPortrait

            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 1
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            ' The pair 1 and 4 matches the four header rows written from array rows 0–3.
            .TitleRows = {1, 4}
            ' The print area covers all nine filled columns, A to I.
            .PrintArea = "$A:$I"

            .Zoom = -1
            .FitToPagesWide = 1
            .FitToPagesTall = False
            .BlackAndWhite = False

        End With

        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, f)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, f)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, f)

        timer.Stop()
        ' The elapsed time covers array building, writing, formatting and page setup.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", timer.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

#End Region

End Class
