' Produces a cost-group report on an Excel worksheet. Position data from the supplied collection
' passes through a chain of summing wrappers that add subtotals per hierarchy level; the result is
' merged, evaluated by a further wrapper and sorted. The rows are written to the sheet in a single
' array assignment. Borders, number formats and a grey fill per hierarchy level follow, and a
' print layout is set up last. Progress and the formatting time are reported through the message
' service.
Imports Microsoft.Office.Interop

Public Class AuswertungKostengruppen
    Inherits Auswertung

    ''' <summary>
    ''' The returned text also appears in both progress messages sent from PrintToWorksheet.
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        Return "nach Kostengruppen"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        Dim formatter As OZFormatter = i_projekt.GetFormatter
        Dim positionscode As String
        Dim hierarchieebene As Integer
        Dim grauwert As Integer

        ' The formatter's level count decides how many subtotal stages are built and also sets the
        ' grey scale used for shading further down.
        Dim maximaleHierarchieTiefe As Integer = formatter.AnzahlHierarchieebenen

        'Aufmaßdaten erzeugen
        Dim datensatz As AbstrakteDatensammlung
        ' The wrappers run inside out: rooms, sheets and measurements are summed first. Subtotals
        ' are then formed at level 2, only when the formatter has at least two levels, and then at
        ' level 1.
        If maximaleHierarchieTiefe >= 2 Then
            datensatz = New ZwischenSummiereGAEBHierarchiePositionen(New ZwischenSummiereGAEBHierarchiePositionen(New SummiereAufmaß(New SummiereBlatt(New SummiereRaum(i_datensammlung))), 2), 1)
        Else
            datensatz = New ZwischenSummiereGAEBHierarchiePositionen(New SummiereAufmaß(New SummiereBlatt(New SummiereRaum(i_datensammlung))), 1)
        End If

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")
        datensatz.Auswerten()

        'LV Merge
        AbstrakteDatensammlung.Merge(datensatz.GetDaten, datensatz.GetZwischenergebnisse)

        'LVRL Dekorierer
        datensatz = New LVRLDekorierer(datensatz.GetCopy)
        ' Evaluating this wrapper around a copy of the merged data yields the list that is sorted
        ' and written below.
        datensatz.Auswerten()

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")

        'Datensatz für die weitere Bearbeitung bereitstellen
        Dim auswertePosList As List(Of AuswertePosition) = datensatz.GetDaten
        ' Sorting in place uses the comparison of AuswertePosition itself, which fixes the row
        ' order on the sheet.
        auswertePosList.Sort()

        Dim timer As New Stopwatch
        timer.Start()

        ' The array has Count + 2 rows and 5 columns. Row 0 is the header and rows 1 to Count hold
        ' positions, so the last row and the fifth column stay empty and write blank cells; for 3
        ' positions the array is 5 by 5.
        Dim werte(auswertePosList.Count + 1, 4) As Object
        Dim anzahlzeilen As Integer
        'Überschrift eintragen
        werte(0, 0) = "Position/Gruppe"
        werte(0, 1) = "Kurztext"
        werte(0, 2) = "Soll lt. LV"
        werte(0, 3) = "Ist lt. Aufmaß"

        'Listen eintragen
        anzahlzeilen = 1
        For Each position As AuswertePosition In auswertePosList
            ' The formatted ordinal number is preferred, with the GAEB ordinal number as the
            ' fallback. A missing short text or target price becomes an empty string.
            If position.GetAttribut(Of AttributOrdnungszahlFormat) IsNot Nothing Then
                werte(anzahlzeilen, 0) = position.GetAttribut(Of AttributOrdnungszahlFormat).Wert
            Else
                werte(anzahlzeilen, 0) = position.GetAttribut(Of AttributOrdnungszahlGAEB).Wert
            End If
            If position.GetAttribut(Of AttributKurztextLV) IsNot Nothing Then
                werte(anzahlzeilen, 1) = position.GetAttribut(Of AttributKurztextLV).Wert
            Else
                werte(anzahlzeilen, 1) = ""
            End If
            If position.GetAttribut(Of AttributGesamtpreisLV) IsNot Nothing Then
                werte(anzahlzeilen, 2) = position.GetAttribut(Of AttributGesamtpreisLV).Wert
            Else
                werte(anzahlzeilen, 2) = ""
            End If
            werte(anzahlzeilen, 3) = position.GetAttribut(Of AttributGesamtpreisAufmaß).Wert
            anzahlzeilen += 1
        Next

        With i_ws
            'formatieren
            .Columns(1).NumberFormat = "@"
            .Range(i_ws.Cells(1, 1), i_ws.Cells(werte.GetUpperBound(0) + 1, werte.GetUpperBound(1) + 1)).Value = werte
            With .Range("A1:D1").Borders
                .LineStyle = Excel.XlLineStyle.xlContinuous
                .Weight = Excel.XlBorderWeight.xlMedium
                .ColorIndex = Excel.Constants.xlAutomatic
            End With
            ' After the loop anzahlzeilen equals Count + 1. This is the sheet row of the last
            ' position, because the header occupies row 1.
            With .Range("A2:D" & anzahlzeilen)
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With

                With .Borders(Excel.XlBordersIndex.xlInsideHorizontal)
                    .Weight = Excel.XlBorderWeight.xlThin
                End With
            End With
            .Columns("C:D").NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            .Columns("A:D").Font.Size = 10
            .Rows(1).Font.Bold = True
            .UsedRange.Columns.AutoFit()
            ' AutoFit can make the short-text column very wide, so its width is capped at 100.
            If CInt(.Columns(2).ColumnWidth) > 100 Then .Columns(2).ColumnWidth = 100


            'Hintergründe einfärben
            For zeile As Integer = 2 To .UsedRange.Rows.Count
                positionscode = WorksheetFunktionen.GetCellValueAsString(.Cells(zeile, 1))
                hierarchieebene = formatter.GetHierarchiestufe(positionscode)
                If hierarchieebene <= maximaleHierarchieTiefe Then
                    ' Level 1 always gets 128. With two levels, level 2 gets 128 * (1 + 0.5) =
                    ' 192, so deeper levels are lighter. Rows whose level exceeds the maximum keep
                    ' no fill.
                    grauwert = 128 * (1 - 1 / maximaleHierarchieTiefe * (1 - hierarchieebene))
                    .UsedRange.Rows(zeile).Interior.Color = RGB(grauwert, grauwert, grauwert)
                End If
            Next

            ' Selecting the sheet matters because the page-setup calls below receive only the
            ' Excel application, not this worksheet.
            .Select()

        End With

        'Formatieren für den druck
        Dim dl As New ExcelDruckLayout
        With dl
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbCr & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterHeader = New ExcelDruckLayoutString("Kostengruppenkontrolle" & vbCr & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString(i_projekt.BV1 & vbCr & i_projekt.BV2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' &P and &N are Excel header codes for the current page number and the total page
            ' count.
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = Excel.XlPageOrientation.xlPortrait
            .BlackAndWhite = False
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 1
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            ' Row 1 is repeated as the title row on every printed page, and the print area covers
            ' columns A to D.
            .TitleRows = New Integer() {1, 1}
            .PrintArea = "$A:$D"
            .Zoom = -1
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, dl)

        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, dl)

        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, dl)

        ' The measured time covers array filling, sheet formatting and page setup, but not the
        ' data evaluation above.
        timer.Stop()

        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", timer.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub
End Class
