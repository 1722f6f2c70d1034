' Builds a per-position evaluation with single measurements on an Excel worksheet. The collected
' data is wrapped in subtotal decorators for room, sheet, Aufmaß and GAEB position, then evaluated
' and merged with its intermediate results. A copy of that result is evaluated again through
' LVRLDekorierer. The rows are sorted and written into a 2D array, which goes to the sheet in one
' block. A row-by-row pass then styles each line by which columns hold text, and SeitenEinrichter
' applies the print layout to the active sheet.
Imports Microsoft.Office.Interop

Public Class AuswertungPositionenMaßkette
    Inherits Auswertung

	Sub New()

    End Sub

    Public Overrides Function Beschreibung() As String
        Return "nach Positionen (mit Einzelmassen)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return True
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)


        ' Each decorator wraps the previous one, from room outward to GAEB positions. Only the
        ' outermost one is evaluated, so the whole chain is reached through it.
        Dim zwischen2 As AbstrakteDatensammlung = New ZwischenSummiereRaum(i_datensammlung)
        Dim zwischen1 As AbstrakteDatensammlung = New ZwischenSummiereBlatt(zwischen2)
        Dim zwischen As AbstrakteDatensammlung = New ZwischenSummiereAufmaß(zwischen1)

        Dim datas As AbstrakteDatensammlung = New ZwischenSummiereGAEBPositionen(zwischen)

        Dim n = Nachrichtensteuerung.GetInstance()
        n.AktualisiereBerechnungsStatus("Auswertung " + Beschreibung() + " berechnen")

        datas.Auswerten()
        Dim t = datas.GetDaten()
        ' Merging has to happen before GetCopy below, because the copy is what the LVRLDekorierer
        ' stage works on.
        AbstrakteDatensammlung.Merge(t, datas.GetZwischenergebnisse())

        zwischen = datas.GetCopy()
        datas = New LVRLDekorierer(zwischen)
        datas.Auswerten()

        n = Nachrichtensteuerung.GetInstance()
        n.AktualisiereBerechnungsStatus("Auswertung " + Beschreibung() + " formatieren")

        Dim liste = datas.GetDaten()

        ' Rows are ordered by ordinal number, then Aufmaß, sheet and room, so all rows of one
        ' position are adjacent. The loop below relies on this, because it detects a new position
        ' only by comparing against the previous formatted ordinal number.
        Dim sortkriterien As New List(Of Type)
        sortkriterien.Add(GetType(AttributOrdnungszahlGAEB))
        sortkriterien.Add(GetType(AttributAufmaßNummer))
        sortkriterien.Add(GetType(AttributBlattNummer))
        sortkriterien.Add(GetType(AttributRaumNummer))

        Dim comp As New AufmassAddIn.AuswertePositionComparerLeeresAmEnde(sortkriterien)

        liste.Sort(comp)

        Dim s As New Stopwatch
        s.Start()

        ' VB array bounds are inclusive, so this gives rows 0 to Count+1 and four columns, which
        ' map to A to D. Array rows 0 and 1 hold the project header.
        Dim ar(liste.Count + 1, 3) As Object

        ar(0, 0) = "Objekt:"
        ar(0, 1) = i_projekt.BV1
        ar(1, 1) = i_projekt.BV2

        ' dataline is the array row being filled. Array row n lands in sheet row n+1.
        Dim dataline As Integer = 2
        ' Collects the room quantities of one sheet as text, for example "2.50 + 3.00 + ", until
        ' the sheet's own total row closes it.
        Dim manualFormula As String = ""
        Dim bAddOZ As Boolean = True
        Dim lastozstr As String = ""
        ' The Aufmaß number last labelled within the current position. It is reset to 0 whenever a
        ' new ordinal number starts.
        Dim single_g As Int32 = 0

        For Each p As AuswertePosition In liste
            ' Rows that have a formatted ordinal number but no quantity produce no output line at
            ' all.
            If p.GetAttribut(Of AttributMengeAufmaß)() Is Nothing AndAlso p.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing Then
                Continue For
            End If

            ' A header line with ordinal number, short text and unit is emitted only when the
            ' formatted ordinal number changes. Rows without one never start a header.
            If p.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing AndAlso p.GetAttribut(Of AttributOrdnungszahlFormat)().Wert <> lastozstr Then
                lastozstr = p.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
                bAddOZ = True
                single_g = 0
            Else
                bAddOZ = False
            End If

            If bAddOZ Then
                If p.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing Then ar(dataline, 0) = p.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
                If p.GetAttribut(Of AttributKurztextLV)() IsNot Nothing Then ar(dataline, 1) = p.GetAttribut(Of AttributKurztextLV)().Wert
                If p.GetAttribut(Of AttributEinheitLV)() IsNot Nothing Then ar(dataline, 3) = p.GetAttribut(Of AttributEinheitLV)().Wert
            End If

            If bAddOZ Then dataline += 1

            ' A row without a sheet number is treated as an Aufmaß total. Its label uses single_g
            ' before the check below may replace it.
            If p.GetAttribut(Of AttributBlattNummer)() IsNot Nothing Then
                ar(dataline, 1) = "Bl. " + CType(p.GetAttribut(Of AttributBlattNummer)().Wert, String) + ":"
            Else
                ar(dataline, 2) = "Summe Aufmaß " + single_g.ToString
            End If

            ' A changed Aufmaß number is labelled in column A. A row with no Aufmaß number at all
            ' is the position's grand total.
            If p.GetAttribut(Of AttributAufmaßNummer)() IsNot Nothing AndAlso single_g <> p.GetAttribut(Of AttributAufmaßNummer)().Wert Then
                ar(dataline, 0) = "Aufm. " + CType(p.GetAttribut(Of AttributAufmaßNummer)().Wert, String)

                single_g = p.GetAttribut(Of AttributAufmaßNummer)().Wert
            ElseIf p.GetAttribut(Of AttributAufmaßNummer)() Is Nothing Then
                ar(dataline, 2) = "Gesamtsumme"
            End If

            ' Room rows do not advance dataline, so successive room rows overwrite column D of the
            ' same array line. Only their text survives, in manualFormula. Example: rooms 2.50 and
            ' 3.00 followed by the sheet row 5.50 give one line with "Bl. 1:", "2.50 + 3.00 =" and
            ' 5.50, using the user's decimal format.
            If p.GetAttribut(Of AttributMengeAufmaß)() IsNot Nothing Then
                If p.GetAttribut(Of AttributRaumNummer)() IsNot Nothing Then
                    ar(dataline, 3) = p.GetAttribut(Of AttributMengeAufmaß)().Wert
                    manualFormula += p.GetAttribut(Of AttributMengeAufmaß)().Wert.ToString(Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString) + " + "
                Else
                    ar(dataline, 3) = p.GetAttribut(Of AttributMengeAufmaß)().Wert

                    If manualFormula <> "" Then
                        ' TrimEnd strips the trailing " + ", so "2.50 + 3.00 + " becomes "2.50 +
                        ' 3.00" before "=" is appended.
                        ar(dataline, 2) = manualFormula.TrimEnd({"+"c, " "c}) + "="
                        manualFormula = ""
                    End If

                    dataline += 1
                End If
            End If
        Next

        With i_ws
            ' Formats are set before the values are written. This way columns A to C take the
            ' values as text, and column D uses the user's quantity format.
            With .Columns("A:D")
                .Font.Size = 10
            End With

            With .Columns("A:C")
                .NumberFormat = "@"

                .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
            End With

            With .Columns("D")
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString()
            End With

            ' Writing the array in one assignment avoids per-cell COM calls. The target range
            ' spans dataline rows, so only array rows 0 to dataline-1 reach the sheet.
            .Range(i_ws.Cells(1, 1), i_ws.Cells(dataline, 4)).Value = ar

            With .UsedRange.Rows("1:2")
                .Font.Bold = True
            End With

            With .Range("B1:C1")
                .Merge()

                .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            End With

            With .Range("B2:C2")
                .Merge()

                .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            End With

            ' UsedRange is re-read on every pass, so the limit grows as rows are inserted. The
            ' loop starts at row 3, after the two header rows.
            Dim i As Integer = 3
            Do While i <= .UsedRange.Rows.Count
                ' A row with column A filled and column C empty gets a blank spacer row inserted
                ' above it. The position header lines written above have this shape. After the
                ' insert, i is advanced so that the grey band is applied to the moved row itself.
                If WorksheetFunktionen.GetCellValueAsString(i_ws, i, 1) <> "" AndAlso WorksheetFunktionen.GetCellValueAsString(i_ws, i, 3) = "" Then
                    .Rows(i).Insert(Excel.XlInsertShiftDirection.xlShiftDown)
                    With .Rows(i)
                        With .Interior
                            .ColorIndex = 0
                        End With

                        .RowHeight = 17
                    End With
                    i += 1

                    With .Range(.Cells(i, 1), .Cells(i, 4))
                        .Font.Size = 11
                        .Font.Bold = True

                        With .Interior
                            .Color = RGB(200, 200, 200)
                        End With

                        .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium
                        .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin

                        .RowHeight = 21

                        .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    End With

                    .Range(.Cells(i, 2), .Cells(i, 3)).Merge()

                ElseIf WorksheetFunktionen.GetCellValueAsString(i_ws, i, 2) <> "" Then
                    'Ordnungszahl + Kurztext

                    With .Range("A" + i.ToString)
                        .Font.Italic = True
                        .Font.Bold = True
                    End With

                    With .Range(.Cells(i, 2), .Cells(i, 4))
                        .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    End With

                    With .Range("D" + i.ToString)
                        .VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                        .Font.Bold = True
                    End With

                ElseIf WorksheetFunktionen.GetCellValueAsString(i_ws, i, 1) = "" AndAlso WorksheetFunktionen.GetCellValueAsString(i_ws, i, 2) = "" Then
                    If WorksheetFunktionen.GetCellValueAsString(i_ws, i - 1, 2) = "" Then
                        With .Range(.Cells(i, 3), .Cells(i, 4))
                            With .Font
                                .Bold = True
                                .Size = 11
                            End With
                            .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                            .RowHeight = 21
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                        End With

                        With .Range(.Cells(i, 1), .Cells(i, 4))
                            .Interior.Color = RGB(200, 200, 200)
                            .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
                            .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                            .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        End With
                    Else
                        With .Range(.Cells(i, 3), .Cells(i, 4))
                            With .Font
                                .Bold = True
                                .Italic = True
                            End With
                            .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                            .RowHeight = 18
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                        End With
                        .Range(.Cells(i, 1), .Cells(i, 4)).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                        .Range(.Cells(i, 2), .Cells(i, 4)).Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium
                        .Range("A" + i.ToString).IndentLevel = 1
                    End If
                End If
                i += 1
            Loop

            ' Column C keeps a fixed width with wrapping, so that long formula text wraps instead
            ' of widening the sheet.
            .Columns("A:B").AutoFit()
            .Columns("D").AutoFit()
            With .Columns("C")
                .ColumnWidth = 70
                .WrapText = True
            End With

            ' Selecting the worksheet makes it active. The SeitenEinrichter calls below work on
            ' the application's active sheet.
            .Select()
        End With

        Dim layout As New ExcelDruckLayout

        With layout
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 8, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterHeader = New ExcelDruckLayoutString("Auswertung mit Einzelmassen" & Chr(13) & i_überschrift, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & Chr(13) & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' "&P" and "&N" are Excel header codes for the current page number and the page count.
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

            .Orientation = Excel.XlPageOrientation.xlPortrait

            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 0.8
            .HeaderMargin = 0.4
            .FooterMargin = 0.4

            .TitleRows = New Integer() {1, 3}
            .PrintArea = "$A:$D"

            .Zoom = -1
            .BlackAndWhite = False

            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With

        ' The page layout is applied in three calls on the application, each using the same layout
        ' object.
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, layout)

        ' The measured time covers everything from the array building onward, not the earlier
        ' evaluation steps.
        s.Stop()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", s.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub
End Class
