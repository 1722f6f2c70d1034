' Builds a quantity report that pivots measured quantities by measurement sheet and by
' bill-of-quantities position, and writes it to one or more Excel worksheets. PrintToWorksheet
' wraps the incoming data collection in summing decorators, evaluates it and turns the result into
' a string matrix via PivotTabelle and AuswertungFormatierer. The matrix is then written in column
' chunks, each chunk on its own sheet, and every sheet is formatted and given a print layout. Each
' sheet's last column carries a per-row running total; from the second sheet on, it adds the
' previous sheet's total for the same row.
Imports Microsoft.Office.Interop

''' <summary>
''' Pivottabelle mit Positionszeilen, Ordnungszahlspalten sortiert und Blätterspalten nach Primschlüssel
''' </summary>
Public Class AuswertungPositionenBlätter
    Inherits Auswertung

    ''' <summary>
    ''' i_ws is ByRef and is reassigned to each newly added sheet, so after the call the caller's
    ''' variable points at the last sheet written rather than the one passed in.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)

        ' Datenbereich entsprechend beschriften 
        '       in Datensammlung Sammlung verpacken, die spazielle Summierungszeile und Summierungsspalte berechnet

        Dim sum_zeile As AbstrakteDatensammlung = New SummiereZeile(i_datensammlung)
        ' The decorators are chained so each wraps the previous one, and LVRLDekorierer is
        ' outermost. Auswerten and GetDataTable are called only on that outer object, which
        ' reaches the data through the chain.
        Dim sum_spalte As AbstrakteDatensammlung = New SummiereSpalte(sum_zeile)
        Dim sum_raum As AbstrakteDatensammlung = New SummiereRaum(sum_spalte)

        Dim dekor_lvrl As AbstrakteDatensammlung = New LVRLDekorierer(sum_raum)

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " berechnen")

        '       Datensammlung auswerten
        dekor_lvrl.Auswerten()

        '      Datentabelle als Pivottabelle berechnen
        Dim pivot_zeilen, pivot_spalten, pivot_data_werte As PivotZeilenSpalten
        Dim kopieren_zeile, kopieren_spalte, kopieren_werte As Type()
        kopieren_zeile = {GetType(AttributAufmaßNummerSchlüssel), GetType(AttributAufmaßNummer), GetType(AttributBlattNummerSchlüssel), GetType(AttributBlattNummer)}
        kopieren_spalte = {GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat), GetType(AttributKurztextLV), GetType(AttributEinheitLV)}
        kopieren_werte = {GetType(AttributMengeAufmaß)}

        Dim überschriften As New Dictionary(Of String, Überschrift)
        Dim data_table As DataTable
        ' GetDataTable fills the empty überschriften dictionary as a side effect, so it must run
        ' before the three PivotZeilenSpalten objects below are built from that dictionary.
        data_table = dekor_lvrl.GetDataTable(überschriften)

        pivot_zeilen = New PivotZeilenSpalten(kopieren_zeile, überschriften)
        pivot_spalten = New PivotZeilenSpalten(kopieren_spalte, überschriften)
        pivot_data_werte = New PivotZeilenSpalten(kopieren_werte, überschriften)
        ' Row keys are the measurement and sheet number attributes, column keys the ordinal
        ' number, short text and unit attributes, and the cell values are the measured quantity.
        Dim pivot_table As DataTable = PivotTabelle.PivotTabelleErstellen(data_table, pivot_zeilen, pivot_spalten, pivot_data_werte)

        Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " formatieren")

        ' Tabelle für JEDES Blatt einzeln 
        '      - Leerzeile einfügen hinter Positionsnummer und hinter Ordnungszahl
        '      - Summenzeilen einfügen, addieren, hinzufügen mit Vor-Folgeblatt
        '      - Fett, Grenzen, Breiten anpassen

        Dim watch As New Stopwatch
        watch.Start()

        '' Eigentliche Excelformatierung
        ' Blattkopf hinzufügen
        Dim copy_header(4, 3) As Object
        copy_header(0, 0) = "Objekt:"
        copy_header(0, 1) = i_projekt.BV1
        copy_header(1, 1) = i_projekt.BV2
        copy_header(2, 0) = "Postion"
        copy_header(3, 0) = "Nr."
        copy_header(2, 1) = "Kurztext"
        copy_header(2, 2) = "Einh"

        Dim copy_string(,) As String
        copy_string = AuswertungFormatierer.TableToStringMatrix(pivot_table)

        Dim index As Integer = 0

        Dim vorheriges_blatt As String = "" 'String mit vorherigem String, ohne Makrozeichen und Doppelpunkt
        Dim vorheriger_name_summe As String = "" ' String mit Namen der Summe
        Dim old_ws_name As String = i_ws.Name 'für Rückbenennung des Blattes

        Dim copy_sub_array As String(,)
        ' The loop relies on each call with the same arguments returning the next column chunk of
        ' copy_string and Nothing once no chunk remains. The same call is repeated at the end of
        ' the loop body.
        copy_sub_array = AuswertungFormatierer.SpalteMatrixMaxSpalten(copy_string, g_ExcelApplication.MaxSpaltenZahl, 3, 10, 1, 0)
        Do While copy_sub_array IsNot Nothing
            index += 1


            ' Every chunk after the first gets a new sheet inserted after the previous one, named
            ' after the original sheet plus "_" and the chunk index; for example "Menge" is
            ' followed by "Menge_2" and "Menge_3".
            If index > 1 Then
                Dim wb As Excel.Workbook = i_ws.Parent
                i_ws = wb.Sheets.Add(, wb.Sheets(vorheriges_blatt), , )
                i_ws.Name = old_ws_name & "_" & index.ToString
            End If

            With i_ws
                ' Matrix row 0 lands in sheet row 3. A chunk with upper bounds (9, 19) fills
                ' A3:T12.
                .Range(.Cells(3, 1), .Cells(copy_sub_array.GetUpperBound(0) + 3, copy_sub_array.GetUpperBound(1) + 1)).Value = copy_sub_array
                For i = 4 To .UsedRange.Columns.Count
                    ' The matrix holds strings, so TextToColumns re-parses each column from D
                    ' onward in place, turning numeric text into numbers that the SUMPRODUCT
                    ' formulas can add.
                    .Columns(i).TextToColumns(.Cells(3, i))
                Next
                ' Written after the matrix so the fixed header overwrites the matrix's first three
                ' columns in rows 1 to 4.
                .Range(.Cells(1, 1), .Cells(4, 3)).Value = copy_header

                ' Row 3 from column D on is relabelled "Blatt", while row 4 keeps the matrix's
                ' second row under it.
                .Range(.Cells(3, 4), .Cells(3, .UsedRange.Columns.Count)).Value = "Blatt"
            End With

            Dim erste_leer_spalte As Integer = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 3, 10, 1, True, 1)
            ' UsedRange starts at A1 because A1 always holds "Objekt:", so these counts equal the
            ' last used row and column. The last column is then used as the sum column.
            Dim num_row As Integer = i_ws.UsedRange.Rows.Count
            Dim num_col As Integer = i_ws.UsedRange.Columns.Count


            ' Überschriften "Summe" "Total"
            If copy_string IsNot Nothing Then
                ' "Teil-" is written only while copy_string is not Nothing, so on a sheet where it
                ' has become Nothing the heading reads just "Summe".
                i_ws.Cells(3, num_col).Value = "Teil-"
            End If

            i_ws.Cells(4, num_col).Value = "Summe"
            i_ws.Cells(1, num_col).value = ""

            'Formatierung der ersten 3 Zeilen
            With i_ws.Rows("3:4")
                .NumberFormat = "@"
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            End With

            'Formatierung der Überschriften
            i_ws.Rows("1:4").Font.Bold = True

            'Formatierung der ersten Spalten A bis C
            With i_ws.Columns("A:C")
                .AutoFit()
                .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            End With

            ' AutoFit can make the short-text column very wide, so its width is capped at 60.
            If i_ws.Columns(2).ColumnWidth > 60 Then
                i_ws.Columns(2).ColumnWidth = 60
            End If

            ' Formatierung Ränder ersten Zeilen 
            With i_ws.Range("A1:C2")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
                .Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With

            With i_ws.Range(i_ws.Cells(5, 4), i_ws.Cells(num_row, num_col))
                .ColumnWidth = 7
                .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                .ShrinkToFit = True
            End With

            ' Address of the last data cell in row 5, left of the sum column. The "$" signs are
            ' stripped below so the formula stays relative.
            Dim str_letzte_zelle As String = i_ws.Cells(5, num_col - 1).Address.ToString

            'Ergebnisspalte / -zeile:

            'bei der ersten Seite Formel in Summenzelle setzen = Summe der Spalten auf der akt. Seite addiert

            If index = 1 Then
                With i_ws.Range(i_ws.Cells(5, num_col), i_ws.Cells(num_row, num_col))
                    ' The formula is filled into the whole column, so each row adjusts relative to
                    ' row 5. With num_col 12 and two decimals, L5 gets =sumproduct(round(D5:K5,2))
                    ' and L6 sums D6:K6. Rounding each cell first makes the total match the
                    ' rounded quantities shown.
                    .Formula = "=sumproduct(round(D5:" & str_letzte_zelle.Replace("$", "") & "," & Benutzereinstellungen.GetInstance.NachkommastellenMengen & "))"
                    .Columns.AutoFit()
                End With
            Else
                'ab der 2. Seite Formel in Summenzelle setzen = Summe von Vorblatt-Summenzelle + Summe der Spalten auf der akt. Seite addiert

                With i_ws.Range(i_ws.Cells(5, num_col), i_ws.Cells(num_row, num_col))
                    ' The previous sheet's name is quoted, and its sum column is referenced
                    ' relatively. With previous sheet "Menge" and sum column L, row 5 starts with
                    ' ='Menge'!L5+…, and row 6 refers to L6 of that sheet, building a running
                    ' total per row across sheets.
                    .Formula = "='" & vorheriges_blatt & "'!" & vorheriger_name_summe & "5+sumproduct(round(D5:" & str_letzte_zelle.Replace("$", "") & "," & Benutzereinstellungen.GetInstance.NachkommastellenMengen & "))"
                    .Columns.AutoFit()
                End With

            End If

            Dim lastcolumnname As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(num_col)
            ' Bolds the sum column from its "Summe" heading down to the last row.
            i_ws.Range(lastcolumnname & "4:" & lastcolumnname & num_row.ToString).Font.Bold = True
            With i_ws.Range("A3:" & lastcolumnname & "4")
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlLineStyleNone
            End With
            i_ws.Range("B3:" & lastcolumnname & "4").HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

            ' Formatierung Ränder der Summe
            With i_ws.Range("A5:" & lastcolumnname & num_row)
                With .Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                .Borders(Excel.XlBordersIndex.xlInsideHorizontal).Weight = Excel.XlBorderWeight.xlThin
            End With

            i_ws.Columns(lastcolumnname).AutoFit()

            ' The SeitenEinrichter calls below receive only the Application, so the sheet must be
            ' made active first for them to act on it.
            i_ws.Select()

            '' Druck Layout
            Dim layout As New ExcelDruckLayout
            With layout
                .LeftHeader = New ExcelDruckLayoutString( _
                i_projekt.AN1 & Chr(13) & _
                i_projekt.AN2,
                10 _
                , ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial _
                , ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                .CenterHeader = New ExcelDruckLayoutString( _
                "Übersicht der Mengen" & Chr(13) & _
                i_überschrift,
                12 _
                , ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial _
                , ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                .RightHeader = New ExcelDruckLayoutString( _
                "vom" & Chr(13) & _
                i_datum,
                10 _
                , ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial _
                , ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                ' &P and &N are Excel header/footer codes for the current page number and the
                ' total page count.
                .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)

                .CenterHorizontally = False

                .LeftMargin = 0.6
                .RightMargin = 0.6
                .BottomMargin = 0.8
                .TopMargin = 1.0
                .HeaderMargin = 0.4
                .FooterMargin = 0.4

                ' These pairs match the header block written above: rows 1 to 4 and columns A to
                ' C.
                .TitleRows = {1, 4}
                .TitleColumns = {1, 3}


                .FitToPagesTall = Nothing
                .FitToPagesWide = Nothing

                .Zoom = -1

                .Orientation = Excel.XlPageOrientation.xlLandscape
            End With

            SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, layout)
            SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, layout)
            SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, layout)

            ' Passes the first empty column found by LeerSpaltenEinfügen for this sheet.
            AuswertungFormatierer.SeitenZoomAnpassen(i_ws, erste_leer_spalte, -1)

            ' Merken der aktuelle Summenspalte und Blattname
            vorheriges_blatt = i_ws.Name
            vorheriger_name_summe = AufmaßLayout.KonvSpaltenNrInBuchstabe(num_col)

            copy_sub_array = AuswertungFormatierer.SpalteMatrixMaxSpalten(copy_string, g_ExcelApplication.MaxSpaltenZahl, 3, 10, 1, 0)
        Loop 'für jedes Blatt einzeln

        ' Times only the formatting phase, from after the pivot is built until all sheets are
        ' written.
        watch.Stop()
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", watch.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Also inserted into the status messages sent before evaluation and before formatting.
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        Return "nach Positionen und Blättern"
    End Function

    Public Overrides Function EnthältRäume() As Boolean
        EnthältRäume = False
    End Function
End Class
