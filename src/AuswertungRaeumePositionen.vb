' Builds a room-by-position report in Excel: the data collection is evaluated, pivoted into a
' room-by-position matrix of measured quantities, and written to a worksheet. The matrix is
' consumed in column chunks, one worksheet per chunk. Each chunk gets 30-row blocks with a running
' subtotal, the LV quantity, the LV unit price and a resulting price. Each later sheet's project
' total formula adds the previous sheet's total, so the sheets must be created in order.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Report variant grouped by room and position; it prints rooms and is not marked internal.
''' </summary>
Public Class AuswertungRäumePositionen
    Inherits Auswertung

    Public Overrides Function Beschreibung() As String
        Beschreibung = "nach Räumen und Positionen"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        EnthältRäume = True
    End Function

    Public Overrides Function Intern() As Boolean
        Intern = False
    End Function

    ''' <summary>
    ''' Writes the whole report starting on i_ws; because i_ws is ByRef, the caller ends up holding
    ''' the last sheet created when the data needs more than one sheet.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        'Hier passiert die Musik

        Dim component4Datensammlung As AbstrakteDatensammlung
        ' Wraps the collection in three decorators, innermost SummiereBlatt and outermost
        ' LVRLDekorierer; only the outermost one is evaluated and read below.
        Dim decorator4Datensammlung As AbstrakteDatensammlung = New SummiereBlatt(i_datensammlung)
        Dim component4Aufmaß As AbstrakteDatensammlung = New SummiereAufmaß(decorator4Datensammlung)
        component4Datensammlung = New LVRLDekorierer(component4Aufmaß)

        Dim steuerung As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance()
        steuerung.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")

        ' Runs the evaluation on the decorated collection before GetDataTable reads its table.
        component4Datensammlung.Auswerten()

        'Bedingungen für die Auswertung definieren
        Dim lageArray() As Type = {GetType(AttributRaumNummer)}

        ' Attribute groups for the pivot: the LV attributes form the check group, the room number
        ' the location group and the measured quantity the value group.
        Dim prüfungsArray() As Type = {GetType(AttributMengeLV), GetType(AttributEinzelpreisLV), _
                                       GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat), _
                                       GetType(AttributKurztextLV), GetType(AttributEinheitLV)}

        Dim wertArray() As Type = {GetType(AttributMengeAufmaß)}

        'Daten für interne Weiterverarbeitung herausfiltern
        Dim dictionary4überschriften = New Dictionary(Of String, Überschrift)
        ' The same heading dictionary is passed to GetDataTable and to all three pivot
        ' definitions, so they work from one set of column headings.
        Dim lvTable As System.Data.DataTable = component4Datensammlung.GetDataTable(dictionary4überschriften)

        Dim prüfungsPivot As PivotZeilenSpalten = New PivotZeilenSpalten(prüfungsArray, _
                                                                         dictionary4überschriften)
        Dim lagePivot As PivotZeilenSpalten = New PivotZeilenSpalten(lageArray, dictionary4überschriften)
        Dim wertPivot As PivotZeilenSpalten = New PivotZeilenSpalten(wertArray, dictionary4überschriften)

        Dim aufmaßTable As System.Data.DataTable = PivotTabelle.PivotTabelleErstellen(lvTable, prüfungsPivot, lagePivot, wertPivot)

        'Layout aufbereiten und darstellen
        steuerung = Nachrichtensteuerung.GetInstance()
        steuerung.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")


        ' stopUhr times single formatting steps for debug messages; stopUhr2 times the whole
        ' formatting loop.
        Dim stopUhr As Stopwatch = New Stopwatch()
        Dim stopUhr2 As Stopwatch = New Stopwatch()
        stopUhr2.Start()

        Dim aufmaßWerteStrMatrix(,) As String = AuswertungFormatierer.TableToStringMatrix(aufmaßTable)
        Dim spaltenZahlIndex As Integer = 0
        Dim referenzPageName As String = ""
        Dim referenzColumnLetter As String = ""
        ' Kept before the loop because i_ws is replaced by each new sheet, and every extra sheet
        ' is named from it, e.g. "Blatt_2", "Blatt_3".
        Dim originalWorksheetName = i_ws.Name
        Dim aufmasswerteTeilDoubles(,) As String

        'als erste Seite käme der allgemeine Prüfvermerk
        'in Anbetracht der Tatsache, dass es höchstwahrscheinlich keinen mehrspaltigen Prüfvermerk gibt,
        'wird das Blatt nur fortgeschrieben

        aufmasswerteTeilDoubles = AuswertungFormatierer.SpalteMatrixMaxSpalten(aufmaßWerteStrMatrix, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 1, 12, 1, 0)

        ' The same SpalteMatrixMaxSpalten call repeats at the end of each pass; the loop relies on
        ' successive calls returning the next column chunk of the matrix and finally Nothing.
        While Not aufmasswerteTeilDoubles Is Nothing

            spaltenZahlIndex = spaltenZahlIndex + 1
            'die LV-Nummern kommen aus der Tabelle aufmaßTable und werden hier eingetragen.

            If spaltenZahlIndex > 1 Then
                ' Adds the new sheet after the previous chunk's sheet (second argument of
                ' Sheets.Add is After), so chunk sheets stay in sequence.
                Dim parentWorkbook As Microsoft.Office.Interop.Excel.Workbook = i_ws.Parent
                i_ws = parentWorkbook.Sheets.Add(, parentWorkbook.Sheets.Item(referenzPageName))
                'hier Anpassungen
                i_ws.Name = originalWorksheetName & "_" & spaltenZahlIndex.ToString()
                parentWorkbook = Nothing
            End If


            ' Saves the first two matrix rows (LV quantity and unit price per position) as numbers
            ' before rows 1:2 are deleted from the sheet; column 0 of the chunk is the label
            ' column, so chunk column sp goes to index sp - 1.
            Dim aufmasswerteDoubles(2, aufmasswerteTeilDoubles.GetUpperBound(1) - 1) As Double
            Dim zeile As Integer

            For zeile = 0 To 1
                For sp = 1 To (aufmasswerteTeilDoubles.GetUpperBound(1))
                    Try
                        ' Cells that cannot be converted, such as empty strings, become 0.0 so the
                        ' later multiplication still yields a number.
                        aufmasswerteDoubles(zeile, sp - 1) = CDbl(aufmasswerteTeilDoubles(zeile, sp))
                    Catch
                        aufmasswerteDoubles(zeile, sp - 1) = 0.0
                    End Try
                Next
            Next

            With i_ws

                ' Rows 1 to 3 are set to text first so Excel keeps the headings as written instead
                ' of converting them.
                .Rows("1:3").NumberFormat = "@"

                stopUhr.Restart()

                ' Writes the whole chunk in one call, starting at A1 and sized to the matrix
                ' bounds.
                .Range(.Cells(1, 1), .Cells(aufmasswerteTeilDoubles.GetUpperBound(0) + 1, aufmasswerteTeilDoubles.GetUpperBound(1) + 1)).Value = aufmasswerteTeilDoubles

                stopUhr.Stop()
                steuerung = Nachrichtensteuerung.GetInstance()
                steuerung.SendeDebugNachricht((stopUhr.ElapsedMilliseconds).ToString, _
                                                         "Dauer Werte schreiben:", Nachrichtensteuerung.NachrichtenStil.Hinweis)


                'Brechnungszeilen löschen (bisher noch)
                .Rows("1:2").Delete()

                'TextToColumns
                Dim rowCount As Integer
                Dim colCount As Integer
                Dim colCounter As Integer


                ' UsedRange starts at A1 here because the data was written from A1, so its counts
                ' equal the last used row and column.
                rowCount = .UsedRange.Rows.Count
                colCount = .UsedRange.Columns.Count

                stopUhr.Restart()

                For colCounter = 2 To colCount
                    ' Re-parses each data column from row 2 down so the values, written as
                    ' strings, become real numbers that the SUM formulas below can add.
                    .Range(.Cells(2, colCounter), .Cells(rowCount, colCounter)).TextToColumns( _
                      Destination:=.Cells(2, colCounter), _
                      DataType:=XlTextParsingType.xlDelimited, _
                      TextQualifier:=XlTextQualifier.xlTextQualifierDoubleQuote)
                Next
                stopUhr.Stop()
                steuerung = Nachrichtensteuerung.GetInstance()
                steuerung.SendeDebugNachricht((stopUhr.ElapsedMilliseconds).ToString, _
                                                         "Dauer TextToColumns:", Nachrichtensteuerung.NachrichtenStil.Hinweis)

                'hBreaks einfügen

                stopUhr.Restart()
                Dim zeilenAnzahl As Integer
                ' The loop below assumes this leaves blocks of 30 rows, the last four of each
                ' being empty rows for the summary lines.
                zeilenAnzahl = AuswertungFormatierer.LeerZeilenEinfügen(i_ws, 3, 30, 4, True)
                stopUhr.Stop()
                steuerung = Nachrichtensteuerung.GetInstance()
                steuerung.SendeDebugNachricht((stopUhr.ElapsedMilliseconds).ToString, _
                                                         "Dauer HBreaks:", Nachrichtensteuerung.NachrichtenStil.Hinweis)


                stopUhr.Restart()
                'nun Summenformeln und Einzelpreisberechnung und Prüfvermerk-Teil einfügen
                rowCount = .UsedRange.Rows.Count

                ' Block zeile ends at row zeile*30+3. For zeile = 1: row 30 = SUM(B4:B29), row 31
                ' LV quantity, row 32 unit price, row 33 = B30*B32. For zeile = 2 the sum in row
                ' 60 is SUM(B34:B59)+B30, carrying the running subtotal forward. rowCount \ 30
                ' drops a partial block, e.g. 95 rows give 3 blocks.
                For zeile = (rowCount \ 30) To 1 Step -1

                    Dim untereGrenze As Integer = zeile * 30 + 3


                    If zeile = 1 Then
                        ' Assigning one relative formula to a multi-cell range makes Excel shift
                        ' the column per cell, so column C gets SUM(C4:C29) and so on.
                        .Range(.Cells(untereGrenze - 3, 2), .Cells(untereGrenze - 3, colCount)).Formula = _
                          "=Sum(B" & untereGrenze - 30 + 1 & ":B" & (untereGrenze - 4).ToString() & ")"
                    Else
                        .Range(.Cells(untereGrenze - 3, 2), .Cells(untereGrenze - 3, colCount)).Formula = _
                          "=Sum(B" & untereGrenze - 30 + 1 & ":B" & (untereGrenze - 4).ToString() & _
                          ") + B" & (untereGrenze - 30 - 3).ToString()
                    End If


                    .Range(.Cells(untereGrenze, 2), .Cells(untereGrenze, colCount)).Formula = "=B" & (untereGrenze - 3).ToString() & "*B" & (untereGrenze - 1).ToString()

                    ' Only the last block's running subtotal is labelled as the total; earlier
                    ' blocks are labelled as partial sums.
                    If zeile = (rowCount \ 30) Then

                        .Range("A" & untereGrenze - 3).Value = "Summe:"
                        .Range("A" & untereGrenze).Value = "Ges.preis Ist:"
                    Else
                        .Range("A" & untereGrenze - 3).Value = "Teilsumme:"
                        .Range("A" & untereGrenze).Value = "Ges.preis Ist:"
                    End If

                    .Range("A" & untereGrenze - 2).Value = "Anzahl LV:"
                    .Range("A" & untereGrenze - 1).Value = "Einzelpreis LV:"

                    ' Restores the saved quantity and unit price rows under every block, columns B
                    ' to the last used column.
                    .Range("B" & (untereGrenze - 2).ToString & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount) & (untereGrenze - 1).ToString()).Value = aufmasswerteDoubles

                Next
                stopUhr.Stop()
                steuerung = Nachrichtensteuerung.GetInstance()
                steuerung.SendeDebugNachricht((stopUhr.ElapsedMilliseconds).ToString, _
                                                         "Dauer Zwischensummenbereiche:", Nachrichtensteuerung.NachrichtenStil.Hinweis)


                'VPageBreaks einfügen

                stopUhr.Restart()
                Dim spaltenAnzahl As Integer
                ' The column count returned here and the row count from LeerZeilenEinfügen are
                ' later passed to SeitenZoomAnpassen.
                spaltenAnzahl = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 1, 12, 1, True, 1)
                stopUhr.Stop()
                steuerung = Nachrichtensteuerung.GetInstance()
                steuerung.SendeDebugNachricht((stopUhr.ElapsedMilliseconds).ToString, _
                                                         "Dauer VBreaks:", Nachrichtensteuerung.NachrichtenStil.Hinweis)
                ' Recounted because inserting columns changes the used range.
                rowCount = .UsedRange.Rows.Count
                colCount = .UsedRange.Columns.Count

                'Layout-Routinen
                .Rows("1:" & rowCount.ToString).Font.Size = 10

                .Rows(1).RowHeight = 18
                .Rows(2).RowHeight = 67
                .Rows(3).RowHeight = 15

                Dim lastColumnLetter As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount)
                .Range("B1:" & lastColumnLetter & "2").ColumnWidth = 9

                With .Range("A1:" & lastColumnLetter & "2").Font
                    .Size = 8
                    .Bold = False
                    .Name = "Arial"
                End With

                .Range("A1").Font.Bold = True

                .Range("A3").Value = "Raum"

                .Columns(1).ColumnWidth = 17

                With .Columns("B:" & lastColumnLetter)
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                    .ShrinkToFit = True
                End With

                With .Columns("A")
                    .NumberFormat = "@"
                    .VerticalAlignment = XlVAlign.xlVAlignCenter
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                End With

                With .Rows("1")
                    .VerticalAlignment = XlVAlign.xlVAlignCenter
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                End With

                With .Rows("2")
                    .VerticalAlignment = XlVAlign.xlVAlignTop
                    .HorizontalAlignment = XlHAlign.xlHAlignLeft
                    .WrapText = True
                End With

                ' Applied again because the number format on columns B onward also covered rows 1
                ' to 3.
                .Rows("1:3").NumberFormat = "@"

                .Range("A2").HorizontalAlignment = XlHAlign.xlHAlignCenter

                'enable the border around the Used Range
                .UsedRange.Borders.LineStyle = XlLineStyle.xlContinuous

                For zeile = (rowCount \ 30) To 1 Step -1

                    Dim untereGrenze As Integer = zeile * 30 + 3

                    ' Per block: medium line under the last data row, thick under the subtotal,
                    ' medium under the quantity and price pair, thick under the price row.
                    .Range("A" & untereGrenze - 4 & ":" & lastColumnLetter & (untereGrenze - 4).ToString()).Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                    .Range("A" & untereGrenze - 3 & ":" & lastColumnLetter & (untereGrenze - 3).ToString()).Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlThick
                    .Range("A" & untereGrenze - 2 & ":" & lastColumnLetter & (untereGrenze - 1)).Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
                    .Range("A" & untereGrenze & ":" & lastColumnLetter & (untereGrenze)).Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlThick

                    ' The unit price and resulting price rows use the price format instead of the
                    ' quantity format.
                    .Range("B" & (untereGrenze - 1).ToString & ":" & lastColumnLetter & (untereGrenze).ToString).NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString

                Next

                If Not aufmaßWerteStrMatrix Is Nothing Then
                    ' The label "Teil-" / "Projekt-" / "summe" is stacked in the last column above
                    ' the project total in row rowCount.
                    With .Cells(rowCount - 3, colCount)

                        .Value = "Teil-"
                        .Font.Bold = True
                        .HorizontalAlignment = XlHAlign.xlHAlignRight

                    End With
                End If

                With .Cells(rowCount - 2, colCount)

                    .Value = "Projekt-"

                End With

                With .Cells(rowCount - 1, colCount)
                    .Value = "summe"
                End With

                If spaltenZahlIndex = 1 Then
                    ' Rounds each resulting price to the configured price decimals before adding,
                    ' so the total matches the prices as displayed.
                    .Cells(rowCount, colCount).Formula = "=sumproduct(round(B" & _
                                              rowCount & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount - 1) & _
                                              rowCount & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"
                Else
                    ' Later sheets add the previous sheet's total cell at the same row number;
                    ' this holds because every sheet is cut from the same matrix by columns and
                    ' has the same rows.
                    .Cells(rowCount, colCount).Formula = "='" & referenzPageName & "'!" & _
                        referenzColumnLetter & rowCount.ToString() & "+sumproduct(round(B" & _
                        rowCount & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount - 1) & _
                        rowCount & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"
                End If


                .Range(lastColumnLetter & "1").Value = ""
                .Range(lastColumnLetter & rowCount & ":" & lastColumnLetter & rowCount + 3).Font.Bold = True
                .Range(lastColumnLetter & rowCount & ":" & lastColumnLetter & rowCount + 3).HorizontalAlignment = XlHAlign.xlHAlignCenter

                With .Range(.Cells(rowCount - 2, colCount), .Cells(rowCount, colCount))
                    .Font.Bold = True
                    .HorizontalAlignment = XlHAlign.xlHAlignRight
                End With

                If Benutzereinstellungen.GetInstance.KommentareSiemens Then
                    Dim columnLetter As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount)

                    ' The discount is written as a negative amount below the total, and the grand
                    ' total below that, with a double line.
                    If i_projekt.Rabatt > 0 Then

                        With .Cells(rowCount + 1, colCount)
                            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                            ' Rabatt.ToString uses the current culture, but Formula expects a dot
                            ' decimal separator, so e.g. 2,5 becomes "2.5".
                            .Formula = "=" & columnLetter & rowCount.ToString & "*" & _
                              i_projekt.Rabatt.ToString.Replace(",", ".") & "/100*(-1)"
                            .HorizontalAlignment = XlHAlign.xlHAlignRight
                            .Font.Bold = True
                        End With

                        With .Cells(rowCount + 1, colCount - 1)
                            .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
                            .Font.Bold = True
                            .HorizontalAlignment = XlHAlign.xlHAlignRight
                            .ShrinkToFit = False
                        End With

                        With .Cells(rowCount + 2, colCount)
                            .Formula = "=" & columnLetter & rowCount.ToString & "+" & _
                            columnLetter & (rowCount + 1).ToString
                            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                            .Font.Bold = True
                            .HorizontalAlignment = XlHAlign.xlHAlignRight
                            .Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlDouble
                        End With

                        With .Cells(rowCount + 2, colCount - 1)
                            .Value = "Gesamtsumme"
                            .Font.Bold = True
                            .HorizontalAlignment = XlHAlign.xlHAlignRight
                            .ShrinkToFit = False
                        End With

                        ' Removes any break between the total and the discount row and adds one
                        ' after the grand total, so the three lines print together.
                        .Rows(rowCount + 1).PageBreak = XlPageBreak.xlPageBreakNone
                        .HPageBreaks.Add(.Cells(rowCount + 3, 1))

                    End If

                End If

                ' The sheet is selected first because the SeitenEinrichter calls set up the active
                ' sheet through the Application.
                .Select()

                Dim druckLayout As ExcelDruckLayout = New ExcelDruckLayout()

                With druckLayout
                    'Kopfzeile wie in Formvorlage
                    .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    ' Chr(13) splits each header section into two lines.
                    .CenterHeader = New ExcelDruckLayoutString("Raumweiser Gesamtstand" & Chr(13) & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .RightHeader = New ExcelDruckLayoutString(i_projekt.BV1 & Chr(13) & i_projekt.BV2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)

                    'Fußzeile
                    .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

                    'Seite zentrieren
                    .CenterHorizontally = False
                    .CenterVertically = True

                    'Seitenränder
                    .LeftMargin = 0.6
                    .RightMargin = 0.6
                    .BottomMargin = 0.8
                    .TopMargin = 1.0
                    .HeaderMargin = 0.4
                    .FooterMargin = 0.4

                    ' Rows 1 to 3 and column A repeat on every printed page.
                    .TitleRows = {1, 3}
                    .TitleColumns = {1, 1}

                    .FitToPagesTall = 0 '0 = seitenumbruch durch Excel-Funktion
                    .FitToPagesWide = 0

                    .Zoom = -1 'False

                    .Orientation = XlPageOrientation.xlLandscape

                End With

                ' Print area, page setup and print titles are applied in this order, then the zoom
                ' is adjusted from the inserted row and column counts.
                SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(.Application, druckLayout)
                SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(.Application, druckLayout)
                SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(.Application, druckLayout)

                AuswertungFormatierer.SeitenZoomAnpassen(i_ws, spaltenAnzahl, zeilenAnzahl)

                ' Remembered so the next sheet's total formula can reference this sheet's total
                ' cell.
                referenzPageName = .Name
                referenzColumnLetter = AufmaßLayout.KonvSpaltenNrInBuchstabe(colCount)

            End With

            aufmasswerteTeilDoubles = AuswertungFormatierer.SpalteMatrixMaxSpalten(aufmaßWerteStrMatrix, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 1, 12, 1, 0)
        End While
        ' Total formatting time over all sheets.
        stopUhr2.Stop()
        steuerung = Nachrichtensteuerung.GetInstance()
        steuerung.SendeDebugNachricht("Formatierung in ms", (stopUhr2.ElapsedMilliseconds).ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub
End Class
