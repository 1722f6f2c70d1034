' Builds a worksheet report of measured quantities broken down by position, room, measurement and
' sheet, as a subclass of Auswertung. PrintToWorksheet wraps the given data collection in three
' decorators, evaluates it, pivots it into a table and turns that into a string matrix with a
' two-row column header. The matrix is written in column chunks, one worksheet per chunk, each new
' sheet added after the previous one. Each sheet gets a total column whose formula also adds the
' previous sheet's total in the same row, so the last sheet carries the running total.
Imports Microsoft.Office.Interop

Public Class AuswertungPositionenRäumeBlätter
    Inherits Auswertung

    ''' <summary>
    ''' Also inserted into the status messages that PrintToWorksheet sends.
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        Return "nach Positionen, Räumen und Blättern"
    End Function

    ''' <summary>
    ''' Reports that this evaluation works with rooms; the room number is one of the pivot fields
    ''' below.
    ''' </summary>
    Public Overrides Function EnthältRäume() As Boolean
        Return True
    End Function

    Public Overrides Function Intern() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Because i_ws is ByRef, the caller's variable ends up pointing at the last sheet written when
    ''' the data spans several sheets.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, _
                                          ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)

        'Datenherkunft: Daten stammen aus i_datensammlung und i_projekt
        'Daten in Excel-Blatt eintragen
        'i_ws enthält anschließend das bearbeitete Worksheet

        Dim datensammlung As AbstrakteDatensammlung = New LVRLDekorierer(New SummiereSpalte(New SummiereZeile(i_datensammlung)))
        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " & Beschreibung & " berechnen")
        ' Evaluation runs on the decorated collection, and the pivot below reads from that same
        ' collection rather than from i_datensammlung directly.
        datensammlung.Auswerten()

        'Datensammlung in Pivottabelle übertragen
        Dim spaltenfeldnamen_hauptblock As Type() = New Type() {GetType(AttributAufmaßNummerSchlüssel), _
                                                       GetType(AttributAufmaßNummer), _
                                                       GetType(AttributBlattNummerSchlüssel), _
                                                       GetType(AttributBlattNummer)}
        Dim spaltenfeldnamen_neben_hauptblock As Type() = New Type() {GetType(AttributOrdnungszahlGAEB), _
                                                           GetType(AttributOrdnungszahlFormat), _
                                                           GetType(AttributKurztextLV), _
                                                           GetType(AttributRaumNummer)}
        Dim zellenfeldnamen As Type() = New Type() {GetType(AttributMengeAufmaß)}

        ' The same dictionary goes to GetDataTable and to each PivotZeilenSpalten. Arguments are
        ' evaluated left to right, so GetDataTable runs before the three PivotZeilenSpalten
        ' objects are constructed.
        Dim überschriften_array As New Dictionary(Of String, Überschrift)
        Dim pivot_tabelle As System.Data.DataTable = PivotTabelle.PivotTabelleErstellen(datensammlung.GetDataTable( _
                                                    überschriften_array), New PivotZeilenSpalten( _
                                                    spaltenfeldnamen_hauptblock, überschriften_array), _
                                                    New PivotZeilenSpalten(spaltenfeldnamen_neben_hauptblock, _
                                                    überschriften_array), New PivotZeilenSpalten( _
                                                    zellenfeldnamen, überschriften_array))

        'Formatieren
        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " & Beschreibung & " formatieren")

        ' Times only the formatting phase; the result is sent as a debug message at the end.
        Dim stopuhr As New Stopwatch
        stopuhr.Start()

        'Objekt, Positionen
        Dim kopfdaten(0 To 4, 0 To 3) As Object
        ' Index (r, c) lands in sheet row r+1, column c+1. The object names fill B1:B2.
        ' "Postion"/"Nr." and the Kurztext/Raum labels fill A3:C4, the same two header rows that
        ' the data matrix's rows 0 and 1 occupy.
        kopfdaten(0, 0) = "Objekt:"
        kopfdaten(0, 1) = i_projekt.BV1
        kopfdaten(1, 1) = i_projekt.BV2
        kopfdaten(2, 0) = "Postion"
        kopfdaten(3, 0) = "Nr."

        kopfdaten(2, 1) = "Kurztext"
        kopfdaten(2, 2) = "Raum"

        ' Rows 0 and 1 of this matrix hold the measurement and sheet header values, and columns 0
        ' to 2 are the left-hand text columns A to C.
        Dim daten_array As String(,) = AuswertungFormatierer.TableToStringMatrix(pivot_tabelle)

        'Aufmaß, Blatt
        For i As Integer = 3 To daten_array.GetUpperBound(1)
            ' Only columns from index 3 onward are data columns; for example, a header cell "2"
            ' becomes "Aufmaß 2" over "Blatt …".
            daten_array(0, i) = "Aufmaß " & daten_array(0, i)
            daten_array(1, i) = "Blatt " & daten_array(1, i)
        Next

        'Spaltenumbruch
        Dim splitnummer As Integer = 0 'Bestimmt, ob auf tieferer Ebene weitergearbeitet werden soll oder nicht
        ' Both values are set at the end of each pass: the sheet name positions the next sheet and
        ' is referenced by its total formula, and the column letter supplies that formula's cell.
        Dim vorheriges_worksheet As String = ""
        Dim vorherige_spalte As String = ""
        Dim worksheet_name As String = i_ws.Name

        Const spaltenversatz As Integer = 3
        Const max_spalten_pro_seite As Integer = 10
        Const zeilenversatz As Integer = 1
        Const referenzzeile As Integer = 0 'Gibt an, welche Zeile als Spaltenüberschrift verwendet wird
        ' Each call, including the one at the end of the loop, passes identical arguments. The
        ' loop ends only when a call returns Nothing, so successive calls must yield successive
        ' column chunks of daten_array.
        Dim daten_array_split As String(,) = AuswertungFormatierer.SpalteMatrixMaxSpalten( _
                                                    daten_array, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, _
                                                    spaltenversatz, max_spalten_pro_seite, _
                                                    zeilenversatz, referenzzeile)

        ' Every chunk gets its own worksheet; the first chunk reuses i_ws as passed in.
        Do While Not (daten_array_split Is Nothing)
            splitnummer += 1
            If splitnummer > 1 Then
                Dim wkb As Excel.Workbook = i_ws.Parent
                ' Sheets.Add(Before, After) is called with only After set, so the new sheet
                ' follows the previous one and is named e.g. "Name_2", "Name_3".
                i_ws = wkb.Sheets.Add(, wkb.Sheets(vorheriges_worksheet))
                i_ws.Name = worksheet_name & "_" & splitnummer.ToString
                wkb = Nothing
            End If
            With i_ws
                ' The matrix starts at row 3, so a matrix with upper bounds (9, 12) fills A3:M12.
                .Range(.Cells(3, 1), .Cells(daten_array_split.GetUpperBound(0) + 3, _
                     daten_array_split.GetUpperBound(1) + 1)).Value = daten_array_split
                ' Re-parses each data column from row 3 down so that the numeric strings from the
                ' string matrix become numbers the sum formulas can use.
                For i As Integer = 4 To .UsedRange.Columns.Count
                    CType(.Columns(i), Excel.Range).TextToColumns(.Cells(3, i))
                Next
                ' Written after the data so that the header labels overwrite A1:C4.
                .Range(.Cells(1, 1), .Cells(4, 3)).Value = kopfdaten

                'Leerspalten einfügen
                Dim leerspalten_anzahl As Integer = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 3, 10, 0, True, 1)

                'Excel-Formatierung
                'Allgemeines, Schrift
                Dim ganz_unten As Integer = .UsedRange.Rows.Count
                ' Because A1 is always filled, UsedRange starts at row and column 1, and its
                ' counts equal the last row and column index. The last used column is then treated
                ' as the total column.
                Dim ganz_rechts As Integer = .UsedRange.Columns.Count
                If daten_array Is Nothing = False Then
                    CType(.Cells(3, ganz_rechts), Excel.Range).Value = "Teil-"
                End If
                ' Row 1 of the total column is cleared so that only the two-row header
                ' "Teil-"/"Summe" remains.
                CType(.Cells(4, ganz_rechts), Excel.Range).Value = "Summe"
                CType(.Cells(1, ganz_rechts), Excel.Range).Value = ""

                With CType(.Rows("3:4"), Excel.Range)
                    .NumberFormat = "@" 'Als Text formatieren
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                End With
                CType(.Rows("1:4"), Excel.Range).Font.Bold = True
                Dim RowRange As Excel.Range = .Columns("A:C")
                RowRange.AutoFit()
                RowRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft

                ' AutoFit on the short-text column can grow very wide, so it is capped at 60.
                If CInt(CType(.Columns(2), Excel.Range).ColumnWidth) > 60 Then
                    CType(.Columns(2), Excel.Range).ColumnWidth = 60
                End If

                'Rahmen: oberer Bereich
                With .Range("A1:C2").Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                ' Removing the inner lines leaves one medium frame around the object block A1:C2.
                .Range("A1:C2").Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
                .Range("A1:C2").Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = 0


                'Datenbereich
                With .Range(.Cells(5, 4), .Cells(ganz_unten, ganz_rechts))
                    ' Covers all data cells from D5 to the bottom-right cell, including the total
                    ' column.
                    .ColumnWidth = 10
                    .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
                    .ShrinkToFit = True
                End With

                ' Address of the last data cell in row 5, just left of the total column, e.g.
                ' "$M$5" when the total is in N.
                Dim letze_spalte As String = CType(.Cells(5, ganz_rechts - 1), Excel.Range).Address.ToString

                'Summenformeln einfügen
                Dim summenspalte As Excel.Range
                If splitnummer = 1 Then
                    summenspalte = .Range(.Cells(5, ganz_rechts), .Cells(ganz_unten, ganz_rechts))
                    ' Relative references shift per row when the formula is assigned to the whole
                    ' column. With 3 decimals, N5 gets =sumproduct(round(D5:M5,3)) and N6 gets
                    ' D6:M6. Each value is rounded before summing, so the total matches the
                    ' displayed quantities.
                    summenspalte.Formula = "=sumproduct(round(D5:" _
                                            & letze_spalte.Replace("$", "") _
                                            & "," _
                                            & Benutzereinstellungen.GetInstance.NachkommastellenMengen _
                                            & "))"
                    summenspalte.Columns.AutoFit()
                    summenspalte = Nothing
                Else
                    summenspalte = .Range(.Cells(5, ganz_rechts), .Cells(ganz_unten, ganz_rechts))
                    ' Example on sheet "Name_2": ='Name'!N5+sumproduct(round(D5:M5,3)). This
                    ' assumes every split sheet lists the same rows in the same order, because the
                    ' previous total is taken from the same row.
                    summenspalte.Formula = "='" & vorheriges_worksheet & "'!" & vorherige_spalte & "5" _
                                            & "+sumproduct(round(D5:" _
                                            & letze_spalte.Replace("$", "") _
                                            & "," _
                                            & Benutzereinstellungen.GetInstance.NachkommastellenMengen _
                                            & "))"
                    summenspalte.Columns.AutoFit()
                    summenspalte = Nothing
                End If

                'Schriften
                Dim letzte_spalte_buchstabe As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(ganz_rechts)
                .Range(letzte_spalte_buchstabe & "4:" & letzte_spalte_buchstabe & ganz_unten.ToString) _
                     .Font.Bold = True

                'Rahmen: Überschriften
                With .Range("A3:" & letzte_spalte_buchstabe & "4").Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                ' Removing the inner horizontal line makes rows 3 and 4 read as one two-line
                ' header cell per column.
                .Range("A3:" & letzte_spalte_buchstabe & "4") _
                    .Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
                .Range("B3:" & letzte_spalte_buchstabe & "4") _
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                'Rahmen: gesamte Tabelle
                With .Range("A5:" & letzte_spalte_buchstabe & CStr(ganz_unten)).Borders
                    .LineStyle = Excel.XlLineStyle.xlContinuous
                    .Weight = Excel.XlBorderWeight.xlMedium
                    .ColorIndex = Excel.Constants.xlAutomatic
                End With
                ' The outer frame stays medium, while the row separators inside the body are thin.
                .Range("A5:" & letzte_spalte_buchstabe & CStr(ganz_unten)).Borders(Excel.XlBordersIndex.xlInsideHorizontal) _
                 .Weight = Excel.XlBorderWeight.xlThin

                'Spaltenbreiten anpassen
                CType(.Columns(letzte_spalte_buchstabe), Excel.Range).AutoFit()

                'Seite einrichten
                .Select()
                Dim drucklayout As New ExcelDruckLayout
                With drucklayout
                    ' Chr(13) splits each header section into two lines.
                    .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & Chr(13) & i_projekt.AN2, 10, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .CenterHeader = New ExcelDruckLayoutString("Raumweise Übersicht der Mengen" _
                                                  & Chr(13) & i_überschrift, 12, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .RightHeader = New ExcelDruckLayoutString("vom" _
                                                  & Chr(13) & i_datum, 10, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    ' &P and &N are Excel header codes for the current page number and the total
                    ' page count.
                    .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, _
                                                  ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
                    .CenterHorizontally = False
                    .LeftMargin = 0.6
                    .RightMargin = 0.6
                    .BottomMargin = 0.8
                    .TopMargin = 1
                    .HeaderMargin = 0.4
                    .FooterMargin = 0.4
                    ' Rows 1–4 and columns A–C repeat on every printed page, so each page shows
                    ' the header and the position, text and room columns.
                    .TitleRows = New Integer() {1, 4}
                    .TitleColumns = New Integer() {1, 3}
                    .FitToPagesTall = 0 '= alle Seiten haben das gleiche Zoom
                    .FitToPagesWide = 0 '= alle Seiten haben das gleiche Zoom
                    .Zoom = -1
                    .Orientation = Excel.XlPageOrientation.xlLandscape
                End With

                ' These helpers receive only the Application, not i_ws, so the sheet is selected
                ' just before to make it the active one they act on.
                SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(.Application, drucklayout)
                SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(.Application, drucklayout)
                SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(.Application, drucklayout)

                'Seitenumbruch optimieren
                AuswertungFormatierer.SeitenZoomAnpassen(i_ws, leerspalten_anzahl, -1)


                'Zurücksetzen
                vorheriges_worksheet = .Name
                ' Kept for the next pass, which positions its new sheet after this one and adds
                ' this sheet's total column into its own totals.
                vorherige_spalte = AufmaßLayout.KonvSpaltenNrInBuchstabe(ganz_rechts)
            End With

            'Split fortsetzen
            daten_array_split = AuswertungFormatierer.SpalteMatrixMaxSpalten( _
                                                       daten_array, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, _
                                                       spaltenversatz, max_spalten_pro_seite, _
                                                       zeilenversatz, referenzzeile)
        Loop

        'Zurücksetzen
        stopuhr.Stop()
        ' The elapsed time covers formatting of all split sheets together.
        Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", CStr(stopuhr.ElapsedMilliseconds), _
                                                             Nachrichtensteuerung.NachrichtenStil.Hinweis)

    End Sub

End Class
