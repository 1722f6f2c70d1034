' Writes an evaluation of measured quantities per position into one or more Excel worksheets.
' PrintToWorksheet wraps the incoming data collection in three decorators, evaluates it, pivots
' the resulting table and turns the pivot into a string matrix. That matrix is then taken in
' column-limited pieces until SpalteMatrixMaxSpalten returns Nothing. Each piece gets its own
' sheet with LV quantity and unit price rows, a cumulative subtotal block every 30 rows, and a
' grand total that also adds the previous sheet's total, so the sheets must be built in order.
Imports AufmaßDB
Imports Microsoft.Office.Interop
Public Class AuswertungAufmaßePositionen

    Inherits Auswertung

    ''' <summary>
    ''' Returns the label that PrintToWorksheet puts into both of its status messages.
    ''' </summary>
    Public Overrides Function Beschreibung() As String

        Return "nach Aufmaßen und Positionen"

    End Function

    '''<summary>
    '''Überschreibt PrintToWorksheet der Klasse Auswertung.
    '''</summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        Dim dekorierer As AbstrakteDatensammlung
        ' SummiereRaum wraps the raw collection, SummiereBlatt wraps that, and LVRLDekorierer is
        ' the outermost layer; Auswerten and GetDataTable are called only on the outermost object.
        Dim summiererraum As AbstrakteDatensammlung = New SummiereRaum(i_datensammlung)
        Dim summiererblatt As AbstrakteDatensammlung = New SummiereBlatt(summiererraum)
        dekorierer = New LVRLDekorierer(summiererblatt)

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")

        dekorierer.Auswerten()
        ' Attribute types for the pivot: the Aufmaß key and number build the hierarchical columns,
        ' the LV attributes in the next array build the rows, and the Aufmaß quantity is the
        ' value.
        Dim SchlüsselDockID() As Type = {GetType(AttributAufmaßNummerSchlüssel), GetType(AttributAufmaßNummer)}
        Dim zeilen() As Type = {GetType(AttributMengeLV), GetType(AttributEinzelpreisLV), GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat), GetType(AttributKurztextLV), GetType(AttributEinheitLV)}
        Dim daten() As Type = {GetType(AttributMengeAufmaß)}

        Dim stringraumuntertitelüberschrift As New Dictionary(Of String, Überschrift)

        ' The same dictionary instance goes to GetDataTable first and then to all three
        ' PivotZeilenSpalten, so this call has to come before their construction.
        Dim dt As DataTable = dekorierer.GetDataTable(stringraumuntertitelüberschrift)

        Dim pivotzeilen As PivotZeilenSpalten = New PivotZeilenSpalten(zeilen, stringraumuntertitelüberschrift)
        Dim pivotdIDfürhierarchischeSpalten As PivotZeilenSpalten = New PivotZeilenSpalten(SchlüsselDockID, stringraumuntertitelüberschrift)
        Dim pivotdaten As PivotZeilenSpalten = New PivotZeilenSpalten(daten, stringraumuntertitelüberschrift)


        Dim pdt As System.Data.DataTable
        pdt = PivotTabelle.PivotTabelleErstellen(dt, pivotzeilen, pivotdIDfürhierarchischeSpalten, pivotdaten)

        Dim i As Integer
        Dim returnValue As Integer
        Dim matrix1(,) As String
        Dim matrix2(,) As String
        Dim dMatrix(,) As Double

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")
        Dim uhr As New Stopwatch
        uhr.Start()
        '1. Schritt Formatierung in eine Matrix schreiben

        matrix1 = AuswertungFormatierer.TableToStringMatrix(pdt)
        '1a Ausgabefunktion, die je nach Spaltenzahl die Ausgabe in mehrere Sheets ausgibt.

        Dim zähler As Integer
        zähler = 0

        Dim wsName As String
        Dim mengenspalte As String
        Dim vorigeMengenspalte As String
        wsName = ""
        vorigeMengenspalte = ""
        Dim blattname As String

        blattname = i_ws.Name

        'Wird blockweise übertragen zellblockgrösse mit Zeilenzahl und Spaltenzahl werden festgelegt
        matrix2 = AuswertungFormatierer.SpalteMatrixMaxSpalten(matrix1, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 1, 12, 1, 0)

        'Alle anderen fast ohne zusätzliche Änderung ablaufen lassen

        While matrix2 IsNot Nothing
            zähler = zähler + 1
            If zähler > 1 Then
                ' From the second piece on, a new sheet is added after the sheet written in the
                ' previous pass (wsName). For an original sheet named "Stand", the new sheets are
                ' named "Stand_2", "Stand_3" and so on. Because i_ws is ByRef, the caller ends up
                ' holding the last sheet.
                Dim wb As Microsoft.Office.Interop.Excel.Workbook = i_ws.Parent
                i_ws = wb.Sheets.Add(, wb.Sheets(wsName), , )
                i_ws.Name = blattname & "_" & zähler.ToString

            End If

            ' Holds the first two matrix rows as numbers, one column per matrix column from index
            ' 1 on, because those rows are deleted from the sheet below and written back into
            ' every subtotal block.
            ReDim dMatrix(2, matrix2.GetUpperBound(1) - 1)

            For k = 0 To 1
                For m = 1 To matrix2.GetUpperBound(1)
                    ' CDbl raises an exception if a cell in the first two rows of the piece is not
                    ' numeric.
                    dMatrix(k, m - 1) = CDbl(matrix2(k, m))
                Next
            Next

            With i_ws
                ' Rows 1 to 3 are set to text before writing, so the header values are not
                ' converted by Excel.
                .Rows("1:3").NumberFormat = "@"
                .Range(.Cells(1, 1), .Cells(matrix2.GetUpperBound(0) + 1, matrix2.GetUpperBound(1) + 1)).Value = matrix2
                ' Removes the two numeric rows that were written with the matrix; their values
                ' stay in dMatrix.
                .Rows("1:2").Delete()

                Dim gesZeilen As Integer = .UsedRange.Rows.Count
                Dim gesSpalten As Integer = .UsedRange.Columns.Count
                '3. Formatierung 1

                For j = 2 To gesSpalten
                    ' The matrix is written as strings, and TextToColumns re-parses each column
                    ' from row 2 down so that the cells become real numbers that the SUM formulas
                    ' below can add.
                    .Range(.Cells(2, j), .Cells(gesZeilen, j)).TextToColumns(Destination:=.Cells(2, j),
                                                                         DataType:=Excel.XlTextParsingType.xlDelimited,
                                                                         TextQualifier:=Excel.XlTextQualifier.xlTextQualifierDoubleQuote)
                Next


                'Füge vor jeder 33 Zeile eine neue Zeile ein , da diese Zellen addiert werden sollen
                Dim LeZeZ As Integer = AuswertungFormatierer.LeerZeilenEinfügen(i_ws, 3, 30, 4, True)
                ' Recounted because LeerZeilenEinfügen has changed the number of used rows.
                gesZeilen = .UsedRange.Rows.Count

                ' Each block of 30 rows ends in four rows: subtotal (returnValue-3), LV quantity,
                ' LV unit price and total price (returnValue). For example, with 63 used rows
                ' there are two blocks, ending at rows 33 and 63.
                For i = gesZeilen \ 30 To 1 Step -1
                    returnValue = i * 30 + 3

                    If i = 1 Then
                        ' The formula is written to the whole row from B to the last column, and
                        ' Excel shifts the relative column letter per cell, so each column sums
                        ' only itself. For i = 1, row 30 gets =Sum(B4:B29).
                        .Range(.Cells(returnValue - 3, 2), .Cells(returnValue - 3, gesSpalten)).Formula = "=Sum(B" & (returnValue - 30 + 1).ToString & ":B" & (returnValue - 4).ToString & ")"
                    Else
                        ' Later blocks add the previous block's subtotal, so the totals run on.
                        ' For i = 2, row 60 gets =Sum(B34:B59) + B30.
                        .Range(.Cells(returnValue - 3, 2), .Cells(returnValue - 3, gesSpalten)).Formula = "=Sum(B" & (returnValue - 30 + 1).ToString & ":B" & (returnValue - 4).ToString & ") + B" & (returnValue - 30 - 3).ToString
                    End If

                    ' Total price is subtotal times LV unit price. For i = 2, row 63 gets
                    ' =B60*B62.
                    .Range(.Cells(returnValue, 2), .Cells(returnValue, gesSpalten)).Formula = "=B" & (returnValue - 3).ToString & "*B" & (returnValue - 1).ToString

                    ' The block handled first, the last one on the sheet, gets the plain "Summe:"
                    ' labels. Every other block is labelled with the column A value of its last
                    ' data row (returnValue-4).
                    If i = gesZeilen \ 30 Then
                        .Range("A" & (returnValue - 3)).Value = "Summe:"
                        .Range("A" & returnValue).Value = "Ges.preis Ist:"
                    Else
                        .Range("A" & (returnValue - 3)).Value = "Teilsumme bis Nr. " & .Range("A" & (returnValue - 4)).Value.ToString & ":"
                        .Range("A" & (returnValue)).Value = "Ges.preis bis Nr. " & .Range("A" & (returnValue - 4)).Value.ToString & " Ist:"
                    End If

                    .Range("A" & (returnValue - 2)).Value = "Anzahl LV:"
                    .Range("A" & (returnValue - 1)).Value = "Einzelpreis LV:"
                    ' Puts the LV quantity and unit price from dMatrix into the two middle rows of
                    ' every block, across columns B to the last column.
                    .Range("B" & (returnValue - 2) & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten) & (returnValue - 1)).Value = dMatrix
                Next

                'Füge vor jeder ersten (1.) Spalte 2 neue ein.
                Dim LeSpZ As Integer = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 1, 12, 1, True, 1)
                ' Row and column counts are read again after LeerSpaltenEinfügen, and mengenspalte
                ' becomes the letter of the new last column.
                gesZeilen = .UsedRange.Rows.Count
                gesSpalten = .UsedRange.Columns.Count
                mengenspalte = AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten)

                '8. Formatierung der Worksheets
                .Rows("1:" & gesZeilen.ToString).Font.Size = 10
                .Rows(1).RowHeight = 18
                .Rows(2).RowHeight = 67
                .Rows(3).RowHeight = 15
                .Range("B2:" & mengenspalte & "2").WrapText = True
                .Range("A2:" & mengenspalte & "2").horizontalalignment = Excel.XlHAlign.xlHAlignLeft
                .Range("A2:" & mengenspalte & "2").verticalalignment = Excel.XlVAlign.xlVAlignTop
                .Range("A1:" & mengenspalte & "1").verticalalignment = Excel.XlVAlign.xlVAlignCenter
                .Range("A1:" & mengenspalte & "1").horizontalalignment = Excel.XlHAlign.xlHAlignCenter
                .Range("A2").horizontalalignment = Excel.XlHAlign.xlHAlignCenter
                .Range("B1:" & mengenspalte & "2").ColumnWidth = 9
                With .Range("A1:" & mengenspalte & "2").Font
                    .Size = 8
                    .Bold = False
                    .Name = "Arial"
                End With
                .Range("A1").Font.Bold = True

                .Range("A3").Value = "Aufmaß"
                .Columns(1).ColumnWidth = 17

                With .Columns("B:" & mengenspalte)
                    .numberformat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                    .shrinktofit = True
                End With


                ' Column A and the header rows are set to text again after the number format was
                ' applied to all the other columns.
                .Columns("A").numberformat = "@"
                .Rows("1:3").NumberFormat = "@"

                'Randgestaltung zum Schluß
                'Randgestaltung in die Hilfsspalte einfügen, die Vorspaltennummerierung entspricht
                For i = gesZeilen \ 30 To 1 Step -1

                    returnValue = i * 30 + 3


                    ' Goes over the same 30-row blocks as the subtotal loop. The thin grid from A1
                    ' down to each block's end is applied again per block, and the heavier bottom
                    ' edges mark the last data row, the subtotal row and the end of the block.
                    .Range("A3:" & mengenspalte & (returnValue - 2)).VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    .Range("A3:A" & (returnValue - 3)).horizontalalignment = Excel.XlHAlign.xlHAlignCenter
                    .Range("B3:" & mengenspalte & returnValue).horizontalalignment = Excel.XlHAlign.xlHAlignRight
                    .Range("A" & returnValue - 3 & ":A" & returnValue).horizontalalignment = Excel.XlHAlign.xlHAlignRight

                    .Range("A1:" & mengenspalte & returnValue).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    .Range("A" & (returnValue - 4) & ":" & mengenspalte & (returnValue - 4)).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
                    'Randgestaltung die gesamtrechnung bleibt durch dickere RändernormalesRechteck
                    .Range("A" & (returnValue - 3) & ":" & mengenspalte & (returnValue - 3)).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThick
                    'Randgestaltung die ist soll rechnung bleibt durch dickere Ränder normalesRechteck
                    .Range("A" & (returnValue - 2) & ":" & mengenspalte & (returnValue - 1)).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
                    .Range("A" & returnValue & ":" & mengenspalte & returnValue).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThick
                    ' Uses the price format for the unit price and total price rows and keeps the
                    ' quantity format on the other rows.
                    .Range("B" & (returnValue - 1) & ":" & mengenspalte & returnValue).NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString

                Next
                If matrix1 IsNot Nothing Then
                    ' The last column's three cells above the final row read "Teil-", "Projekt-"
                    ' and "summe", which labels the grand total written into the final row.
                    With .Cells(gesZeilen - 3, gesSpalten)
                        .Value = "Teil-"
                        .Font.Bold = True
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                    End With
                End If
                With .Cells(gesZeilen - 2, gesSpalten)
                    .Value = "Projekt-"
                End With
                With .Cells(gesZeilen - 1, gesSpalten)
                    .Value = "summe"
                End With
                If zähler = 1 Then

                    ' On the first sheet the total adds the final-row values of columns B to the
                    ' column before the last. Each value is rounded to NachkommastellenPreise
                    ' first; SUMPRODUCT lets ROUND work on the whole range without an array
                    ' formula.
                    .Cells(gesZeilen, gesSpalten).Formula = "=sumproduct(round(B" & gesZeilen.ToString & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten - 1) & gesZeilen.ToString & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"

                Else
                    ' Later sheets add the total cell of the previous sheet. That cell is read
                    ' from the same row number gesZeilen on that sheet and from the column stored
                    ' in vorigeMengenspalte.
                    .Cells(gesZeilen, gesSpalten).Formula = "='" & wsName & "'!" & vorigeMengenspalte & gesZeilen _
                    & "+sumproduct(round(B" & gesZeilen & ":" & AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten - 1) & gesZeilen & "," & Benutzereinstellungen.GetInstance.NachkommastellenPreise & "))"
                End If

                .Range(mengenspalte & "1").Value = ""
                ' The centering set here is overridden by the right alignment set just below for
                ' rows gesZeilen-2 to gesZeilen. Only the rows below the total, used by the
                ' discount lines, stay centered.
                .Range(mengenspalte & gesZeilen & ":" & mengenspalte & (gesZeilen + 3)).Font.bold = True
                .Range(mengenspalte & gesZeilen & ":" & mengenspalte & (gesZeilen + 3)).horizontalalignment = Excel.XlHAlign.xlHAlignCenter

                'gesamtsumme(Endsumme) fett und rechtsbündig
                With .Range(.Cells(gesZeilen - 2, gesSpalten), .Cells(gesZeilen, gesSpalten))
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                End With

                ' The discount lines are added only when this user setting is on and the project
                ' discount is positive.
                If Benutzereinstellungen.GetInstance.KommentareSiemens Then

                    'Wenn rabatt bekannt ist füge die Zeilen nach der Gesamtsumme hinzu

                    Dim spalteninbuchstabe As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten)
                    Dim rng As Excel.Range

                    '1.Schritt, Neuer Gesamtpreis' rabatt

                    If i_projekt.Rabatt > 0 Then
                        rng = .Cells(gesZeilen + 1, gesSpalten)
                        With rng
                            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                            ' The discount is written into a formula, so a decimal comma from the
                            ' culture-dependent ToString is turned into a dot. For example, a
                            ' discount of 3,5 and a total of 1000 gives =…*3.5/100*(-1), which is
                            ' -35.
                            .Formula = "=" & spalteninbuchstabe & gesZeilen.ToString & "*" & i_projekt.Rabatt.ToString.Replace(","c, "."c) & "/100*(-1)"
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                            .Font.Bold = True
                        End With
                        With .Cells(gesZeilen + 1, gesSpalten - 1)
                            .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                            .ShrinkToFit = False
                        End With
                        rng = .Cells(gesZeilen + 2, gesSpalten) ' vor Einfügung war die gesamtzeile die Row 2, aber richtige gesamtzeile jetzt die letzte
                        With rng
                            ' The new final sum is the total plus the negative discount, for
                            ' example 1000 + (-35) = 965.
                            .Formula = "=" & spalteninbuchstabe & gesZeilen.ToString & "+" & spalteninbuchstabe & (gesZeilen + 1).ToString
                            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                            .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlDouble
                        End With
                        With .Cells(gesZeilen + 2, gesSpalten - 1)
                            .Value = "Gesamtsumme"
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                            .ShrinkToFit = False
                        End With

                        ' Removes a page break above the discount row and adds one below the final
                        ' sum, so the total, the discount and the final sum print on the same
                        ' page.
                        .Rows(gesZeilen + 1).PageBreak = Excel.XlPageBreak.xlPageBreakNone
                        .HPageBreaks.Add(.Cells(gesZeilen + 3, 1))
                    End If

                End If

                ' The page-setup calls below get only the Application and not i_ws, so selecting
                ' this sheet first is what links them to it.
                .Select()

                'Drumherum romm Drucklayout
                Dim druck As ExcelDruckLayout = New ExcelDruckLayout()
                With druck
                    ' Each header line is split with vbCr: contractor lines on the left,
                    ' "Gesamtstand" and the title in the center, and construction project lines on
                    ' the right.
                    .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 &
                        vbCr & i_projekt.AN2, 10,
                       ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial,
                       ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .CenterHeader = New ExcelDruckLayoutString("Gesamtstand" & vbCr &
                       i_überschrift, 12,
                       ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial,
                       ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .RightHeader = New ExcelDruckLayoutString(i_projekt.BV1 &
                        vbCr & i_projekt.BV2, 10,
                       ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial,
                       ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    ' &P and &N are Excel header and footer codes for the current page number and
                    ' the page count.
                    .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0,
                        ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard,
                        ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
                    .CenterHorizontally = False
                    .CenterVertically = True
                    .LeftMargin = 0.6
                    .RightMargin = 0.6
                    .BottomMargin = 0.8
                    .TopMargin = 1.0
                    .HeaderMargin = 0.4
                    .FooterMargin = 0.4
                    ' Rows 1 to 3 and column A repeat on every printed page.
                    .TitleRows = New Integer() {1, 3}
                    .TitleColumns = New Integer() {1, 1}
                    .FitToPagesTall = 0
                    .FitToPagesWide = 0
                    .Zoom = -1
                    .Orientation = Excel.XlPageOrientation.xlLandscape
                End With
                SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(.Application, druck)
                SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(.Application, druck)
                SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(.Application, druck)

                ' The zoom is adjusted using the counts returned by the empty-row and empty-column
                ' insertions above.
                AuswertungFormatierer.SeitenZoomAnpassen(i_ws, LeSpZ, LeZeZ)
                ' Stores this sheet's name and total column so the next piece can place its sheet
                ' after this one and link to its total cell.
                wsName = .Name
                vorigeMengenspalte = AufmaßLayout.KonvSpaltenNrInBuchstabe(gesSpalten)

            End With
            matrix2 = AuswertungFormatierer.SpalteMatrixMaxSpalten(matrix1, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 1, 12, 1, 0)
        End While
        uhr.Stop()
        ' Reports the time spent on formatting all sheets, in milliseconds, as a debug message.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", uhr.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

End Class
