' Lays out evaluation tables on Excel worksheets through Interop. A DataTable becomes a string
' matrix without its first column. A matrix wider than one sheet allows is cut into a main part
' and a remainder that repeats the header columns. Empty columns or rows and page breaks are
' inserted at fixed block intervals, header areas are bordered and merged where neighbouring cells
' repeat, and the page zoom is lowered in steps until Excel reports no more page breaks than
' planned. SpalteMatrixMaxSpalten passes the remainder back through its ByRef table argument and
' sets that argument to Nothing once everything fits.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal
Imports ADODB
Public Class AuswertungFormatierer

    ''' <summary>
    ''' Fügt zwischen alle Kopfspalten eine angegebene Anzahl an leeren Spalten
    ''' </summary>
    ''' <param name="i_ws">Worksheet für das aktuelle Tabellenblatt</param>
    ''' <param name="i_kopfSpalten">Anzahl der Kopfspalten auf die sich die anschließenden  bezieht</param>
    ''' <param name="i_spaltenProBereich">Anzahl der Excelspalten vor 2 Seitenumbrüchen</param>
    ''' <param name="i_anzLeerSpalten">Anzahl der leeren Spalten, die in die Tabelle eingefügt werden</param>
    ''' <param name="i_seitenumbruch">Ist dieser Parameter true, werden Seitenumbrüche hinzugefügt</param>
    ''' <param name="i_seitenumbruch_skip">Gibt an, wie viele Blöcke Spalten, nachdem ein Seitenumbruch eingefügt wurde, gebeugt werden soll</param>
    Public Shared Function LeerSpaltenEinfügen( _
            ByRef i_ws As Worksheet, _
            ByVal i_kopfSpalten As Integer, _
            ByVal i_spaltenProBereich As Integer, _
            ByVal i_anzLeerSpalten As Integer, _
            ByVal i_seitenumbruch As Boolean, _
            Optional ByVal i_seitenumbruch_skip As Integer = 1 _
            ) As Integer

        ' First insertion point lies just after the data columns of the first block. Example: 2
        ' header columns, 5 columns per block and 1 empty column give 2 + 4 + 1 = 7, so columns 3
        ' to 6 hold data and column 7 becomes the empty one.
        Dim i_spaltenIndex As Integer = i_kopfSpalten + (i_spaltenProBereich - i_anzLeerSpalten) + 1
        ' Counts the page breaks actually added in the loop, plus one for the closing block.
        Dim i_seitenCounter As Integer = 0
        ' Counts finished blocks so that a break is set only on every i_seitenumbruch_skip-th
        ' block.
        Dim i_blockCounter As Integer = 0

        With i_ws

            ' UsedRange is read again on each pass, so the bound grows by i_anzLeerSpalten with
            ' every block as the data shifts right.
            While i_spaltenIndex <= .UsedRange.Columns.Count

                'Einfügen der Spalten
                For i = 1 To i_anzLeerSpalten
                    ' Each insert at the same index pushes the previously inserted empty column
                    ' and the data to the right, so the empty columns stack up at i_spaltenIndex.
                    .Columns(i_spaltenIndex).Insert()
                Next

                i_blockCounter = i_blockCounter + 1

                ' The Mod is only evaluated when breaks are requested, so i_seitenumbruch_skip
                ' must be positive only in that case. The break goes on the first column after the
                ' empty ones.
                If i_seitenumbruch AndAlso i_blockCounter Mod i_seitenumbruch_skip = 0 Then
                    'Seitenumbruch hinzufügen
                    .VPageBreaks.Add(.Cells(1, i_spaltenIndex + i_anzLeerSpalten))
                    i_seitenCounter = i_seitenCounter + 1
                End If

                ' One step of i_spaltenProBereich covers the block's data columns plus the empty
                ' columns just inserted.
                i_spaltenIndex = i_spaltenIndex + i_spaltenProBereich
            End While
            '-1 fügt beim letzten Block die leeren Spalten nicht hinzu
            For i = 1 To i_anzLeerSpalten
                ' Here the index already lies past the used range. Example: 12 used columns with
                ' the values above end the loop at index 17 after two blocks, so the closing empty
                ' column is 17 and data stops at 14.
                .Columns(i_spaltenIndex).Insert()
            Next

            'Leere Cellvalues mit "..." überschreiben 
            .Cells(1, i_spaltenIndex + i_anzLeerSpalten - 1).Value = "..."
            ' The closing break is only added when requested.
            If i_seitenumbruch Then .VPageBreaks.Add(.Cells(1, i_spaltenIndex + i_anzLeerSpalten))
            ' Incremented even when no break is added, so the result is at least 1.
            i_seitenCounter = i_seitenCounter + 1
        End With

        Return i_seitenCounter
    End Function

    ''' <summary>
    ''' Fügt vor allen Kopfzeilen eine angegebene Anzahl an leeren Spalten
    ''' </summary>
    ''' <param name="i_ws">Worksheet für das aktuelle Tabellenblatt</param>
    ''' <param name="i_kopfZeilen">Anzahl der Kopfzeilen auf die sich die anschließenden Seitenumbrüche beziehen</param>
    ''' <param name="i_zeilenProBereich">Anzahl der Excelzeilen vor 2 Seitenumbrüchen</param>
    ''' <param name="i_anzLeerZeilen">Anzahl der leeren Zeilen, die in die Tabelle eingefügt werden</param>
    ''' <param name="i_seitenumbruch">Ist dieser Parameter true, werden Seitenumbrüche hinzugefügt</param>
    Public Shared Function LeerZeilenEinfügen( _
            ByRef i_ws As Worksheet, _
            ByVal i_kopfZeilen As Integer, _
            ByVal i_zeilenProBereich As Integer, _
            ByVal i_anzLeerZeilen As Integer, _
            ByVal i_seitenumbruch As Boolean _
            ) As Integer

        ' Same start formula as for columns, applied to header rows and rows per block.
        Dim i_zeilenIndex As Integer = i_kopfZeilen + (i_zeilenProBereich - i_anzLeerZeilen) + 1
        Dim i_seitenCounter As Integer = 0

        With i_ws
            ' The bound grows with each insertion because the data rows move down.
            While i_zeilenIndex <= .UsedRange.Rows.Count
                For i = 1 To i_anzLeerZeilen
                    .Rows(i_zeilenIndex).Insert()
                Next
                If i_seitenumbruch Then .HPageBreaks.Add(.Cells(i_zeilenIndex + i_anzLeerZeilen, 1))
                ' Unlike the column version, every block is counted whether or not a break was
                ' added.
                i_seitenCounter = i_seitenCounter + 1

                ' The step spans the block's data rows plus the inserted empty rows.
                i_zeilenIndex = i_zeilenIndex + i_zeilenProBereich
            End While
            '-1 fügt beim letzten Block die leeren Zeilen nicht hinzu
            For i = 1 To i_anzLeerZeilen
                ' The index is already past the used rows, so the closing empty rows follow the
                ' last block.
                .Rows(i_zeilenIndex).Insert()
            Next

            'Leere Cellvalues mit "..." überschreiben 
            .Cells(i_zeilenIndex + i_anzLeerZeilen - 1, 1).Value = "..."
            ' The "..." marker sits in the last inserted empty row, and the optional break falls
            ' right below it.
            If i_seitenumbruch Then .HPageBreaks.Add(.Cells(i_zeilenIndex + i_anzLeerZeilen, 1))
            i_seitenCounter = i_seitenCounter + 1
        End With

        Return i_seitenCounter
    End Function

    ''' <summary>
    ''' Kopiert die Daten aus dem DataTable in eine Stringmatrix
    ''' </summary>
    ''' <param name="i_table">Enthält die Daten der Auswertung</param>
    Public Shared Function TableToStringMatrix(ByVal i_table As DataTable) As String(,)
        ' One column fewer than the table, because the loop below drops each row's first item.
        Dim i_matrix As String(,) = New String(i_table.Rows.Count - 1, i_table.Columns.Count - 2) {} 'Die letzte Spalte enthält nur die Zeilensummen
        Dim i_zeilenIndex As Integer = 0
        Dim i_spaltenIndex As Integer = 0

        For Each i_Zeile As DataRow In i_table.Rows
            ' -1 marks the first item of the row, which is skipped without being stored. Example:
            ' items A, B, C, D end up as B, C, D in matrix columns 0 to 2.
            i_spaltenIndex = -1
            For Each i_Spalte As Object In i_Zeile.ItemArray
                If i_spaltenIndex = -1 Then
                    i_spaltenIndex = i_spaltenIndex + 1
                Else
                    i_matrix(i_zeilenIndex, i_spaltenIndex) = i_Spalte.ToString()
                    i_spaltenIndex = i_spaltenIndex + 1
                End If
            Next
            ' Matrix rows follow the DataTable's row order.
            i_zeilenIndex = i_zeilenIndex + 1
        Next

        Return i_matrix
    End Function
    ''' <summary>
    ''' Verringert solange die  Excel Zoomeinstellung, bis die zugewiesenen Seitenumbrüche nicht mehr verschoben werden können
    ''' </summary>
    ''' <param name="i_ws">Tabellenkonfigurierte Worksheetinstanz</param>
    ''' <param name="i_gesetzteVPageBreaks">Anzahl der geplanten vertikalen Seitenumbrüche (-1 keine Überprüfung)</param>
    Public Shared Sub SeitenZoomAnpassen(ByRef i_ws As Worksheet, ByRef i_gesetzteVPageBreaks As Integer, ByRef i_gesetzteHPageBreaks As Integer)
        Try
            With i_ws
                ' A planned count of -1 switches the check off for that direction. The loop runs
                ' while Excel shows more breaks than planned in any checked direction.
                While ((.VPageBreaks.Count > i_gesetzteVPageBreaks) AndAlso i_gesetzteVPageBreaks > -1) OrElse ((.HPageBreaks.Count > i_gesetzteHPageBreaks) AndAlso i_gesetzteHPageBreaks > -1)
                    ' Lowers the zoom by 5 percentage points per pass. Once the zoom would drop
                    ' below what Excel accepts, the assignment throws and the Catch block ends the
                    ' loop.
                    .PageSetup.Zoom = CInt(.PageSetup.Zoom) - 5
                    ' Switching to page break preview and back makes Excel lay the pages out again
                    ' before the break counts are read on the next pass.
                    .Application.ActiveWindow.View = XlWindowView.xlPageBreakPreview
                    .Application.ActiveWindow.View = XlWindowView.xlNormalView
                End While
            End With
        Catch ex As Exception
            ' Resets the zoom to 100 and warns the user instead of leaving a partly reduced zoom.
            i_ws.PageSetup.Zoom = 100
            Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Die Seiteneinrichtung konnte nicht vollständig abgeschlossen werden. Eventuell sind Zeilen oder Spalten auf nachfolgende Seiten verschoben.", Nachrichtensteuerung.NachrichtenStil.Warnung)
        End Try
    End Sub

    ''' <summary>
    ''' Unterteilt die StringMatrix in eine linke und rechte Matrix bei maximal erreichbarer Spaltenanzahl
    ''' </summary>
    ''' <param name="i_table">Referenz der in Hauptund Nebentabelle aufzuteilenden Daten</param>
    ''' <param name="i_maxSpalten">Maximale Spaltenanzahl für die Tabelle</param>
    ''' <param name="i_kopfSpalten">Anzahl der Kopfspalten der Stringmatrix</param>
    ''' <returns>Eine Stringmatrix mit allen Spalten, die in das Hauptblatt passen</returns>
    Public Shared Function SpalteMatrixMaxSpalten(ByRef i_table As String(,), ByRef i_maxSpalten As Integer, ByRef i_kopfspalten As Integer, ByRef i_spaltenProBlock As Integer, ByRef i_anzLeerSpalten As Integer, ByRef i_zusatzSpalten As Integer) As String(,)
        If i_table Is Nothing Then
            Return i_table
        End If

        ' Number of columns in the incoming matrix.
        Dim i_haupttabellenSpalten = i_table.GetUpperBound(1) + 1
        Dim i_haupttabelle As String(,)
        Dim i_nebentabelle As String(,)
        ' Counts only full blocks that fit after header and extra columns, each contributing its
        ' data columns. Example: 20 max columns, 1 extra, 2 header, blocks of 5 with 1 empty gives
        ' (18 \ 5) * 4 + 2 + 1 = 15.
        Dim i_maxHaupttabellenSpalten = (((i_maxSpalten - i_zusatzSpalten - i_kopfspalten + 1) \ i_spaltenProBlock - 0) * (i_spaltenProBlock - i_anzLeerSpalten)) + i_kopfspalten + i_zusatzSpalten 'Anzahl der Spalten die maximal von der Haupttabelle dargestellt werden sollen

        If i_haupttabellenSpalten > i_maxHaupttabellenSpalten Then
            '------------------------------
            'Matrix muss unterteilt werden
            '------------------------------
            i_haupttabelle = New String(i_table.GetUpperBound(0), i_maxHaupttabellenSpalten - 1) {} 'Arraygrößen über- und untenrum angleichen
            ' Remainder width is the header columns plus all columns from
            ' i_maxHaupttabellenSpalten on. Example: 25 columns and a limit of 15 give 2 + 10 = 12
            ' columns, upper bound 11.
            i_nebentabelle = New String(i_table.GetUpperBound(0), i_table.GetUpperBound(1) - i_maxHaupttabellenSpalten + i_kopfspalten) {}

            'Haupttabelle befüllen
            For i_haupttabellenZeilen = 0 To i_table.GetUpperBound(0)
                ' Reuses i_haupttabellenSpalten as loop counter, which is possible because the
                ' width comparison is already done.
                For i_haupttabellenSpalten = 0 To i_maxHaupttabellenSpalten - 1
                    i_haupttabelle(i_haupttabellenZeilen, i_haupttabellenSpalten) = i_table(i_haupttabellenZeilen, i_haupttabellenSpalten)
                Next
            Next

            'Bei Kopfzeilenspalten die ersten Zeilen auslassen, da in der Haupttabelle vorhanden
            For i_haupttabellenZeilen = 0 To i_table.GetUpperBound(0)
                ' Copies the header columns into the remainder so that each part keeps its row
                ' labels.
                For zeile = 0 To i_kopfspalten - 1
                    i_nebentabelle(i_haupttabellenZeilen, zeile) = i_table(i_haupttabellenZeilen, zeile)
                Next
            Next

            For i_haupttabellenZeilen = 0 To i_table.GetUpperBound(0)
                For zeile = i_maxHaupttabellenSpalten To i_table.GetUpperBound(1)
                    ' Shifts the overflow columns left to sit right after the header columns.
                    ' Example: source column 15 with 2 header columns lands at 15 - 15 + 2 = 2.
                    i_nebentabelle(i_haupttabellenZeilen, zeile - i_maxHaupttabellenSpalten + i_kopfspalten) = i_table(i_haupttabellenZeilen, zeile)
                Next
            Next

            ' The caller's variable now holds the remainder for the next call.
            i_table = i_nebentabelle
        Else
            '-----------------------------
            'Matrix passt auf Arbeitsblatt
            '-----------------------------
            i_haupttabelle = i_table
            ' Nothing in the caller's variable signals that no columns are left over.
            i_table = Nothing
        End If

        Return i_haupttabelle
    End Function

    ''' <summary>
    ''' Verbindet alle Zellinhalte innerhalb einer Zeile oder Spalte, sofern der Wert in dieser gleich ist
    ''' </summary>
    ''' <param name="i_range">Der zu verarbeitende Range</param>
    Public Shared Sub VerbindeGleicheZellenInRange(ByRef i_ws As Worksheet, ByVal i_range As Excel.Range, ByVal i_zeilenweise As Boolean)
        If i_zeilenweise Then
            ' A single column cannot be merged horizontally. This also ends the recursion on
            ' single-column subranges.
            If i_range.Columns.Count <= 1 Then Exit Sub
            ' rangeSpaltenIndex walks the first row, and rangeZeilenIndex marks the first column
            ' of the current run of equal values.
            Dim rangeSpaltenIndex = 1
            Dim rangeZeilenIndex = 1
            Dim rangeInhaltZelle As String
            Dim rangeInhaltZellePlus1 As String

            With i_range
                While rangeSpaltenIndex <= .Columns.Count
                    ' Compares each cell of the first row with its right neighbour. At the last
                    ' column the neighbour lies outside the range, which is why the index check
                    ' below also ends the run.
                    Dim rangeVerbindenZelleLinks As Range = .Cells(1, rangeSpaltenIndex)
                    rangeInhaltZelle = WorksheetFunktionen.GetCellValueAsString(rangeVerbindenZelleLinks)
                    rangeVerbindenZelleLinks = .Cells(1, rangeSpaltenIndex + 1)
                    rangeInhaltZellePlus1 = WorksheetFunktionen.GetCellValueAsString(rangeVerbindenZelleLinks)

                    ' A run ends where the next value differs or the last column is reached.
                    If rangeInhaltZelle <> rangeInhaltZellePlus1 OrElse rangeSpaltenIndex = .Columns.Count Then
                        ' Only runs of two or more columns are merged. Example: values A, A, B
                        ' merge columns 1 and 2 and leave column 3 alone.
                        If rangeSpaltenIndex - rangeZeilenIndex > 0 Then
                            i_ws.Range(.Cells(1, rangeZeilenIndex), .Cells(1, rangeSpaltenIndex)).Merge()

                            ' Lower header rows are merged only inside the span of the run just
                            ' merged, so a merge never crosses a parent header's border.
                            If .Rows.Count > 1 Then
                                Dim subRange As Range = i_range.Cells(2, rangeZeilenIndex)
                                Dim subRange2 As Range = i_range.Cells(i_range.Rows.Count, rangeSpaltenIndex)
                                VerbindeGleicheZellenInRange(i_ws, i_ws.Range(subRange, subRange2), i_zeilenweise)
                            End If
                        End If
                        ' The next run starts right after the current one.
                        rangeZeilenIndex = rangeSpaltenIndex + 1
                    End If

                    rangeSpaltenIndex = rangeSpaltenIndex + 1
                End While
            End With
        Else
            ' Vertical mode mirrors the horizontal one. rangeSpaltenIndex walks the rows of the
            ' first column, and rangeZeilenIndex marks the start of the run.
            If i_range.Rows.Count <= 1 Then Exit Sub
            Dim rangeSpaltenIndex = 1
            Dim rangeZeilenIndex = 1
            Dim rangeInhaltZelle As String
            Dim rangeInhaltZellePlus1 As String

            With i_range
                While rangeSpaltenIndex <= .Rows.Count

                    Dim rangeVerbindenZelleLinks As Range = .Cells(rangeSpaltenIndex, 1)
                    rangeInhaltZelle = WorksheetFunktionen.GetCellValueAsString(rangeVerbindenZelleLinks)
                    rangeVerbindenZelleLinks = .Cells(rangeSpaltenIndex + 1, 1)
                    rangeInhaltZellePlus1 = WorksheetFunktionen.GetCellValueAsString(rangeVerbindenZelleLinks)

                    ' At the last row the comparison cell lies below the range, so the index check
                    ' closes the final run.
                    If rangeInhaltZelle <> rangeInhaltZellePlus1 OrElse rangeSpaltenIndex = .Rows.Count Then
                        If rangeSpaltenIndex - rangeZeilenIndex > 0 Then
                            ' Merges equal values down the first column when the run covers two or
                            ' more rows.
                            i_ws.Range(.Cells(rangeZeilenIndex, 1), .Cells(rangeSpaltenIndex, 1)).Merge()

                            If .Columns.Count > 1 Then
                                ' Recurses on the columns to the right, limited to the rows of
                                ' this run, so nested row labels merge only within their parent.
                                Dim subRange As Range = i_range.Cells(rangeZeilenIndex, 2)
                                Dim subRange2 As Range = i_range.Cells(rangeSpaltenIndex, i_range.Columns.Count)
                                VerbindeGleicheZellenInRange(i_ws, i_ws.Range(subRange, subRange2), i_zeilenweise)
                            End If
                        End If

                        ' The next run begins after the current one.
                        rangeZeilenIndex = rangeSpaltenIndex + 1
                    End If

                    rangeSpaltenIndex = rangeSpaltenIndex + 1
                End While
            End With
        End If
    End Sub
    ''' <summary>
    ''' Formatiert die Einträge im Arbeitsblatt.
    ''' </summary>
    ''' <param name="i_ws">Tabellenauswertungsbehaftete Worksheetinstanz</param>
    Private Sub FormatiereTabelle(ByRef i_ws As Worksheet, ByVal i_kopfzeilen As PivotZeilenSpalten, ByVal i_kopfspalten As PivotZeilenSpalten, ByVal i_werte As PivotZeilenSpalten, ByRef i_layout As ExcelDruckLayout)
        ' Measures the formatting time, which is sent as a debug message at the end.
        Dim test As New Stopwatch()
        test.Start()
        ' Page break display stays off during the many cell changes and is switched on again at
        ' the end.
        i_ws.DisplayPageBreaks = False
        ' UsedRange is taken once here, before any merges or column changes, and all areas below
        ' are relative to it.
        Dim benutzterBereich As Range = i_ws.UsedRange

        ' PrintAnzahlVorn of i_kopfzeilen is the count of leading label columns, and that of
        ' i_kopfspalten the count of leading header rows. This branch handles tables that have
        ' both.
        If i_kopfzeilen.PrintAnzahlVorn > 0 AndAlso i_kopfspalten.PrintAnzahlVorn > 0 Then
            'Ausgabetabelle formatieren
            With benutzterBereich
                ' Left label block spans all rows, the top header block spans the header rows
                ' right of it, and the values fill the rest.
                Dim kopfzeilen As Range = .Range(.Cells(1, 1), .Cells(.Rows.Count, i_kopfzeilen.PrintAnzahlVorn)).Columns
                Dim kopfspalten As Range = .Range(.Cells(1, i_kopfzeilen.PrintAnzahlVorn + 1), .Cells(i_kopfspalten.PrintAnzahlVorn, .Columns.Count))
                Dim werte As Range = .Range(.Cells(i_kopfspalten.PrintAnzahlVorn + 1, i_kopfzeilen.PrintAnzahlVorn + 1), .Cells(.Rows.Count, .Columns.Count))
                i_kopfzeilen.FormatiereBereich(kopfzeilen, True, False)
                i_kopfspalten.FormatiereBereich(kopfspalten, False, False)
                i_werte.FormatiereBereich(werte, True, True)

                'Überschrift
                .Range(.Cells(1, i_kopfzeilen.PrintAnzahlVorn), .Cells(i_kopfspalten.PrintAnzahlVorn, i_kopfzeilen.PrintAnzahlVorn)).Font.Bold = True
                ' Bolds the last label column within the header rows and the last header row
                ' within the label columns.
                .Range(.Cells(i_kopfspalten.PrintAnzahlVorn, 1), .Cells(i_kopfspalten.PrintAnzahlVorn, i_kopfzeilen.PrintAnzahlVorn)).Font.Bold = True

                For i = 1 To .Columns.Count
                    ' Each column goes through TextToColumns before AutoFit, so the widths are
                    ' fitted to the parsed content.
                    .Columns(i).TextToColumns(, XlTextParsingType.xlDelimited, TextQualifier:=XlTextQualifier.xlTextQualifierDoubleQuote)
                    .Columns(i).AutoFit()
                Next

                ' Thin lines go on every cell and a medium line around the whole area.
                .Borders.LineStyle = XlLineStyle.xlContinuous
                .BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)

                Dim mergeRange As Range = .Range(.Cells(1, i_kopfzeilen.PrintAnzahlVorn + 1), .Cells(i_kopfspalten.PrintAnzahlVorn, .Columns.Count))
                ' Merging happens after AutoFit and the borders, so the widths were fitted on
                ' unmerged cells.
                VerbindeGleicheZellenInRange(i_ws, mergeRange, True)

                mergeRange = .Range(.Cells(i_kopfspalten.PrintAnzahlVorn + 1, 1), .Cells(.Rows.Count, i_kopfzeilen.PrintAnzahlVorn))
                ' Row labels are merged downward, starting below the header rows.
                VerbindeGleicheZellenInRange(i_ws, mergeRange, False)
            End With
        End If
        'Kopfspalten formatieren
        If i_kopfspalten.PrintAnzahlVorn = 0 Then

            With benutzterBereich
                Dim kopfzeilen As Range = .Range(.Cells(1, 1), .Cells(.Rows.Count, i_kopfzeilen.PrintAnzahlVorn)).Columns
                ' Without header rows, row 1 is treated as a heading, so the values start at row
                ' 2.
                Dim wertebereich As Range = .Range(.Cells(2, i_kopfzeilen.PrintAnzahlVorn + 1), .Cells(.Rows.Count, .Columns.Count))
                i_kopfzeilen.FormatiereBereich(kopfzeilen, True, False)

                i_werte.FormatiereBereich(wertebereich, True, True)

                'Überschrift
                .Range(.Cells(1, 1), .Cells(1, .Columns.Count)).Font.Bold = True

                For i = 1 To .Columns.Count
                    .Columns(i).TextToColumns(DataType:=XlTextParsingType.xlDelimited, TextQualifier:=XlTextQualifier.xlTextQualifierDoubleQuote)
                    .Columns(i).AutoFit()
                Next

                .Borders.LineStyle = XlLineStyle.xlContinuous
                .BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)

                Dim mergeRange As Range = .Range(.Cells(1, 1), .Cells(.Rows.Count, i_kopfzeilen.PrintAnzahlVorn))
                ' Label columns are merged downward from row 1 because there are no header rows
                ' above them.
                VerbindeGleicheZellenInRange(i_ws, mergeRange, False)
            End With
        End If

        'Kopfzeilen formatieren
        If i_kopfzeilen.PrintAnzahlVorn = 0 Then

            With benutzterBereich
                ' Despite their names, wertebereich is formatted as the header rows and
                ' kopfspalten as the values. Both start at column 2, so column 1 is left
                ' unformatted.
                Dim wertebereich As Range = .Range(.Cells(1, 2), .Cells(i_kopfspalten.PrintAnzahlVorn, .Columns.Count))
                Dim kopfspalten As Range = .Range(.Cells(i_kopfspalten.PrintAnzahlVorn + 1, 2), .Cells(.Rows.Count, .Columns.Count))

                i_kopfspalten.FormatiereBereich(wertebereich, False, False)
                i_werte.FormatiereBereich(kopfspalten, True, True)

                ' Überschrift
                .Range(.Cells(i_kopfspalten.PrintAnzahlVorn, 1), .Cells(i_kopfspalten.PrintAnzahlVorn, 1)).Font.Bold = True

                ' Same parse-then-fit step as in the other branches.
                For i = 1 To .Columns.Count
                    .Columns(i).TextToColumns(DataType:=XlTextParsingType.xlDelimited, TextQualifier:=XlTextQualifier.xlTextQualifierDoubleQuote)
                    .Columns(i).AutoFit()
                Next
                .Borders.LineStyle = XlLineStyle.xlContinuous
                .BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)

                Dim mergeRange As Range = .Range(.Cells(1, 1), .Cells(i_kopfspalten.PrintAnzahlVorn, .Columns.Count))
                ' Header rows are merged across all columns, including column 1.
                VerbindeGleicheZellenInRange(i_ws, mergeRange, True)
            End With
        End If

        ' The sheet is activated because the following SeitenEinrichter calls receive only the
        ' Application, not this worksheet.
        i_ws.Activate()
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(i_ws.Application, i_layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(i_ws.Application, i_layout)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(i_ws.Application, i_layout)

        i_ws.DisplayPageBreaks = True
        test.Stop()
        ' Reports the elapsed milliseconds as a debug notice.
        Nachrichtensteuerung.GetInstance().SendeDebugNachricht("Elapsed Formatierung", test.ElapsedMilliseconds.ToString() + "ms", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub
    ''' <summary>
    ''' Each row in i_range is checked on its own. The text is written before the merge so that it
    ''' sits in the upper-left cell, whose value the merged cell keeps.
    ''' </summary>
    Public Shared Sub VerbindeLeereZellen(ByVal i_ws As Worksheet, ByVal i_range As Range, ByVal i_text As String)
        For Each row As Range In i_range.Rows
            ' CountA counts every non-empty cell, so only a row without any values counts as
            ' empty; its first cell is overwritten and the row is merged.
            If i_ws.Application.WorksheetFunction.CountA(row) = 0 Then
                row.Cells(1, 1).Value = i_text
                row.Merge()
            End If
        Next
    End Sub
End Class
