' Builds a measurement protocol on an Excel worksheet from a data collection of project positions.
' The data are first evaluated by an LVRLDekorierer and sorted. They are then written row by row
' into one object array: a title block, then for each OZ a header row, one row per measurement and
' extra rows for quantity comments, a sum row per group, and a signature block. The array is
' placed on the sheet in a single assignment. The sheet rows are then scanned by their cell
' contents to bold, border and merge header and sum rows, and finally page setup is applied to the
' active sheet.
Imports Microsoft.Office.Interop

Public Class AuswertungAufmaßProtokoll
    Inherits Auswertung

    Public Overrides Function Beschreibung() As String
        Return "Aufmaßprotokoll"
    End Function

    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As Global.AufmassAddIn.AbstrakteDatensammlung, ByRef i_ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        ' The flag depends only on the first open measurement of the project, so the project must
        ' have at least one open measurement.
        Dim logo_aktiv As Boolean = False
        'Wenn das Projekt Bilder enthält, blenden wir das Logo ein.
        If i_projekt.GetListeAufmaßOffen()(0).HatBilder() Then
            logo_aktiv = True
        End If
        '-----------------------------------------------------------------------------------------
        'Daten berechnen
        Dim dekorierer As LVRLDekorierer = New LVRLDekorierer(i_datensammlung)
        Dim nachrichtensteuerung As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance
        ' A status message is sent before each phase, evaluation here and formatting below, so the
        ' user sees which step is running.
        nachrichtensteuerung.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " berechnen")
        dekorierer.Auswerten()
        '-----------------------------------------------------------------------------------------
        'Daten dekorieren
        Dim nachrichtensteuerung2 As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance
        nachrichtensteuerung2.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " formatieren")
        Dim Liste As List(Of AuswertePosition) = dekorierer.GetDaten
        Dim Reihenfolge As List(Of Type) = New List(Of Type)
        ' The comparer gets the attribute types in this order, so positions are ordered by GAEB
        ' ordinal number first and by DA11 address second.
        Reihenfolge.Add(GetType(AufmassAddIn.AttributOrdnungszahlGAEB))
        Reihenfolge.Add(GetType(AufmassAddIn.AttributAdresseDA11))
        Dim vglLeerAmEndeAN1 As AuswertePositionComparerLeeresAmEnde = New AuswertePositionComparerLeeresAmEnde(Reihenfolge)
        Liste.Sort(vglLeerAmEndeAN1)
        '-----------------------------------------------------------------------------------------
        'Die Daten in einen Stringarray schreiben und im Sheet ablegen.

        Dim sw As Stopwatch = New Stopwatch
        sw.Start()

        Dim anzahlSpalten As Integer = 6
        ' VB array bounds are upper bounds, so this gives columns 0 to 6 (sheet columns A to G)
        ' and a budget of about 20 rows per position, with at least 20 rows for an empty list.
        Dim schnittstellenArray(Math.Max(Liste.Count, 1) * 20, anzahlSpalten) As Object

        schnittstellenArray(0, 0) = "Projekt:"
        schnittstellenArray(0, 2) = i_projekt.AN2
        schnittstellenArray(0, 4) = i_projekt.BV1
        schnittstellenArray(1, 0) = "Aufmaß:"
        ' The heading must contain a carriage return: the text before it goes to column C and the
        ' text after it goes to column E.
        schnittstellenArray(1, 2) = i_überschrift.Split(vbCr)(0).Trim
        schnittstellenArray(1, 4) = i_überschrift.Split(vbCr)(1).Trim
        schnittstellenArray(2, 0) = "OZ"
        schnittstellenArray(2, 1) = "KZ"
        schnittstellenArray(2, 2) = "Messtext    Faktor"
        schnittstellenArray(2, 3) = "FN"
        schnittstellenArray(2, 4) = "Rechenansatz"
        schnittstellenArray(2, 5) = "Ergebnis"
        schnittstellenArray(2, 6) = "Adresse"

        ' Row index 2 is the column header; each new group advances by two, so the first group
        ' header lands at index 4 and one row stays free for the previous group's sum.
        Dim outputIndex As Integer = 2
        Dim hasRowHeader As Boolean = True
        Dim lastOZ As String = ""
        Dim lastKurztext As String = ""
        Dim lastOZString As String = ""
        Dim summe As Double

        For Each AufmaßPos As AuswertePosition In Liste
            ' Positions that carry an OZ but no measured quantity get no row at all.
            If AufmaßPos.GetAttribut(Of AttributMengeAufmaß)() Is Nothing AndAlso AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing Then
                Continue For
            End If

            'In jedem Raum und in jeder Zeile soll OZ und Kurztext hin.
            If AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing AndAlso (AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)().Wert <> lastOZ) Then
                lastOZ = AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
                hasRowHeader = True
            Else
                hasRowHeader = False
            End If

            If hasRowHeader Then
                outputIndex += 2
                ' Worked example: the first group header goes to 4, with no sum because no group
                ' precedes it, and its measurements go to 5 and 6; the next group moves to 8 and
                ' writes the first group's sum into row 7.
                If outputIndex > 4 Then
                    schnittstellenArray(outputIndex - 1, 2) = "Summe " & lastOZString
                    schnittstellenArray(outputIndex - 1, 4) = lastKurztext
                    schnittstellenArray(outputIndex - 1, 5) = summe
                End If
                summe = 0

                If AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing Then
                    schnittstellenArray(outputIndex, 0) = AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
                    ' Kept so the sum row written at the next group change, or after the loop,
                    ' names this group.
                    lastOZString = schnittstellenArray(outputIndex, 0)
                End If

                If AufmaßPos.GetAttribut(Of AttributKurztextLV)() IsNot Nothing Then
                    schnittstellenArray(outputIndex, 2) = AufmaßPos.GetAttribut(Of AttributKurztextLV)().Wert
                    lastKurztext = schnittstellenArray(outputIndex, 2)
                End If

                If AufmaßPos.GetAttribut(Of AttributEinheitLV)() IsNot Nothing Then
                    schnittstellenArray(outputIndex, 6) = AufmaßPos.GetAttribut(Of AttributEinheitLV)().Wert
                End If
            End If

            'Für jede Aufmaßposition nun wirklich die eigene Zeile.
            outputIndex += 1

            If AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)() IsNot Nothing Then
                schnittstellenArray(outputIndex, 0) = AufmaßPos.GetAttribut(Of AttributOrdnungszahlFormat)().Wert
            End If
            If AufmaßPos.GetAttribut(Of AttributAdresseDA11)() IsNot Nothing Then
                schnittstellenArray(outputIndex, 6) = AufmaßPos.GetAttribut(Of AttributAdresseDA11)().Wert
            End If
            If AufmaßPos.GetAttribut(Of AttributRaumNummer)() IsNot Nothing Then
                schnittstellenArray(outputIndex, 2) = AufmaßPos.GetAttribut(Of AttributRaumNummer)().Wert
            End If
            If AufmaßPos.GetAttribut(Of AttributFormelAufmaß)() IsNot Nothing Then
                ' FN is always 91 for measurement rows; the later scan uses this to tell them
                ' apart from group header rows.
                schnittstellenArray(outputIndex, 3) = "91"
                ' A formula takes precedence over the plain quantity; either one is written into
                ' column E with a leading equals sign.
                schnittstellenArray(outputIndex, 4) = "=" & AufmaßPos.GetAttribut(Of AttributFormelAufmaß)().Wert
            Else
                schnittstellenArray(outputIndex, 3) = "91"
                If AufmaßPos.GetAttribut(Of AttributMengeAufmaß)() IsNot Nothing Then
                    schnittstellenArray(outputIndex, 4) = "=" & AufmaßPos.GetAttribut(Of AttributMengeAufmaß)().Wert
                End If
            End If
            If AufmaßPos.GetAttribut(Of AttributMengeAufmaß)() IsNot Nothing Then
                schnittstellenArray(outputIndex, 5) = AufmaßPos.GetAttribut(Of AttributMengeAufmaß)().Wert
                ' Each quantity is rounded to the configured number of decimals before adding, so
                ' the sum agrees with the rounded values shown in column F; with 2 decimals, 0.125
                ' counts as 0.13.
                summe += Math.Round(AufmaßPos.GetAttribut(Of AttributMengeAufmaß)().Wert, Benutzereinstellungen.GetInstance.NachkommastellenMengen, MidpointRounding.AwayFromZero)
            End If
            If AufmaßPos.GetAttribut(Of AttributKommentarMenge)() IsNot Nothing Then
                Dim bemerkungssplit As String() = AufmaßPos.GetAttribut(Of AttributKommentarMenge)().Wert.Split(vbLf)
                Dim spalte As Integer
                Dim zeile As Integer
                If AufmaßPos.GetAttribut(Of AttributAdresseDA11)() IsNot Nothing Then
                    ' Character 5 of the address is read as a column letter (A gives 1, C gives 3)
                    ' and character 6 as a single-digit row; these are the starting point for
                    ' numbering the comment rows.
                    spalte = Asc(AufmaßPos.GetAttribut(Of AttributAdresseDA11)().Wert.Substring(4, 1).ToUpper) - 64
                    zeile = CType(AufmaßPos.GetAttribut(Of AttributAdresseDA11)().Wert.Substring(5, 1), Integer)
                End If
                For Each Mengenbemerkung As String In bemerkungssplit
                    outputIndex += 1
                    ' Copying the OZ into column A, together with the asterisk in column B, keeps
                    ' comment rows out of both formatting rules in the later scan.
                    schnittstellenArray(outputIndex, 0) = schnittstellenArray(outputIndex - 1, 0)
                    schnittstellenArray(outputIndex, 1) = "*"
                    schnittstellenArray(outputIndex, 2) = Mengenbemerkung

                    ' Each comment line takes the next address: starting from row 8, the lines get
                    ' row 9, then row 0 of the next column, because the digit wraps at 10 and
                    ' moves one column on.
                    zeile = zeile + 1
                    If zeile = 10 Then
                        spalte = spalte + 1
                        zeile = 0
                    End If
                    If AufmaßPos.GetAttribut(Of AttributAdresseDA11)() IsNot Nothing Then
                        ' The first four address characters are kept; only the column letter and
                        ' the row digit are replaced.
                        schnittstellenArray(outputIndex, 6) = AufmaßPos.GetAttribut(Of AttributAdresseDA11)().Wert.Substring(0, 4) & AufmaßLayout.KonvSpaltenNrInBuchstabe(spalte) & zeile.ToString
                    End If
                Next
            End If

        Next

        ' Writes the sum of the last group; with an empty list, outputIndex is 4 here and no sum
        ' row is written.
        outputIndex += 2
        If outputIndex > 4 Then
            schnittstellenArray(outputIndex - 1, 2) = "Summe " & lastOZString
            schnittstellenArray(outputIndex - 1, 4) = lastKurztext
            schnittstellenArray(outputIndex - 1, 5) = summe
        End If

        With i_ws
            .Columns("A:G").Font.Size = 10
            ' Text format for columns A to E keeps OZ, KZ and FN values from being converted to
            ' numbers or dates by Excel.
            .Columns("A:E").NumberFormat = "@"
            With .Columns("F")
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
            End With
            .Columns("D").HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            With .Columns("G")
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                .NumberFormat = "@"
            End With

            ' The signature block starts five rows below the last sum row; outputIndex is at least
            ' 9 here, so the block is always written.
            outputIndex += 5
            If outputIndex > 4 Then
                schnittstellenArray(outputIndex, 0) = "Aufgestellt:"
                schnittstellenArray(outputIndex + 2, 0) = "Ort"
                schnittstellenArray(outputIndex + 2, 1) = "Datum    (für den Aufsteller)"
                schnittstellenArray(outputIndex, 2) = "Anerkannt:"
                schnittstellenArray(outputIndex + 2, 2) = "(für den Auftragnehmer)"
                schnittstellenArray(outputIndex + 2, 4) = "(für den Auftraggeber)"
            End If

            ' Writing the whole array in one Range assignment avoids a COM call per cell; the
            ' range spans sheet rows 1 to the array's upper row bound, in columns A to G.
            .Range(i_ws.Cells(1, 1), i_ws.Cells(schnittstellenArray.GetUpperBound(0), 7)).Value = schnittstellenArray

            .Rows("1:3").Font.Bold = True
            With .Rows("2")
                .RowHeight = 20
                .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
            End With

            With .Range(.Cells(3, 1), .Cells(3, 7))
                .RowHeight = 20
                .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium
                .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
            End With
            ' The loop stops five rows before the end of the used range so the signature block is
            ' not formatted as data.
            For i = 4 To .UsedRange.Rows.Count - 5
                ' Rows with an empty column A but text in column C are the sum rows: they get bold
                ' text, a taller height and a medium top border from C to G.
                If WorksheetFunktionen.GetCellValueAsString(i_ws, i, 1) = "" AndAlso WorksheetFunktionen.GetCellValueAsString(i_ws, i, 3) <> "" Then
                    With .Rows(i)
                        .Font.Bold = True
                        .RowHeight = 20
                        .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                    End With
                    With .Range(.Cells(i, 3), .Cells(i, 7))
                        .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlMedium
                    End With
                End If
                ' Rows with an OZ, an FN other than 91 and an empty KZ are group header rows;
                ' their short text is merged across columns C to E.
                If WorksheetFunktionen.GetCellValueAsString(i_ws, i, 1) <> "" AndAlso WorksheetFunktionen.GetCellValueAsString(i_ws, i, 4) <> "91" AndAlso WorksheetFunktionen.GetCellValueAsString(i_ws, i, 2) = "" Then
                    .Rows(i).Font.Bold = True
                    .Range(.Cells(i, 3), .Cells(i, 5)).Merge()
                End If
            Next


            .Columns("A:G").AutoFit()
            ' Selecting makes this worksheet the active sheet, which the page setup calls below
            ' act on.
            .Select()
        End With

        With i_ws
            ' Counted from the end of the used range, this is the row holding "Aufgestellt:" and
            ' "Anerkannt:"; the row below it gets height 40 and a thin bottom border as space for
            ' signatures above the captions.
            Dim letzteZeile As Integer = .UsedRange.Rows.Count - 2
            .Rows(letzteZeile).Font.Bold = True
            .Rows(letzteZeile + 1).RowHeight = 40
            With .Range(.Cells(letzteZeile + 1, 1), .Cells(letzteZeile + 1, 7))
                .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
            End With
        End With

        'DruckLayout
        Dim druckLayout As ExcelDruckLayout = New ExcelDruckLayout
        With druckLayout
            ' The left header is set only when the first open measurement has pictures.
            If logo_aktiv Then
                .LeftHeader = New ExcelDruckLayoutString("SIEMENS", 26, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            End If
            .CenterHeader = New ExcelDruckLayoutString("Aufmaßprotokoll 23003", 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            .RightHeader = New ExcelDruckLayoutString("vom" & vbCr & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
            ' &P and &N are Excel header codes for the current page number and the total page
            ' count.
            .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
            .Orientation = Excel.XlPageOrientation.xlPortrait
            .LeftMargin = 0.6
            .RightMargin = 0.6
            .BottomMargin = 0.8
            .TopMargin = 0.8
            .HeaderMargin = 0.4
            .FooterMargin = 0.4
            .TitleRows = {1, 3}
            .PrintArea = "$A:$G"
            .Zoom = -1
            .BlackAndWhite = False
            .FitToPagesWide = 1
            .FitToPagesTall = 0
        End With
        ' All three calls reach the sheet through the application object's active sheet, so they
        ' rely on the Select above.
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, druckLayout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, druckLayout)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, druckLayout)


        sw.Stop()
        ' The measured time covers array building, sheet formatting and page setup, but not the
        ' evaluation or the sort.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", sw.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    Public Overrides Function EnthältRäume() As Boolean
        Return True
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

End Class
