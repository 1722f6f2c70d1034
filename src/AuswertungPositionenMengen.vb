' Builds the quantity-control sheet. For each evaluated item it lists the ordinal number, short
' text, unit, measured quantity and bill-of-quantities quantity side by side. PrintToWorksheet
' wraps the incoming collection in three summing layers and an LVRLDekorierer, runs the evaluation
' and sorts the resulting positions. It fills one object array and writes it to the worksheet in a
' single Range assignment. Borders, number formats and widths follow, and then a print layout is
' built and passed to SeitenEinrichter. The other three overrides return a fixed label and two
' False flags.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop

Public Class AuswertungPositionenMengen
    Inherits Auswertung

#Region "Konstrukor"

    Public Sub New()
    End Sub

#End Region

#Region "Interface"

    Public Overrides Function Beschreibung() As String
        Return "nach Positionen (Mengenkontrolle)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        Dim sammlung As AbstrakteDatensammlung
        ' Each wrapper takes the previous collection as its input, so the layers stack as room,
        ' then sheet, then Aufmaß, with LVRLDekorierer outermost.
        sammlung = New SummiereRaum(i_datensammlung)
        sammlung = New SummiereBlatt(sammlung)
        sammlung = New SummiereAufmaß(sammlung)

        Dim decorator As New LVRLDekorierer(sammlung)
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")
        ' Auswerten runs before GetDaten is read, and the status text switches from calculating to
        ' formatting between the two.
        decorator.Auswerten()

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")
        Dim daten As List(Of AuswertePosition) = decorator.GetDaten()
        ' Sorts the returned list in place using AuswertePosition's own comparison, so the sheet
        ' order follows that type's ordering.
        daten.Sort()

        Dim timer As New Stopwatch
        timer.Start()

        ' These are upper bounds, not sizes: rows 0 to Count+3 and columns 0 to 4 give Count+4
        ' rows by five columns (A–E). Rows 0–3 hold the header block, and data starts at index 4,
        ' which is sheet row 5.
        Dim o(daten.Count + 3, 4) As Object
        o(0, 0) = "Objekt:"
        o(0, 1) = i_projekt.BV1
        o(1, 1) = i_projekt.BV2

        o(2, 0) = "Postion"
        o(3, 0) = "Nr."

        o(2, 1) = "Kurztext"
        o(2, 2) = "Einh"
        o(2, 3) = "Menge"
        o(3, 3) = "Aufm"
        o(2, 4) = "Menge"
        o(3, 4) = "LV"

        ' After the loop i equals 4 + Count, which is the sheet row of the last data row. For
        ' example, three positions leave i = 7, with data in rows 5 to 7.
        Dim i As Integer = 4 'dynamische Zeile
        For Each pos As AuswertePosition In daten
            o(i, 0) = pos.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            o(i, 1) = pos.GetAttribut(Of AttributKurztextLV).Wert
            o(i, 2) = pos.GetAttribut(Of AttributEinheitLV).Wert
            ' The Aufmaß quantity may be absent, in which case that cell stays empty while the LV
            ' quantity is still written.
            If Not (pos.GetAttribut(Of AttributMengeAufmaß)() Is Nothing) Then o(i, 3) = pos.GetAttribut(Of AttributMengeAufmaß)().Wert
            o(i, 4) = pos.GetAttribut(Of AttributMengeLV).Wert
            i += 1
        Next

        'Füllen des Sheets
        With i_ws
            ' The text format is set before the values are written, so ordinal numbers stay as
            ' written instead of being converted to numbers.
            .Columns(1).NumberFormat = "@"
            ' The target range of Count+4 rows by 5 columns matches the array bounds exactly, so
            ' the whole array lands in one call.
            .Range(.Cells(1, 1), .Cells(daten.Count + 4, 5)).Value = o

            'Formatieren
            Dim letzteZeile As Integer = i

            ' The column header rows 3–4 get a medium frame, and their inner horizontal border is
            ' then given line style 0 separately from the frame.
            With .Range("A3:E4")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
            End With
            .Range("C3:E4").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            ' Data rows 5 to letzteZeile get a medium outer frame with thin lines between the
            ' rows.
            With .Range("A5:E" & letzteZeile)
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin
            End With

            Dim h As Excel.Range
            ' The project block in rows 1–2 gets a medium frame, and its inner horizontal and
            ' vertical borders are then set to line style 0.
            h = .Range("A1:E2")
            With h.Borders
                .LineStyle = Excel.XlLineStyle.xlContinuous
                .Weight = Excel.XlBorderWeight.xlMedium
                .ColorIndex = Excel.Constants.xlAutomatic
            End With
            h.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
            h.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = 0


            .Columns(3).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            ' Both quantity columns use the user's decimal setting for quantities.
            .Columns("D:E").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString

            .Columns("A:E").Font.Size = 10
            .Rows("1:4").Font.Bold = True

            'Bereichanpassungen
            .UsedRange.Columns.AutoFit()
            ' After autofit, the short-text column is capped at 60; CInt rounds the width before
            ' the comparison.
            If CInt(.Columns(2).ColumnWidth) > 60 Then .Columns(2).ColumnWidth = 60

            'Scrollposition
            .Select()
        End With

        'Seiteneinrichtung
        Dim f As New ExcelDruckLayout

        With f
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' 14 / 14 * 12 evaluates to 12, so the centre header uses size 12.
            .CenterHeader = New ExcelDruckLayoutString("Mengenkontrolle" & Chr(13) & i_überschrift, 14 / 14 * 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & Chr(13) & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' &P and &N are Excel header/footer codes for the current page and the page count.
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
            .PrintArea = "$A:$E"

            .Zoom = -1
            .FitToPagesWide = 1
            .FitToPagesTall = False

        End With

        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, f)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, f)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, f)

        timer.Stop()
        ' The elapsed time covers building the array, writing, formatting and page setup, and is
        ' reported as a debug message.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", timer.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

#End Region

End Class
