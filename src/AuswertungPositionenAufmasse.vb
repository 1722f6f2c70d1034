''' <summary>
''' Builds an Excel report that sets each bill-of-quantities position against the measurements
''' (Aufmaße) taken for it. PrintToWorksheet wraps the data collection in a chain of summing
''' decorators and evaluates it. It pivots the resulting DataTable into a string matrix and writes
''' that matrix in width-limited chunks, one worksheet per chunk. Each sheet then gets a header
''' block, a total-measurement column, quantity/value column pairs with per-row formulas and column
''' sums, optional discount rows, borders and print setup. The same evaluated decorator chain is
''' reused later to fill the total-measurement column, so its data must stay unchanged between the
''' two uses.
''' </summary>
Public Class AuswertungPositionenAufmaße
  Inherits Auswertung


  ''' <summary>
  ''' Shown to the user in the progress messages for the calculation and formatting phases.
  ''' </summary>
  Public Overrides Function Beschreibung() As String
    Return "nach Positionen und Aufmaßen"
  End Function


  Public Overrides Function EnthältRäume() As Boolean
    Return False
  End Function

  Public Overrides Function Intern() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' i_ws is ByRef and is reassigned when extra sheets are created, so after the call the caller's
  ''' variable refers to the last sheet written, not the one passed in.
  ''' </summary>
  Public Overrides Sub PrintToWorksheet(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef i_überschrift As String, ByRef i_datum As String, ByRef i_projekt As Projekt)
    ' SummiereZeile wraps the raw collection and LVRLDekorierer is outermost, so calling Auswerten
    ' and GetDataTable on the outer object acts on the whole chain.
    Dim lvrlDekorierer As AbstrakteDatensammlung = New LVRLDekorierer(New SummiereBlatt(New SummiereRaum(New SummiereSpalte(New SummiereZeile(i_datensammlung)))))


    'Berechnen:
    Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " berechnen")
    ' Must run before GetDataTable below and before SummiereAufmaß reuses the chain further down.
    lvrlDekorierer.Auswerten()

    Dim zeilenAttribute As Type() = {GetType(AttributAufmaßNummerSchlüssel), GetType(AttributAufmaßNummer)}
    Dim spaltenAttribute As Type() = {GetType(AttributOrdnungszahlGAEB), GetType(AttributOrdnungszahlFormat), GetType(AttributKurztextLV), GetType(AttributMengeLV), GetType(AttributEinheitLV), GetType(AttributEinzelpreisLV), GetType(AttributGesamtpreisLV)}
    Dim mengenAttribute As Type() = {GetType(AttributMengeAufmaß)}
    Dim ÜberschriftsDictionaryFürAttributeMengen As New Dictionary(Of String, Überschrift)
    ' The heading dictionary is created empty, passed through GetDataTable, and only afterwards
    ' handed to the three pivot structures, so this call has to stay ahead of them.
    Dim pivotDtZwischencontainer As DataTable = lvrlDekorierer.GetDataTable(ÜberschriftsDictionaryFürAttributeMengen)
    Dim zeilenStruktur As New PivotZeilenSpalten(zeilenAttribute, ÜberschriftsDictionaryFürAttributeMengen)
    Dim spaltenStruktur As New PivotZeilenSpalten(spaltenAttribute, ÜberschriftsDictionaryFürAttributeMengen)
    Dim mengenStruktur As New PivotZeilenSpalten(mengenAttribute, ÜberschriftsDictionaryFürAttributeMengen)
    Dim pivotErgebnisTabelle As DataTable = PivotTabelle.PivotTabelleErstellen(pivotDtZwischencontainer, zeilenStruktur, spaltenStruktur, mengenStruktur)


    'Formatieren:
    Nachrichtensteuerung.GetInstance.AktualisiereBerechnungsStatus("Auswertung " & Me.Beschreibung & " formatieren")
    Dim sw As New Stopwatch
    sw.Start()

    ' Index (r, c) lands in sheet row r+1, column c+1, so row index 3 fills the column headings in
    ' sheet row 4 and row index 2 fills the upper half of the two-line price headings in row 3.
    Dim spineSeitenkopf(0 To 4, 0 To 6) As Object
    spineSeitenkopf(0, 0) = "Objekt:"
    spineSeitenkopf(0, 1) = i_projekt.BV1
    spineSeitenkopf(1, 1) = i_projekt.BV2
    spineSeitenkopf(3, 0) = "Postion"
    spineSeitenkopf(3, 1) = "Kurztext"
    spineSeitenkopf(3, 2) = "Anzahl"
    spineSeitenkopf(3, 3) = "Einheit"
    spineSeitenkopf(2, 4) = "Einzel-"
    spineSeitenkopf(3, 4) = "preis"
    spineSeitenkopf(2, 5) = "Gesamt-"
    spineSeitenkopf(3, 5) = "preis"


    Dim pivotMatrix(,) As String = AuswertungFormatierer.TableToStringMatrix(pivotErgebnisTabelle)

    'AusgabeMatrix auf die max Spaltenzahl des Excelblattes aufbrechen:
    Dim anzahlAusgabeBlätter As Integer = 0
    Dim vorigesExcelblattName As String = ""
    ' Base name for follow-up sheets, e.g. a sheet called "Report" is continued as "Report_2",
    ' "Report_3".
    Dim neuesExcelblattName As String = i_ws.Name

    ' The loop ends only when this returns Nothing. Later calls get the same pivotMatrix, so
    ' advancing to the next chunk depends on state kept inside AuswertungFormatierer. The first
    ' call passes 2 as the last argument, later calls pass 0.
    Dim ausgabeMatrix(,) As String = AuswertungFormatierer.SpalteMatrixMaxSpalten(pivotMatrix, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 6, 2, 1, 2)
    While Not ausgabeMatrix Is Nothing
      anzahlAusgabeBlätter += 1


      If anzahlAusgabeBlätter > 1 Then
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = i_ws.Parent
        ' Inserts the new sheet directly after the previously written one, so the chunks stay in
        ' order in the workbook.
        i_ws = wb.Sheets.Add(System.Reflection.Missing.Value, wb.Sheets(vorigesExcelblattName))
        i_ws.Name = neuesExcelblattName & "_" & anzahlAusgabeBlätter.ToString
      End If

      'Daten eintragen:


      With i_ws
        ' The matrix starts at row 4. A matrix with upper bounds (9, 8) fills A4:I13, so its first
        ' row becomes the heading row that the Aufmaß loop below reads.
        .Range(.Cells(5 - 1, 1), .Cells(ausgabeMatrix.GetUpperBound(0) + 4, ausgabeMatrix.GetUpperBound(1) + 1)).Value = ausgabeMatrix
        For ordnungszahlSpalte As Integer = 3 To .UsedRange.Columns.Count 'UsedRange.Columns.Count ändert sich warum auch immer mit der Breite

          ' Re-parses each column's text in place, starting at row 4. This is the usual way to
          ' turn numbers that were written as strings back into numeric cells.
          .Columns(ordnungszahlSpalte).TextToColumns(.Cells(4, ordnungszahlSpalte), Microsoft.Office.Interop.Excel.XlTextParsingType.xlDelimited, Microsoft.Office.Interop.Excel.XlTextQualifier.xlTextQualifierDoubleQuote)
        Next

        'Print spineSeitenkopf Values in SeitenKopf:
        .Range(.Cells(1, 1), .Cells(4, 6)).Value = spineSeitenkopf

        'Spaltenkopf der Aufmaße anpassen
        Dim aufmaßSpaltenKopfEndSpalte As Integer = .UsedRange.Columns.Count
        ' Builds the group title from the label still in row 4, e.g. a label "12" gives "Aufmaß
        ' 12" in row 3. This must happen before row 4 is overwritten with "Masse" below.
        For aufmaßSpalte As Integer = 7 To aufmaßSpaltenKopfEndSpalte
          .Cells(3, aufmaßSpalte).Value = "Aufmaß " & .Cells(4, aufmaßSpalte).Value.ToString
        Next

        .Range(.Cells(4, 7), .Cells(4, .UsedRange.Columns.Count)).Value = "Masse"

        'Aufmaße hinzufügen:
        Dim CountLeerSpaltenVorBerechnungsspalten As Integer = AuswertungFormatierer.LeerSpaltenEinfügen(i_ws, 6, 2, 1, True, 5)

        ' Row 1 is always filled by the header block, so UsedRange starts at row 1 and its row
        ' count equals the last used row.
        Dim letzteZeile As Integer = .UsedRange.Rows.Count
        Dim letzteSpalte As Integer = .UsedRange.Columns.Count

        'Bereichsformate
        With .Rows("3:4")
          .NumberFormat = "@"
          .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
        End With
        .Rows("1:4").Font.Bold = True

        'Spaltenformate:
        With .Columns("C")
          .ColumnWidth = 7
          .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
          .ShrinkToFit = True
        End With
        If CInt(.Columns(2).ColumnWidth) > 60 Then .Columns(2).ColumnWidth = 60
        ' Two inserted columns shift all Aufmaß columns right by two. The new G holds the total
        ' measurement and H becomes its value column in the pair loop below.
        .Columns(7).Insert()
        .Columns(7).Insert()
        .Cells(3, 7).Value = "Gesamtaufmaß"
        .Cells(4, 7).Value = "Masse"

        ' Wraps the already evaluated chain a second time to get one summed measurement per
        ' position.
        Dim summierter As New SummiereAufmaß(lvrlDekorierer)
        summierter.Auswerten()
        Dim aufmaße As List(Of AuswertePosition) = summierter.GetDaten
        ' Column G is filled by position, not by key, so its values line up only if this sort
        ' order matches the row order of the pivot output.
        aufmaße.Sort()
        ' The array has one spare row and a second column, but writing it into a one-column range
        ' from row 5 to letzteZeile keeps only the part that fits. Positions without a measurement
        ' attribute leave their cell empty.
        Dim LvTreeArrayFürMengenAttribut(aufmaße.Count, 1) As Object
        Dim TreeArrayZähler As Integer = 0
        For Each lvp As AuswertePosition In aufmaße
          If Not lvp.GetAttribut(Of AttributMengeAufmaß) Is Nothing Then LvTreeArrayFürMengenAttribut(TreeArrayZähler, 0) = lvp.GetAttribut(Of AttributMengeAufmaß).Wert
          TreeArrayZähler += 1
        Next
        .Range(.Cells(5, 7), .Cells(letzteZeile, 7)).Value = LvTreeArrayFürMengenAttribut

        letzteSpalte = .UsedRange.Columns.Count
        With .Range(.Cells(5, 4), .Cells(letzteZeile, letzteSpalte))
          .ColumnWidth = 7
          .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaMengenFormatString
          .ShrinkToFit = True
        End With

        ' Visits each value column of a Masse/Wert pair: H pairs with G, J with I, and so on.
        For aufmaßSpalte As Integer = 8 To letzteSpalte Step 2
          .Range(.Cells(3, aufmaßSpalte - 1), .Cells(3, aufmaßSpalte)).Merge()
          .Cells(4, aufmaßSpalte).Value = "Wert"
          ' Relative formula, unit price in E times the measurement to the left: for column 8 row
          ' 5 gets "=E5*G5" and row 6 becomes "=E6*G6".
          .Range(.Cells(5, aufmaßSpalte), .Cells(letzteZeile, aufmaßSpalte)).Formula = "=E5*" & AufmaßLayout.KonvSpaltenNrInBuchstabe(aufmaßSpalte - 1) & "5"
          ' Column total one row under the table, e.g. "=Sum(H5:H20)" when letzteZeile is 20.
          .Cells(letzteZeile + 1, aufmaßSpalte).Formula = "=Sum(" & AufmaßLayout.KonvSpaltenNrInBuchstabe(aufmaßSpalte) & "5:" & AufmaßLayout.KonvSpaltenNrInBuchstabe(aufmaßSpalte) & letzteZeile.ToString & ")"
        Next

        'Render total sum
        If Benutzereinstellungen.GetInstance.KommentareSiemens AndAlso i_projekt.Rabatt > 0 Then
          With CType(.Cells(letzteZeile + 3, 8), Microsoft.Office.Interop.Excel.Range)
            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            ' Formulas need a decimal point, so a discount that prints as "3,5" under a comma
            ' locale becomes "3.5". The cell then holds minus 3.5 % of the column H total.
            .Formula = "=H" & (letzteZeile + 1).ToString & "*" & i_projekt.Rabatt.ToString.Replace(",", ".") & "/100*(-1)"
            .Font.Bold = True
          End With

          With CType(.Cells(letzteZeile + 3, 7), Microsoft.Office.Interop.Excel.Range)
            .Value = "Projektrabatt " & i_projekt.Rabatt & "%"
            .Font.Bold = True
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
          End With

          With CType(.Cells(letzteZeile + 5, 8), Microsoft.Office.Interop.Excel.Range)
            ' Grand total is the H column total plus the negative discount two rows below it.
            .Formula = "=H" & (letzteZeile + 1).ToString & "+H" & (letzteZeile + 3).ToString
            .NumberFormat = Benutzereinstellungen.GetInstance.GetNachkommaPreiseFormatString
            .Font.Bold = True
            .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
          End With
          With CType(.Cells(letzteZeile + 5, 7), Microsoft.Office.Interop.Excel.Range)
            .Value = "Gesamtsumme"
            .Font.Bold = True
            .HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
          End With
        End If

        ' Used to build A1-style range addresses for the borders and AutoFit below.
        Dim LetzteSpalteAlsBuchstabe As String = AufmaßLayout.KonvSpaltenNrInBuchstabe(letzteSpalte)
        'Rahmen
        With .Range("A3:" & LetzteSpalteAlsBuchstabe & "4").Borders
          .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
          .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium
          .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
        End With
        .Range("A3:" & LetzteSpalteAlsBuchstabe & "4").Borders.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = 0
        .Range("A3:" & LetzteSpalteAlsBuchstabe & "4").Borders.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical).Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

        Dim einzelnen2zeiligenBereich As String = "B3:" & LetzteSpalteAlsBuchstabe & "4"
        .Range(einzelnen2zeiligenBereich).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

        Dim tabelle As String = "A5:" & LetzteSpalteAlsBuchstabe & letzteZeile
        With .Range(tabelle).Borders
          .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
          .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
          .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
        End With

        ' Draws a medium line after F, H, J and so on, visually separating the position block and
        ' each Masse/Wert pair.
        For aufmaßSpalte As Integer = 6 To letzteSpalte Step 2
          With .Range(.Cells(3, aufmaßSpalte - 1), .Cells(letzteZeile, aufmaßSpalte)).Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium
            .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
          End With
        Next

        With .Range("A3:" & LetzteSpalteAlsBuchstabe & letzteZeile.ToString)
          With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium
            .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
          End With
          With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium
            .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
          End With
          With .Borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
            .Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlMedium
            .ColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
          End With
        End With

        ' Bolds the row of column totals written by the pair loop.
        .Rows(letzteZeile + 1).Font.Bold = True
        'Ausrichtung der Ordinalzahl
        .Columns("A:D").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft

        'Spaltenbreite automatisch anpassen:
        .Columns("A:" & LetzteSpalteAlsBuchstabe).AutoFit()

        'Seite einrichten
        .Select() 'Muss eigentlich nicht sein, wird aber bisher für PageSetup kaskadierend benötigt

        'PageSetup für das Printout einrichten
        Dim epl As New ExcelDruckLayout
        With epl
          .LeftHeader = New ExcelDruckLayoutString(i_projekt.AN1 & vbCr & i_projekt.AN2, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
          .CenterHeader = New ExcelDruckLayoutString("Übersicht der Aufmaße" & vbCr & i_überschrift, 12, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
          .RightHeader = New ExcelDruckLayoutString("vom" & vbCr & i_datum, 10, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Arial, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Fett)
          ' &P and &N are Excel header/footer codes for the current page number and the page
          ' count.
          .CenterFooter = New ExcelDruckLayoutString("Seite &P von &N", 0, ExcelDruckLayoutString.ExcelDruckLayoutSchriftart.Standard, ExcelDruckLayoutString.ExcelDruckLayoutDekoration.Kein)
          .CenterHorizontally = False
          .LeftMargin = 0.6
          .RightMargin = 0.6
          .BottomMargin = 0.8
          .TopMargin = 1
          .HeaderMargin = 0.4
          .FooterMargin = 0.4
          ' Repeats the header block rows and the position columns on every printed page.
          .TitleRows = {1, 4}
          .TitleColumns = {1, 6}
          .FitToPagesTall = 0
          .FitToPagesWide = 0
          .Zoom = -1
          .Orientation = Microsoft.Office.Interop.Excel.XlPageOrientation.xlLandscape
        End With
        ' These setup calls receive only the Application, not the worksheet, so they depend on the
        ' Select call above having made this sheet current.
        SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(.Application, epl)
        SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(.Application, epl)
        SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(.Application, epl)

        'Zooms an Ausgabebreite und ggf. leere Spalten anpassen:
        AuswertungFormatierer.SeitenZoomAnpassen(i_ws, CountLeerSpaltenVorBerechnungsspalten, -1)

        ' Remembered so that the next chunk's sheet is inserted after this one.
        vorigesExcelblattName = .Name
      End With

      'Next ausgabematrix (relevante Blattinfos aus der Hauptschleife verschieben) faken:
      ausgabeMatrix = AuswertungFormatierer.SpalteMatrixMaxSpalten(pivotMatrix, GlobaleVariablen.g_ExcelApplication.MaxSpaltenZahl, 6, 2, 1, 0)
    End While


    ' Only the formatting phase is timed; the stopwatch started after the pivot was built.
    sw.Stop()
    Nachrichtensteuerung.GetInstance.SendeDebugNachricht("Formatierung in ms", sw.ElapsedMilliseconds.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
  End Sub

End Class
