' Produces a position-by-position evaluation sheet in Excel. The incoming data collection is
' wrapped in a chain of decorator objects, and an LVRLDekorierer on top of that chain evaluates it
' and returns the positions, which are then sorted. The code writes the sorted positions, a header
' and project data into one 2D array and stores the array on the worksheet in a single range
' assignment. It then adds borders, number formats, a rounded total formula and, optionally,
' discount rows, and finally passes a layout object to the SeitenEinrichter calls for page setup.
' Status messages mark the evaluation and formatting phases, and a stopwatch reports how long the
' output phase took.
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Beschreibung supplies the text that PrintToWorksheet puts into its status messages.
''' </summary>
Public Class AuswertungPositionen : Inherits Auswertung

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Beschreibung() As String
        Return "nach Positionen"
    End Function

    ''' <summary>
    ''' i_projekt supplies the object lines (BV1, BV2), the left print header (AN1, AN2) and the
    ''' discount percentage. i_überschrift and i_datum appear only in the centre and right print
    ''' headers.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        ' Each wrapper takes the previous object as its source, and only the outermost one,
        ' SummiereAufmaß, is handed to the LVRLDekorierer. Changing the order of these lines
        ' therefore changes which wrapper sees which data.
        Dim kette As AbstrakteDatensammlung = New SummiereRaum(i_datensammlung)
        kette = New SummiereBlatt(kette)
        kette = New SummiereAufmaß(kette)

        ' LV-Referenzlisteneinträge dekorieren 
        Dim dekorierer As New LVRLDekorierer(kette)

        ' formatierte Daten auswerten

        ' Berechnungsstatus
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " berechnen")

        ' Auswertung
        dekorierer.Auswerten()

        ' Berechnungsstatus
        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " formatieren")

        ' formatieren
        Dim formatierteDaten As List(Of AuswertePosition) = dekorierer.GetDaten()

        ' sortieren
        formatierteDaten.Sort()

        ' für Debug-Ausgaben: Zeitmessung starten
        Dim stopuhr As Stopwatch = New Stopwatch
        ' The timing starts only after evaluation and sorting, so the debug message covers array
        ' filling, formatting and page setup only.
        stopuhr.Start()

        ' Daten einfüllen
        Dim datenArray(formatierteDaten.Count + 3, 6) As Object

        ' Block 1: Projektinformationen
        datenArray(0, 0) = "Objekt:"
        ' The array bounds are inclusive, which gives Count+4 rows and 7 columns: rows 0–1 hold
        ' project info, rows 2–3 the header, and rows 4 onward the positions. With 10 positions
        ' this means 14 rows, and the positions land on sheet rows 5–14.
        datenArray(0, 1) = i_projekt.BV1
        datenArray(1, 1) = i_projekt.BV2

        ' Block 2: Headerzeile
        datenArray(2, 0) = "Postion"
        ' Each header label is split over array rows 2 and 3 so that pairs such as "Menge"/"Aufm"
        ' stack in sheet rows 3–4.
        datenArray(3, 0) = "Nr."
        datenArray(2, 1) = "Kurztext"
        datenArray(2, 2) = "Einh"
        datenArray(2, 3) = "Menge"
        datenArray(3, 3) = "Aufm"
        datenArray(2, 4) = "Menge"
        datenArray(3, 4) = "LV"
        datenArray(2, 5) = "Preis"
        datenArray(3, 5) = "Einh"
        datenArray(2, 6) = "Preis"
        datenArray(3, 6) = "Gesamt"

        ' Block 3: Positionen
        Dim index As Integer = 4
        ' index starts at array row 4, which is sheet row 5. After the loop it equals Count+4, the
        ' sheet row of the last position; with 10 positions index is 14.
        For Each auswertePosition In formatierteDaten
            datenArray(index, 0) = auswertePosition.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            datenArray(index, 1) = auswertePosition.GetAttribut(Of AttributKurztextLV).Wert
            datenArray(index, 2) = auswertePosition.GetAttribut(Of AttributEinheitLV).Wert
            ' The Aufmaß quantity attribute may be missing, and the cell is then left empty. Every
            ' other attribute is read without a check and must be present on each position.
            If auswertePosition.GetAttribut(Of AttributMengeAufmaß) IsNot Nothing Then
                datenArray(index, 3) = auswertePosition.GetAttribut(Of AttributMengeAufmaß).Wert
            End If
            datenArray(index, 4) = auswertePosition.GetAttribut(Of AttributMengeLV).Wert
            datenArray(index, 5) = auswertePosition.GetAttribut(Of AttributEinzelpreisLV).Wert
            datenArray(index, 6) = auswertePosition.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            index += 1
        Next

        With i_ws
            ' Column A is set to text before the data is written, so ordinal numbers keep their
            ' exact formatting instead of being converted to numbers.
            .Columns(1).NumberFormat = "@"

            ' The target range A1:G(Count+4) matches the array dimensions exactly, and all values
            ' are written in one COM call rather than cell by cell.
            .Range(.Cells(1, 1), .Cells(formatierteDaten.Count + 3 + 1, 6 + 1)).Value = datenArray

            ' Block 4: Bruttosumme
            With .Cells(index + 1, 6 + 1)
                ' SUMPRODUCT(ROUND(...)) rounds each total price to the configured number of price
                ' decimals before adding them up. With 10 positions and 2 decimals the formula in
                ' G15 is =sumproduct(round(G5:G14,2)).
                .Formula = "=sumproduct(round(G5:G" & index & "," & Benutzereinstellungen.GetInstance().NachkommastellenPreise & "))"
                .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlDouble
                .Font.Bold = True

                ' A medium frame is drawn around the total cell in addition to its double bottom
                ' line.
                .BorderAround(Weight:=Excel.XlBorderWeight.xlMedium)
            End With

            ' Formatierung
            With .Range("A3:G4")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
            End With

            ' Only the numeric and unit header columns C–G are centred; the number and short text
            ' headers keep their default alignment.
            .Range("C3:G4").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            With .Range("A5:G" & index)
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                ' The position block gets a medium outer frame and thin lines between rows.
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin
            End With

            With .Range("A1:G2")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = 0
            End With

            .Columns(3).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            ' Quantity columns D:E and price columns F:G use format strings taken from the user
            ' settings.
            .Columns("D:E").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
            .Columns("F:G").NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString

            .Columns("A:G").Font.Size = 10
            .Rows("1:4").Font.Bold = True

            ' AutoFit runs after all values and formats are in place. Column B holds the short
            ' text, and its width is then capped at 60 so long texts do not widen the sheet.
            .UsedRange().Columns.AutoFit()
            If CInt(.Columns(2).ColumnWidth) > 60 Then
                .Columns(2).ColumnWidth = 60
            End If

            ' Projektrabatt
            If Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso i_projekt.Rabatt > 0 Then
                ' The discount rows go two rows below the total (index+3) and the grand total four
                ' rows below it (index+5), leaving blank rows in between.
                With .Cells(index + 3, 6 + 1)
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    ' The decimal comma is replaced with a point because the Formula property
                    ' expects formulas in English syntax. With a discount of 2,5 and index 14, G17
                    ' gets =G15*2.5/100*(-1), which yields a negative amount.
                    .Formula = "=G" & (index + 1).ToString & "*" & i_projekt.Rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                    .Font.Bold = True
                End With
                With .Cells(index + 3, 6)
                    .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                End With
                With .Cells(index + 5, 6 + 1)
                    ' The grand total adds the gross total and the negative discount; with index
                    ' 14 this is =G15+G17 in G19.
                    .Formula = "=G" & (index + 1).ToString & "+G" & (index + 3).ToString
                    .NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaPreiseFormatString
                    .Font.Bold = True
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlDouble
                End With
                With .Cells(index + 5, 6)
                    .Value = "Gesamtsumme"
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                End With
            End If

            ' The page-setup calls below receive only the Application, not the worksheet, so this
            ' sheet is selected before they run.
            .Select()
        End With

        ' Seiteneinrichtung
        Dim druckparameter As New ExcelDruckLayout
        ' The layout object gathers headers, the footer, margins, title rows, print area and
        ' scaling, and the same object is passed to all three SeitenEinrichter calls. In the
        ' footer, &P and &N are Excel header codes for the current page number and the total page
        ' count.
        With druckparameter
            ' LeftHeader
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbCr & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' CenterHeader
            .CenterHeader = New ExcelDruckLayoutString("Auswertung" & vbCr & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' RightHeader
            .RightHeader = New ExcelDruckLayoutString("vom" & vbCr & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' CenterFooter
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            ' Orientation
            .Orientation = Excel.XlPageOrientation.xlPortrait
            ' Margins
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 1
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            ' PrintTitles
            .TitleRows = {1, 4}
            ' PrintArea
            .PrintArea = "$A:$G"
            ' Scaling
            .Zoom = -1
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With

        ' Seiteneinrichtung PrintArea
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, druckparameter)

        ' Seiteneinrichtung PrintTitles
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, druckparameter)

        ' Seiteneinrichtung PageSetup
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, druckparameter)

        ' The elapsed time is reported as a hint-style debug message rather than shown as a
        ' status.
        stopuhr.Stop()
        ' Debug-Ausgabe
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", stopuhr.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    ''' <summary>
    ''' Both flags are constant False for this evaluation, regardless of the data passed to
    ''' PrintToWorksheet.
    ''' </summary>
    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function
End Class
