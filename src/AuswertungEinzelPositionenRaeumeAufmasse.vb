' Builds a printable Excel site measurement sheet, with one row per position and room and one
' column per measurement number. PrintToWorksheet wraps the incoming data in SummiereBlatt and
' LVRLDekorierer, runs the evaluation and sorts the resulting positions. It writes them to the
' sheet in a single array assignment. It then adds vertical page breaks every twelve measurement
' columns, and for each position inserts padding rows and a sum row, breaking pages at most every
' 45 rows. A print layout is then applied through SeitenEinrichter, and the page zoom is set from
' the counted column blocks and page breaks.
Imports Excel = Microsoft.Office.Interop.Excel

Public Class AuswertungEinzelPositionenRäumeAufmaße
    Inherits Auswertung


    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        ' Evaluation runs on the decorated wrapper, and GetDaten is only read after Auswerten has
        ' run.
        Dim _Werte As AbstrakteDatensammlung = New SummiereBlatt(i_datensammlung)

        Dim dekorierer = New LVRLDekorierer(_Werte)

        Dim nm As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance
        nm.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " berechnen")
        dekorierer.Auswerten()

        Dim nm2 As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance
        nm2.AktualisiereBerechnungsStatus("Auswertung " & Beschreibung() & " formatieren")

        Dim posListe As List(Of AuswertePosition) = dekorierer.GetDaten
        'Nach Ordnungszahl sortieren, bei gleicher Aufmaßnummer
        Dim attribs As New List(Of System.Type) From {GetType(AttributOrdnungszahlGAEB), GetType(AttributAufmaßNummer), GetType(AttributRaumNummer)}

        ' The sort keys run from position number to measurement number to room number, so all rows
        ' of one position end up adjacent; the sum loop below relies on that, because it starts a
        ' new group whenever column A changes.
        Dim vergleicher As AuswertePositionComparerLeeresAmEnde = New AuswertePositionComparerLeeresAmEnde(attribs)
        posListe.Sort(vergleicher)

        'Werte schreiben
        Dim sw As New Stopwatch
        sw.Start()

        ' VB bounds are upper indices, so the array has Count+4 rows and 5+n columns; array row 0
        ' becomes sheet row 1, row 1 is the column header, and data starts at sheet row 3.
        Dim TabellenArray(posListe.Count + 3, 4 + i_projekt.GetAufmaßeArray.Count) As Object

        TabellenArray(1, 0) = "Postion Nr."
        TabellenArray(1, 1) = "Kurztext"
        TabellenArray(1, 2) = "Einh"
        TabellenArray(1, 3) = "Raum"
        TabellenArray(0, 4) = "Aufmaßnummer"

        Dim i As Integer
        i = 2
        For Each pos In posListe

            ' Measurement number k lands in array column 3+k, which is sheet column 4+k, so number
            ' 1 goes to column E.
            TabellenArray(1, 3 + pos.GetAttribut(Of AttributAufmaßNummer).Wert) = pos.GetAttribut(Of AttributAufmaßNummer).Wert

            ' Every lower number is also filled in, so the header shows 1 up to the highest number
            ' seen even where no quantity exists.
            For j = 1 To pos.GetAttribut(Of AttributAufmaßNummer).Wert - 1
                TabellenArray(1, 3 + j) = j
            Next

            ' Positions without a GAEB position number still add their measurement number to the
            ' header, but get no row, and i is not advanced.
            If Not pos.GetAttribut(Of AttributOrdnungszahlGAEB)() Is Nothing Then
                TabellenArray(i, 0) = pos.GetAttribut(Of AttributOrdnungszahlFormat).Wert
                TabellenArray(i, 1) = pos.GetAttribut(Of AttributKurztextLV).Wert
                TabellenArray(i, 2) = pos.GetAttribut(Of AttributEinheitLV).Wert
                TabellenArray(i, 3) = pos.GetAttribut(Of AttributRaumNummer).Wert
                If Not pos.GetAttribut(Of AttributMengeAufmaß)() Is Nothing Then
                    TabellenArray(i, 3 + pos.GetAttribut(Of AttributAufmaßNummer).Wert) = pos.GetAttribut(Of AttributMengeAufmaß).Wert
                End If
                i = i + 1

            End If

        Next

        Dim SummeZeile As Integer
        Dim BlockGröße As Integer

        ' Twelve measurement columns form one horizontal print block, after the four fixed text
        ' columns A to D.
        BlockGröße = 12
        SummeZeile = 4

        Dim spaltenAnzahl As Integer
        spaltenAnzahl = 0

        Dim seitenumbruchZähler As Integer
        seitenumbruchZähler = 0

        With i_ws
            'Spalten A bis D formatieren
            CType(.Columns.Item("A:D"), Excel.Range).NumberFormat = "@"
            CType(.Range(.Cells.Item(1, 1), .Cells.Item(posListe.Count + 4, 4 + i_projekt.GetAufmaßeArray.Count)), Excel.Range).Value = TabellenArray

            Dim j As Integer
            ' The first break goes before column 17 (Q), so the first block is E to P; with 30
            ' measurements the loop breaks at 17 and 29, merging E:P and Q:AB, and the final merge
            ' covers 29 to 40.
            j = SummeZeile + BlockGröße + 1
            Do While j <= .UsedRange.Columns.Count
                'Seitenumbruch davor einfügen
                .VPageBreaks.Add(.Cells.Item(1, j))
                spaltenAnzahl = spaltenAnzahl + 1
                'Seitenumbruch in R1 als Überschrift einfügen
                If j <= .UsedRange.Columns.Count Then
                    CType(.Cells.Item(1, j), Excel.Range).Value = "Aufmaßnummer"
                    ' The blank cell at the block's last column stretches UsedRange to the full
                    ' block, so the loop end, the final merge and the column-wide formatting below
                    ' reach it.
                    CType(.Cells.Item(1, j + BlockGröße - 1), Excel.Range).Value = " "
                End If
                'Horizontal über die Spalten gehen und verbinden
                With .Range(i_ws.Cells.Item(1, j - BlockGröße), i_ws.Cells.Item(1, j - 1))
                    ' Merges row 1 of the block that ends just before the new break, so the
                    ' "Aufmaßnummer" caption spans the whole block.
                    .Merge()
                    .Borders.Weight = Excel.XlBorderWeight.xlMedium
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                End With
                j = j + BlockGröße

            Loop
            'Die letzte Spalte nochmal behandeln:
            With .Range(i_ws.Cells.Item(1, j - BlockGröße), i_ws.Cells.Item(1, j - 1))
                'Horizontal über die Spalten gehen und verbinden
                .Merge()
                .BorderAround()
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            End With

            'Spaltentitel formatieren
            With .Range("A2:D2").Borders
                .LineStyle = Excel.XlLineStyle.xlContinuous
                .Weight = Excel.XlBorderWeight.xlMedium
                .ColorIndex = Excel.Constants.xlAutomatic
            End With

            CType(.Columns.Item("C:D"), Excel.Range).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            .Range(i_ws.Cells.Item(1, 5), i_ws.Cells.Item(1, .UsedRange.Columns.Count)).Borders.Weight = Excel.XlBorderWeight.xlMedium
            With .Range(i_ws.Cells.Item(1, 5), i_ws.Cells.Item(i_ws.UsedRange.Rows.Count, i_ws.UsedRange.Columns.Count)).Columns
                ' The quantity number format is applied to every measurement column; rows 1 and 2
                ' are reset to text just below.
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                .ColumnWidth = 6
            End With
            'Aufmaßnummern formatieren
            With .Range(i_ws.Cells.Item(1, 5), i_ws.Cells.Item(2, i_ws.UsedRange.Columns.Count))
                .NumberFormat = "@"
                .Font.Bold = True
            End With
            With .Range(i_ws.Cells.Item(2, 5), i_ws.Cells.Item(2, i_ws.UsedRange.Columns.Count))
                .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            End With
            CType(.Columns.Item("C:D"), Excel.Range).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            '1 und 2 Fett (Kopf, Spaltentitel)
            CType(.Rows.Item("1:2"), Excel.Range).Font.Bold = True

            'Summen nach jeder Position einfügen

            Dim wenigerOptimalSpalten As Integer
            ' At most 45 rows form one vertical print block before a forced page break.
            wenigerOptimalSpalten = 45


            Dim neueWenigerOptimalSpalten As Integer

            Dim currentKeyword As String
            currentKeyword = WorksheetFunktionen.GetCellValueAsString(CType(.Cells.Item(3, 1), Excel.Range))
            Dim posStart As Integer
            Dim posEnd As Integer
            Dim lastPosEnd As Integer

            ' Row 3 holds the first key, so comparison starts at row 4; neueWenigerOptimalSpalten
            ' is the first row of the group being summed.
            posStart = 4
            lastPosEnd = 2
            neueWenigerOptimalSpalten = lastPosEnd + 1
            posEnd = lastPosEnd + wenigerOptimalSpalten
            Dim posEndLast As Integer
            ' The extra row past the data is empty, so it compares as a new key and the last group
            ' also gets its sum row.
            Do While posStart <= CType(.UsedRange.Rows.Count + 1, Integer)
                'TOP1: Beim ersten auftreten eines neuen Keywords die alten Summieren und umbruch setzen.
                If WorksheetFunktionen.GetCellValueAsString(CType(.Cells.Item(posStart, 1), Excel.Range)) <> currentKeyword Then

                    .HPageBreaks.Add(.Cells.Item(posStart, 1))
                    seitenumbruchZähler = seitenumbruchZähler + 1
                    ' The group is padded with empty rows up to its block end posEnd, and that
                    ' last row becomes the sum row; if the change falls exactly one row past
                    ' posEnd, one row further is used so the sum does not overwrite data.
                    posEndLast = posEnd
                    If posStart > posEnd Then
                        posEndLast = posEndLast + 1
                    End If

                    currentKeyword = WorksheetFunktionen.GetCellValueAsString(CType(.Cells.Item(posStart, 1), Excel.Range))
                    ' Example: a group in rows 3 to 5 with posEnd 47 and a change at row 6 inserts
                    ' rows 6 to 47, so the sum lands in row 47 over E3:E46 and the next position
                    ' starts at row 48.
                    CType(.Rows.Item(posStart.ToString & ":" & posEndLast.ToString), Excel.Range).Insert(Excel.XlDirection.xlDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)

                    ' Assigning one relative formula to the whole row shifts its column per cell,
                    ' so each measurement column sums its own quantities.
                    .Range( _
.Cells.Item(posEndLast, 5), .Cells.Item(posEndLast, .UsedRange.Columns.Count)).Formula = _
"=sum(E" & neueWenigerOptimalSpalten.ToString & ":E" & (posEndLast - 1).ToString & ")"
                    .Range(.Cells.Item(posEndLast, 1), .Cells.Item(posEndLast, .UsedRange.Columns.Count)).Font.Bold = True
                    CType(.Cells.Item(posEndLast, 1), Excel.Range).Value = "Summe"

                    .Range(.Cells.Item(posEndLast, 1), .Cells.Item(posEndLast, 4)).Merge()
                    'FÜR RECHTSBÜNDIG: NOCH BEI DEN SUMMEN

                    .Range(.Cells.Item(posEndLast, 1), .Cells.Item(posEndLast, 4)).HorizontalAlignment = Excel.XlHAlign.xlHAlignRight

                    neueWenigerOptimalSpalten = posEndLast + 1
                    ' Jumps past the inserted rows; the increment at the loop end moves to the
                    ' first row of the next group.
                    posStart = posEndLast
                    posEnd = posStart + wenigerOptimalSpalten
                ElseIf posStart = posEnd + 1 Then
                    .HPageBreaks.Add(.Cells.Item(posStart, 1))
                    seitenumbruchZähler = seitenumbruchZähler + 1
                    posEnd = posStart + wenigerOptimalSpalten - 1
                End If

                posStart = posStart + 1
            Loop


            'Rahmen
            With .Range(.Cells.Item(2, 1), .Cells.Item(i_ws.UsedRange.Rows.Count, i_ws.UsedRange.Columns.Count)).Borders
                .LineStyle = Excel.XlLineStyle.xlContinuous
                .Weight = Excel.XlBorderWeight.xlMedium
                .ColorIndex = Excel.Constants.xlAutomatic
            End With
            ' Inside horizontal lines are thinned after the medium grid, leaving medium lines only
            ' at columns and outer edges.
            With .Range(.Cells.Item(2, 1), .Cells.Item(i_ws.UsedRange.Rows.Count, i_ws.UsedRange.Columns.Count)).Borders(Excel.XlBordersIndex.xlInsideHorizontal)
                .Weight = Excel.XlBorderWeight.xlThin
            End With

            .UsedRange.Columns.AutoFit()
            .Select()
        End With

        ' Headers show the contractor lines, the title and the date; rows 1 and 2 and the text
        ' columns repeat on every page, and pages run across before down to follow the column
        ' blocks.
        Dim druckLayout As ExcelDruckLayout = New ExcelDruckLayout()

        With druckLayout
            .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterHeader = New ExcelDruckLayoutString("Baustellenaufmaßblatt" & Chr(13) & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & Chr(13) & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = Excel.XlPageOrientation.xlLandscape
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 1.0
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            .TitleRows = New Integer() {1, 2}
            .TitleColumns = New Integer() {1, 4}
            .Zoom = True
            .FitToPagesWide = 0
            .FitToPagesTall = 0
            .Order = Excel.XlOrder.xlOverThenDown
            .CenterHorizontally = False
        End With

        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, druckLayout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, druckLayout)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, druckLayout)

        ' The counts of column blocks and row breaks gathered above drive the zoom adjustment.
        AuswertungFormatierer.SeitenZoomAnpassen(i_ws, spaltenAnzahl, seitenumbruchZähler)

        sw.Stop()
        ' The elapsed time covers everything from the array fill to the page setup, not the
        ' evaluation.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", sw.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    Public Overrides Function Beschreibung() As String
        ' This text also appears in the two status messages at the start of PrintToWorksheet.
        Return "nach Positionen, Räumen und Aufmaßen (Einzelblätter)"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        Return True
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function
End Class
