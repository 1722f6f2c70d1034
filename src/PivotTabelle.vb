''' <summary>
''' Builds a display pivot table from a flat DataTable. Distinct combinations of the column
''' dimensions become value columns, distinct combinations of the row dimensions become data rows,
''' and the printed value fields of each source record are written into the matching cell. The
''' PivotZeilenSpalten arguments supply column names, sort strings, labels and the '§|§'-joined
''' composite keys that tie records to rows and columns. Column keys that clash are dropped and
''' reported to the user through Nachrichtensteuerung.
''' </summary>
Public NotInheritable Class PivotTabelle
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing input table. Setting DefaultView.Sort changes the caller's
    ''' table view, and that sort stays in effect after return.
    ''' </summary>
    Public Shared Function PivotTabelleErstellen(ByVal i_dataTable As DataTable, ByVal i_spaltenNamen As PivotZeilenSpalten, ByVal i_zeilenNamen As PivotZeilenSpalten, ByVal i_wert As PivotZeilenSpalten) As DataTable
        If i_dataTable Is Nothing Then Return Nothing

        Dim dataTable As New Data.DataTable
        Dim spaltenDataTable As DataTable
        Dim zeilenDataTable As DataTable
        Dim col As DataColumn
        Dim row As DataRow
        Dim zeilenDimensionen As Integer

        i_dataTable.DefaultView.Sort = i_spaltenNamen.GetSortString
        Dim tempStringSpalte() As String = i_spaltenNamen.GetFullStringArray
        If tempStringSpalte.Length = 0 Then
            spaltenDataTable = New DataTable
        Else
            ' ToTable with distinct=True yields one row per distinct combination of all listed
            ' columns, sorted by the key columns. For example, source rows (A,1), (A,1), (B,2)
            ' give two rows.
            spaltenDataTable = i_dataTable.DefaultView.ToTable(True, tempStringSpalte)
        End If


        i_dataTable.DefaultView.Sort = i_zeilenNamen.GetSortString
        Dim tempStringZeile() As String = i_zeilenNamen.GetFullStringArray
        If tempStringZeile.Length = 0 Then
            zeilenDataTable = New DataTable
        Else
            zeilenDataTable = i_dataTable.DefaultView.ToTable(True, tempStringZeile)
        End If


        'Erstellung der ersten Spalte und ersten Zeile

        Dim tempStringPrintZeile() As String = i_zeilenNamen.GetPrintStringArray


        ' Column layout: index 0 holds the composite key, headed by GetString (e.g. '§|§X§|§Y'),
        ' followed by one column per printed row dimension. zeilenDimensionen is therefore the
        ' offset before the value columns.
        If tempStringPrintZeile Is Nothing Then
            zeilenDimensionen = 0
            col = New DataColumn
            col.ColumnName = "WertKeinePivotTabelleZeile"
            col.Caption = "WertKeinePivotTabelleZeile"
            dataTable.Columns.Add(col)
        Else
            zeilenDimensionen = i_zeilenNamen.PrintAnzahlGesamt()
            col = New DataColumn
            col.ColumnName = i_zeilenNamen.GetString
            col.Caption = i_zeilenNamen.GetString
            dataTable.Columns.Add(col)
            For Each s As String In i_zeilenNamen.GetPrintStringArray
                col = New DataColumn
                col.ColumnName = s
                col.Caption = s
                dataTable.Columns.Add(col)
            Next
        End If

        Dim aRows As New List(Of String)
        Dim aRowsIndex As New List(Of Integer)
        Dim count As Integer = 0

        ' Each value column is named by the composite key of its column dimensions. ToTable
        ' separates rows by all listed columns, but the name uses only key columns. Two rows that
        ' differ only in a non-key column therefore get the same name, and Columns.Add throws
        ' DuplicateNameException. That row is then recorded for the message and marked for
        ' removal.
        For Each r As DataRow In spaltenDataTable.Rows
            col = New DataColumn
            col.ColumnName = i_spaltenNamen.GetInhaltString(r)
            Try
                dataTable.Columns.Add(col)
            Catch ex As Exception
                Dim tString As String = ""
                For Each i As String In r.ItemArray
                    tString = tString & i & ", "
                Next
                aRows.Add("Das Element hat keine eindeutigen Attribute: " & tString)
                aRowsIndex.Add(count)
            End Try
            count = count + 1
        Next

        ' Rows are deleted from the highest index down, so the indexes still to be removed keep
        ' pointing at the same rows.
        For i As Integer = aRowsIndex.Count - 1 To 0 Step -1
            Dim tString As String = ""
            For Each s As String In spaltenDataTable.Rows(aRowsIndex(i)).ItemArray
                tString = tString & s & ", "
            Next
            spaltenDataTable.Rows(aRowsIndex(i)).Delete()
        Next

        'Einfügen der anfangs Zeile
        'Anfangs Spalte
        Dim tempzeilenNamen As String() = i_spaltenNamen.GetPrintStringArray
        Dim tempzeilenBez As String() = i_spaltenNamen.GetBezeichnungStringArray
        ' Without printed column dimensions, the single value column WertKeinePivotTabelleSpalte
        ' is used. One header row then lists the row-dimension labels followed by the first value
        ' label.
        If tempzeilenNamen Is Nothing Then
            col = New DataColumn
            col.ColumnName = "WertKeinePivotTabelleSpalte"
            dataTable.Columns.Add(col)

            row = dataTable.NewRow
            row.Item(0) = ""
            count = 1
            For Each s As String In i_zeilenNamen.GetBezeichnungStringArray
                row.Item(count) = s
                count = count + 1
            Next
            row.Item(count) = i_wert.GetBezeichnungStringArray(0)
            dataTable.Rows.Add(row)
        Else
            Dim countRow As Integer = 0

            ' Creates one header row per printed column dimension, with the dimension name in
            ' column 0.
            For Each s As String In tempzeilenNamen
                row = dataTable.NewRow


                row.Item(0) = s
                count = 1


                If countRow = tempzeilenNamen.Length - 1 Then
                    If i_zeilenNamen.Anzahl > 0 Then
                        For Each r As String In i_zeilenNamen.GetBezeichnungStringArray
                            row.Item(count) = r
                            count = count + 1
                        Next
                        ' The last header row also carries the row-dimension labels. The column
                        ' label is appended with '§|§' to the cell at index PrintAnzahlVorn, so
                        ' that cell holds both labels. Earlier header rows only put their column
                        ' label there.
                        row.Item(i_zeilenNamen.PrintAnzahlVorn) = row.Item(i_zeilenNamen.PrintAnzahlVorn).ToString & "§|§" & tempzeilenBez(countRow)
                    End If

                Else
                    row.Item(i_zeilenNamen.PrintAnzahlVorn) = tempzeilenBez(countRow)
                End If


                count = 1
                For Each r As DataRow In spaltenDataTable.Rows
                    ' Each value column receives this dimension's value from the matching distinct
                    ' row at index zeilenDimensionen + position. For example, with two printed row
                    ' dimensions the first value column is index 3.
                    row.Item(zeilenDimensionen + count) = r.Item(s).ToString
                    count = count + 1
                Next

                dataTable.Rows.Add(row)
                countRow = countRow + 1

            Next
        End If


        ' Data rows come from FülleZeile, so column 0 carries the same composite key that
        ' GetInhaltString produces for source records. Without printed row dimensions, the single
        ' row WertKeinePivotTabelleZeile collects all values.
        If tempStringPrintZeile Is Nothing Then
            row = dataTable.NewRow
            row.Item(0) = "WertKeinePivotTabelleZeile"
            dataTable.Rows.Add(row)
        Else
            For Each r As DataRow In zeilenDataTable.Rows
                row = dataTable.NewRow
                i_zeilenNamen.FülleZeile(row, r)
                dataTable.Rows.Add(row)
            Next
        End If


        'Eingabe der Werte
        For Each r As DataRow In i_dataTable.Rows
            Dim tempZeile As String = i_zeilenNamen.GetInhaltString(r)

            Dim tempSpalte As String = i_spaltenNamen.GetInhaltString(r)


            For Each row In dataTable.Rows
                ' Only the first matching row and the first matching column are used. A later
                ' source record with the same keys overwrites the earlier cell.
                If tempZeile = row.Item(0).ToString OrElse row.Item(0).ToString = "WertKeinePivotTabelleZeile" Then
                    For i As Integer = 0 To row.Table.Columns.Count - 1

                        If row.Table.Columns.Item(i).ColumnName = tempSpalte OrElse row.Table.Columns.Item(i).ColumnName = "WertKeinePivotTabelleSpalte" Then

                            Dim position As Integer = dataTable.Rows.IndexOf(row)

                            Dim wert As String = ""

                            Dim tempARray() As String = i_wert.GetPrintStringArray
                            Dim tempAllArray() As String = i_wert.GetFullStringArray

                            'Alle Fehlermeldungen wenn keine Werte vorhanden oder kopiert werden sollen
                            For Each s As String In tempAllArray
                                ' If any value field of the record is empty, wert becomes a single
                                ' space and the loop stops. Otherwise the printed fields are
                                ' joined with '/', e.g. 5 and m give '/5/m'.
                                If r.Item(s).ToString = "" Then
                                    wert = " "
                                    Exit For
                                Else
                                    If (Array.IndexOf(Of String)(tempARray, s) >= 0) Then
                                        wert = wert & "/" & r.Item(s).ToString
                                    End If
                                End If
                            Next
                            ' A length of 0 or 1 means there was no printed field or an empty
                            ' field, and the cell is left as it was.
                            If wert.Length <= 1 Then
                                Exit For
                            End If
                            ' Substring(1) drops the leading '/', so the cell gets '5/m'.
                            dataTable.Rows(position).Item(i) = wert.Substring(1)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Next

        'Alle überzählige Spalten werden an den Anfang gesetzt
        For i As Integer = i_zeilenNamen.PrintAnzahlVorn + 1 To i_zeilenNamen.Anzahl - 1
            ' Moves the column at index PrintAnzahlVorn+1 to the end, Anzahl - PrintAnzahlVorn - 1
            ' times. For example, with Anzahl 3 and PrintAnzahlVorn 1, the column at index 2 moves
            ' once, behind the value columns.
            dataTable.Columns.Item(i_zeilenNamen.PrintAnzahlVorn + 1).SetOrdinal((dataTable.Columns.Count - 1))
        Next

        If (aRows.Count > 0) Then

            ' Sent once, after the table is complete, listing every clashing column combination.
            Nachrichtensteuerung.GetInstance().SendeNutzerFehlerlisteNachricht("Folgende Probleme sind bei der Auswertung aufgetreten:", aRows)
        End If

        Return dataTable
    End Function


    ''' <summary>
    ''' Sends the table to the debug channel: one message for the column names, then one per row,
    ''' with values joined by ' | '.
    ''' </summary>
    Private Shared Sub PrintDataTable(ByVal i_table As DataTable)
        Dim tempString As String = ""

        For Each col As DataColumn In i_table.Columns
            tempString = tempString & " | " & col.ColumnName
        Next

        Nachrichtensteuerung.GetInstance.SendeDebugNachricht(tempString, "", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        For Each row As DataRow In i_table.Rows
            tempString = ""
            For Each item In row.ItemArray
                tempString = tempString & " | " & item.ToString
            Next
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht(tempString, "", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Next
    End Sub


End Class
