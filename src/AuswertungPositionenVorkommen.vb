Option Explicit On
Option Strict On
Imports Microsoft.Office.Interop
Imports System.Collections.Generic
Imports System.Runtime.InteropServices


''' <summary>
''' Builds a report that lists, for each position row, the Aufmaß/Blatt cells the pivot produces.
''' The cells are moved left to close gaps, grouped in 13-column blocks and spread over as many
''' worksheets as Excel's column limit needs.
''' </summary>
Public Class AuswertungPositionenVorkommen
    Inherits Auswertung

    ''' <summary>
    ''' The work runs in order: wrap and evaluate the data, pivot it, compact each data row, then
    ''' write one column slice per worksheet. Because i_ws is ByRef, after more than one slice the
    ''' caller's variable refers to the last sheet added, not the one passed in.
    ''' </summary>
    Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
        ' SummiereRaum wraps the incoming collection and LVRLDekorierer wraps that. Only the
        ' outermost wrapper, lvrl, is evaluated and asked for the table below.
        Dim sum As AbstrakteDatensammlung = New SummiereRaum(i_datensammlung)
        Dim lvrl As AbstrakteDatensammlung = New LVRLDekorierer(sum)

        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " + Me.Beschreibung() + " berechnen")

        lvrl.Auswerten()

        ' These attribute types form the pivot row keys, the next array the column keys, and
        ' Positionsdaten the cell values. Zusammenfassen carries one flag for each of the three
        ' Positionsdaten entries, in the same order.
        Dim Zeilengruppen() As Type = {GetType(AttributAufmaßNummerSchlüssel), GetType(AttributAufmaßNummer), GetType(AttributBlattNummerSchlüssel), GetType(AttributBlattNummer)}
        Dim Spaltengruppen() As Type = {GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat), GetType(AttributKurztextLV)}
        Dim Positionsdaten() As Type = {GetType(AttributAufmaßNummer), GetType(AttributBlattNummer), GetType(AttributMengeAufmaß)}
        Dim Zusammenfassen() As Boolean = {True, True, False}

        ' The dictionary is passed empty to GetDataTable and then handed to all three
        ' PivotZeilenSpalten, so the table has to be built before they are constructed.
        Dim Überschriften As New Dictionary(Of String, Überschrift)

        Dim pivotquelle As DataTable = lvrl.GetDataTable(Überschriften)

        Dim pivotZeilen As New PivotZeilenSpalten(Zeilengruppen, Überschriften)
        Dim pivotSpalten As New PivotZeilenSpalten(Spaltengruppen, Überschriften)
        Dim pivotDaten As New PivotZeilenSpalten(Positionsdaten, Überschriften, Zusammenfassen)

        'Pivottabelle erzeugen in der erste Spalte Positionen
        Dim PivotErgebnis As DataTable = PivotTabelle.PivotTabelleErstellen(pivotquelle, pivotZeilen, pivotSpalten, pivotDaten)

        'Auswertung formatieren
        Nachrichtensteuerung.GetInstance().AktualisiereBerechnungsStatus("Auswertung " + Me.Beschreibung() + " formatieren")

        ' Times only the formatting phase; the result is sent as a debug message at the end.
        Dim stp As New System.Diagnostics.Stopwatch
        stp.Start()

        'Gesammtkopf
        Dim Gesamtkopf(,) As Object = New Object(4, 3) {}
        Gesamtkopf(0, 0) = "Objekt:"
        Gesamtkopf(0, 1) = i_projekt.BV1
        Gesamtkopf(1, 1) = i_projekt.BV2
        Gesamtkopf(2, 0) = "Postion"
        Gesamtkopf(3, 0) = "Nr."
        Gesamtkopf(2, 1) = "Kurztext"
        Gesamtkopf(2, 2) = "Einh"

        '1)Quellmatrix aus Pivottabelle erzeugen
        Dim PivotMatrix As String(,) = AuswertungFormatierer.TableToStringMatrix(PivotErgebnis)

        '2)Abstand in Kopfzeile
        Dim MaxSpaltenanzahl As Integer = 2
        ' In header row 1, everything from column index 3 on is cleared. The block titles are
        ' written again after the columns are trimmed.
        For index As Integer = 3 To PivotMatrix.GetUpperBound(1)
            PivotMatrix(1, index) = ""
        Next

        'Nach linksrücken
        For zeile As Integer = 2 To PivotMatrix.GetUpperBound(0)
            ' Columns 0 and 1 hold position and short text, so compaction starts at column 2.
            ' Example: the row ["01","Text","A1","","","B3"] stops the search at 3, moves "B3"
            ' from 5 to 3 and ends with zähler = 4, the number of filled columns.
            Dim zähler As Integer = 2
            'Zähler auf 1. Leeren Block setzten
            While zähler <= PivotMatrix.GetUpperBound(1) AndAlso PivotMatrix(zeile, zähler) <> ""
                zähler += 1
            End While
            'Jedes gefüllte feld in die nächste Leere Spalte links übertragen
            For i As Integer = zähler To PivotMatrix.GetUpperBound(1)
                If PivotMatrix(zeile, i) <> "" Then
                    PivotMatrix(zeile, zähler) = PivotMatrix(zeile, i)
                    PivotMatrix(zeile, i) = ""
                    zähler += 1
                End If
            Next
            ' MaxSpaltenanzahl is a column count, not an index. It starts at 2 so the two fixed
            ' columns are always kept, and it ends as the width of the widest data row.
            If zähler > MaxSpaltenanzahl Then MaxSpaltenanzahl = zähler
        Next

        ' ReDim Preserve may only resize the last dimension, which is all that is needed here:
        ' trailing columns left empty in every row are dropped, keeping MaxSpaltenanzahl columns.
        ReDim Preserve PivotMatrix(PivotMatrix.GetUpperBound(0), MaxSpaltenanzahl - 1)

        'Halb-Gesamt-Kopfzeile für Untergruppen
        PivotMatrix(1, 0) = "Position"
        ' Each sheet's first written row is deleted after writing, so this header row is the one
        ' left on top.
        PivotMatrix(1, 1) = "Kurztext"
        ' The block title repeats every 13 columns from index 2, matching the 13 passed to
        ' SpalteMatrixMaxSpalten and LeerSpaltenEinfügen and used for merging. For example,
        ' MaxSpaltenanzahl = 30 puts it at 2, 15 and 28.
        For index As Integer = 2 To MaxSpaltenanzahl - 1 Step 13
            PivotMatrix(1, index) = "Vorkommen der Position in Aufmaß/Blatt"
        Next

        'Jetzt das ganze alles Quermacht an der Spaltenuntergrenze auf mehere aufteilen als Matrix3 und Matrix 3 dann auf mehrere Worksheets als MAtrix 4 kleiner als Excel Sheet
        'Seitenkopf definieren und mit jedem WS der Bereich gemerged und angepasst

        Dim Spaltenzähler As Integer = 0
        ' The first slice goes to the sheet passed in, and its name is the stem for further
        ' sheets, e.g. Name_2, Name_3.
        Dim SheetName As String = i_ws.Name
        Dim PrevSheetName As String = ""

        ' This call is repeated with the same arguments at the end of each pass. The loop depends
        ' on successive calls yielding the next slice of PivotMatrix, at most MaxSpaltenZahl wide,
        ' and Nothing once all slices are out.
        Dim Matrix4 As String(,) = AuswertungFormatierer.SpalteMatrixMaxSpalten(PivotMatrix, CInt(g_ExcelApplication.MaxSpaltenZahl), 2, 13, 0, 0)
        While Not Matrix4 Is Nothing
            ' Counts slices: 1 means the original sheet is used, and any higher value adds a
            ' sheet.
            Spaltenzähler += 1
            'Neues Sheet einfügen
            If Spaltenzähler > 1 Then
                'Vorheriges Sheet klonen als Vorlage für neues Sheet hinter Originalsheet mit prevsheetname
                Dim wb As Excel.Workbook = CType(i_ws.Parent, Excel.Workbook)
                ' Adds a new worksheet directly after the one written in the previous pass, so the
                ' slices appear in order behind the original sheet.
                i_ws = CType(wb.Sheets.Add(System.Reflection.Missing.Value, wb.Sheets(PrevSheetName), System.Reflection.Missing.Value, System.Reflection.Missing.Value), Excel.Worksheet)
                i_ws.Name = SheetName + "_" + Spaltenzähler.ToString
                wb = Nothing
            End If

            ' Matrix4 is written in one Range assignment starting at A1, sized from its bounds.
            ' The first row is then deleted, so row 1 holds the Position, Kurztext and block
            ' titles.
            With i_ws
                'Daten rein
                .Range(.Cells(1, 1), .Cells(Matrix4.GetUpperBound(0) + 1, Matrix4.GetUpperBound(1) + 1)).Value = Matrix4
                'Gesamtkopfzeile löschen
                CType(.Rows(1, Type.Missing), Excel.Range).Delete()
                .UsedRange.NumberFormat = "@"   'Damit alles TEXT ist und keine Zahlenexponenten bei "40/2" entstehen ( 40 / 2 )

                'leere Spalten anfügen
                Dim ZusatzSpalten As Integer = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 2, 13, 0, True, 1)

                'Verbindungskopfzeilen schreiben
                With .UsedRange
                    ' Merges header cells in row 1 block by block: columns 3–15, then 16–28, and
                    ' so on, 13 each. A block is merged only if it fits completely; with 30 used
                    ' columns, columns 29–30 stay unmerged.
                    Dim verbindungslängen As Integer = 15
                    Dim endspalten As Integer = 3      '3. bzw. 16.Spalte
                    While verbindungslängen <= .Columns.Count
                        .Range(.Cells(1, endspalten), .Cells(1, verbindungslängen)).Merge()
                        endspalten = verbindungslängen + 1
                        verbindungslängen += 13
                    End While
                    ' The counts are read after the empty columns were inserted and after merging,
                    ' so the width settings below reach the last column.
                    Dim RowCount As Integer = .Rows.Count
                    Dim ColumnCount As Integer = .Columns.Count

                    'Header fetter machen
                    CType(.Rows("1", Type.Missing), Excel.Range).Font.Bold = True

                    'Breite optimieren
                    With .Columns
                        .AutoFit()
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                    End With

                    ' UsedRange starts at A1 here, so its relative column letters coincide with
                    ' sheet columns, and "C:" up to this letter covers every occurrence column.
                    Dim Spaltennamen As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(ColumnCount)
                    'Spalten ab C schmaler
                    CType(.Columns("C:" + Spaltennamen, Type.Missing), Excel.Range).ColumnWidth = 7
                    'Kurztext auf 60 breite begrenzen
                    If CInt(CType(.Columns(2, Type.Missing), Excel.Range).ColumnWidth) > 60 Then
                        CType(.Columns(2, Type.Missing), Excel.Range).ColumnWidth = 60
                    End If

                    'Rahmenlinien
                    With .Borders
                        ' Setting the Borders collection applies thin continuous lines to every
                        ' cell edge of the used range, inner lines included.
                        .LineStyle = Excel.XlLineStyle.xlContinuous
                        .Weight = Excel.XlBorderWeight.xlThin
                        .ColorIndex = Excel.Constants.xlAutomatic
                    End With
                End With

                ' The SeitenEinrichter calls below are given only the Application and act on the
                ' active sheet, so this sheet must be selected first or the layout lands on
                ' another sheet.
                .Select()
                'Seiteneinrichtung Druck
                'Da in druckeinrichtungsobjekt die Verwendung von Interop.Excel notwendig ist kann das jetzt nicht mehr nach client ausgelagert werden
                Dim layout As New ExcelDruckLayout

                With layout
                    ' Chr(13) splits each header into two lines: contractor on the left, report
                    ' title with i_überschrift in the centre, project lines on the right.
                    .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 + Chr(13) + i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .CenterHeader = New ExcelDruckLayoutString("Positionsnachweis" + Chr(13) + i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    .RightHeader = New ExcelDruckLayoutString(i_projekt.BV1 + Chr(13) + i_projekt.BV2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
                    ' &P and &N are Excel header codes for the current page number and the page
                    ' total.
                    .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
                    .CenterHorizontally = False
                    .LeftMargin = 0.6       '1,5 cm
                    .RightMargin = 0.6
                    .BottomMargin = 0.8     '2 cm
                    .TopMargin = 1.0        '2,5cm
                    .HeaderMargin = 0.4     '1 cm
                    .FooterMargin = 0.4
                    ' Row 1 and columns 1 to 2 are repeated on every printed page, so the block
                    ' titles and the position and short-text columns stay visible.
                    .TitleRows = New Integer() {1, 1}
                    .TitleColumns = New Integer() {1, 2}
                    .FitToPagesTall = 0
                    .FitToPagesWide = 0
                    .Zoom = -1
                    .Orientation = Excel.XlPageOrientation.xlLandscape
                End With

                ' Print area, page setup and print titles are applied to the active sheet in this
                ' order.
                SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(.Application, layout)
                SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(.Application, layout)
                SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(.Application, layout)

                'nur wenns nötig ist breite anpassen (sonst wird immer nur 1 seite hoch genutzt)
                AuswertungFormatierer.SeitenZoomAnpassen(i_ws, ZusatzSpalten, -1)

                ' Remembered so that the next slice's sheet is inserted behind this one.
                PrevSheetName = .Name
            End With
            ' Fetches the next slice; Nothing ends the loop.
            Matrix4 = AuswertungFormatierer.SpalteMatrixMaxSpalten(PivotMatrix, CInt(g_ExcelApplication.MaxSpaltenZahl), 2, 13, 0, 0)
        End While

        stp.Stop()
        ' The elapsed time covers the formatting of all slices together.
        Nachrichtensteuerung.GetInstance().SendeDebugNachricht("Formatierung in ms", stp.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub

    ''' <summary>
    ''' Doubles as the key under which Auswertungsfabrik registers this report and as text in the
    ''' status messages, so it must differ from every other report's description.
    ''' </summary>
    Public Overrides Function Beschreibung() As String
        Return "nach Verwendung der Positionen"
    End Function

    ''' <summary>
    ''' Returning False means Auswertungsfabrik.EnthältAuswertungRäume reports this report as having
    ''' no rooms.
    ''' </summary>
    Public Overrides Function EnthältRäume() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returning False keeps this report in the list returned by
    ''' Auswertungsfabrik.GetAuswertungsListe.
    ''' </summary>
    Public Overrides Function Intern() As Boolean
        Return False
    End Function
End Class
