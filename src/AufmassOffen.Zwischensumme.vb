' Checks room numbers and computes running subtotals per position across all worksheets of the
' measurement workbook. PrüfeRäume walks the room-number cells of every sheet, hands each cell to
' PrüfeEinzelneRäume with the shared error list, then marks sheet errors once at the end.
' Zwischensumme reads the position codes laid out by the layout object, either along one row or
' down one column. It adds each sheet's sum for a position to a total kept across sheets in
' workbook order and writes the running totals into the subtotal row or column. It unprotects each
' sheet before writing and protects it again once that sheet's values are written.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel


Partial Public Class AufmaßOffen
    Inherits Aufmaß



    ''' <summary>
    ''' i_rl and i_fehlerliste are passed on to every per-cell check, so findings from all sheets
    ''' collect in the one list.
    ''' </summary>
    Public Sub PrüfeRäume(ByRef i_rl As RL, ByRef i_fehlerliste As List(Of String))
        Dim rbereich As AufmaßLayout.Zellbereich
        Dim iZeile As Int32
        Dim rbereich_intern As Excel.Range
        Dim rbereich_ausgabe As Excel.Range
        Dim p_continue As Boolean
        m_logger.AktualisiereBerechnungsStatus("Räume werden überprüft")
        rbereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer)
        p_continue = True
        For Each sheet As Excel.Worksheet In m_wb.Sheets
            p_continue = True
            sheet.Unprotect()
            'hole 1. spalte im bereich:
            rbereich_intern = sheet.Range(rbereich.GetRangeString)
            'hole die belegten Zellen
            'prüfe auf anzahl Zellen
            If sheet.Application.WorksheetFunction.CountA(rbereich_intern) <> 0 Then
                'raum nummern existieren
                'teste ob Konstanten existieren:
                Try
                    ' Limits the loop to cells holding typed-in values, skipping formulas and
                    ' empty cells; SpecialCells raises an error when the range contains no
                    ' constants.
                    rbereich_ausgabe = rbereich_intern.SpecialCells(XlCellType.xlCellTypeConstants)
                Catch
                    ' With no constants found, the whole room-number range is checked instead.
                    rbereich_ausgabe = rbereich_intern
                End Try

                iZeile = -1
                For Each cel As Excel.Range In rbereich_ausgabe
                    iZeile = iZeile + 1

                    ' And, unlike AndAlso, evaluates PrüfeEinzelneRäume for every cell even after
                    ' a False result, so each cell is still checked and its errors recorded.
                    p_continue = p_continue And PrüfeEinzelneRäume(cel, i_fehlerliste, i_rl)
                Next
                sheet.Protect()
                sheet = Nothing
            End If
        Next
        ' Runs once after all sheets, so it works on the errors gathered from every sheet.
        BlattfehlerMarkieren()
    End Sub

    Public Sub Zwischensumme(ByRef i_formatter As OZFormatter, _
                              Optional ByVal blnHand As Boolean = False)
        ' Without blnHand the calculation runs only when DIRTYFLAG is set; a manual call with
        ' blnHand True always recalculates.
        If Not blnHand AndAlso Not DIRTYFLAG Then
            Return
        End If

        Dim aktSheet As String
        Dim ozgaeb As String
        Dim ozfree As String
        Dim sumLhPosZeile As String
        Dim sumLhPosSpalte As String
        Dim index As Integer

        Dim index2 As Integer

        Dim zaehlZeile As Integer
        Dim zaehlSpalte As Integer

        Dim cel As Excel.Range
        Dim bereich As AufmaßLayout.Zellbereich

        Dim summe() As Double
        Dim index_summe As Integer
        Dim werte(,) As Double

        Dim hash As System.Collections.Hashtable
        'Variable for column or row, where the LV-position is stored
        Dim sumPositionRow As Integer, sumPositionColumn As Integer
        Dim sumLocationRow As Integer, sumLocationColumn As Integer
        Dim range As Excel.Range
        Dim akt_cel As Excel.Range

        m_logger.AktualisiereBerechnungsStatus("Zwischensumme wird berechnet")
        ' hash maps a position code in GAEB form to its slot in summe; both live for the whole
        ' call, so totals carry over from one sheet to the next.
        hash = New System.Collections.Hashtable()
        ReDim summe(0)
        index_summe = 0
        ' Active cell and sheet are remembered here so the selection can be restored at the end.
        zaehlZeile = g_ExcelApplication.ActiveCell.Row
        zaehlSpalte = g_ExcelApplication.ActiveCell.Column

        aktSheet = CType(m_wb.ActiveSheet, Excel.Worksheet).Name

        bereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)

        With bereich
            ' A single-row position range means positions run across columns: each position's
            ' sheet sum is read from the Blattsumme row in the same column and its running total
            ' goes to the Zwischensumme row. Otherwise positions run down a column and sums are
            ' read and written by row.
            If (.StartZeile = .EndZeile) Then
                'keinen unterschied zwischen den Bedingungen
                'an i_formater.CheckFormatted appasst da nur die erste Zeile geprüft wird
                index = .StartZeile 'Zeile
                sumPositionRow = m_layout.GetZellBereich(AufmaßLayout.ZellArt.Blattsumme).StartZeile
                sumLocationRow = m_layout.GetZellBereich(AufmaßLayout.ZellArt.Zwischensumme).StartZeile

                ' One output row with a slot per column of the position range, e.g. columns 26 to
                ' 30 give indices 0 to 4; reused for every sheet, and every branch below sets its
                ' slot, so no value is left over from the previous sheet.
                ReDim werte(0, .EndSpalte - .StartSpalte)

                For Each sheet As Excel.Worksheet In m_wb.Sheets
                    With sheet
                    .Unprotect()
                    If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                        ' Runs while the sheet is unprotected and before its sums are read.
                        ZaehleDA11Zeilen(sheet)
                    End If
                    index2 = -1
                    'Hole Wertebereich der Zeile
                    'Also Z5:MK5
                    range = .Range(bereich.GetRangeString)
                    For Each akt_cel In range
                        index2 = index2 + 1
                        'prüfe ab zur prüfung muss mit akt_cell gearbeitet werden
                        If TypeOf akt_cel.Value Is String Then
                            ozfree = akt_cel.Value.ToString().Trim()
                        Else
                            'Zelle ist leer oder kein Text, übergehe die Zelle
                            werte(0, index2) = 0
                            Continue For
                        End If

                        ' Text the formatter does not accept as a position code yields 0 in the
                        ' output.
                        If i_formatter.CheckFormattedOZ(ozfree) = False Then
                            werte(0, index2) = 0
                        Else
                            ' vergleicht mit allen summen, wird korrigiert
                            ozgaeb = i_formatter.Formatted2GAEB(ozfree, False)
                            ' The GAEB string from the formatter is the key, so codes it converts
                            ' to the same string share one total. Example: a position with sheet
                            ' sum 5 on the first sheet and 3 on the second gets 5 written on the
                            ' first and 8 on the second. An empty sum cell gives Value2 Nothing,
                            ' which CDbl turns into 0.
                            If hash.ContainsKey(ozgaeb) Then
                                'das Objekt existiert,hole index
                                index = CType(hash(ozgaeb), Integer)
                                'addiere wert zu objekt
                                summe(index) += CDbl(CType(sheet.Cells(sumPositionRow, akt_cel.Column), Excel.Range).Value2)
                                'effektiv dummy Variable
                                werte(0, index2) = summe(index)
                            Else
                                'objekt nicht im array vorhanden, füge ein im hash table speichere index
                                ReDim Preserve summe(index_summe + 1)
                                'weise wert zu
                                summe(index_summe) = CDbl(CType(sheet.Cells(sumPositionRow, akt_cel.Column), Excel.Range).Value2)
                                'effektiv dummy Variable
                                werte(0, index2) = summe(index_summe)
                                ' Stores the slot just filled; index_summe is incremented
                                ' afterwards, and the ReDim Preserve above keeps summe one element
                                ' beyond it, so the next new slot is in range.
                                hash.Add(ozgaeb, index_summe)
                                'erhöhe zuweisungsindex
                                index_summe = index_summe + 1

                            End If
                            akt_cel = Nothing
                        End If
                    Next
                    ' Writes the whole werte array in one assignment; the target spans StartSpalte
                    ' to EndSpalte, so its shape matches werte.
                    .Range(.Cells(sumLocationRow, bereich.StartSpalte), _
                        .Cells(sumLocationRow, bereich.EndSpalte)).Value = werte

                    .Protect()
                    End With
                Next
            Else
                'Bedingung für eine Spalte

                index = .StartSpalte 'SPalte
                sumPositionColumn = m_layout.GetZellBereich(AufmaßLayout.ZellArt.Blattsumme).StartSpalte
                sumLocationColumn = m_layout.GetZellBereich(AufmaßLayout.ZellArt.Zwischensumme).StartSpalte

                ' Here werte is one column with a slot per row of the position range, and each sum
                ' is read from the Blattsumme column in the position cell's own row.
                ReDim werte(.EndZeile - .StartZeile, 0)
                For Each sheet As Excel.Worksheet In m_wb.Sheets
                    With sheet
                    .Unprotect()
                    If Benutzereinstellungen.GetInstance().KommentareSiemens Then
                        ZaehleDA11Zeilen(sheet)
                    End If
                    index2 = -1
                    'Hole Wertebereich der Zeile
                    'Also Z5:MK5
                    range = .Range(bereich.GetRangeString)
                    For Each akt_cel In range
                        index2 = index2 + 1
                        'prüfe ab zur prüfung muss mit akt_cell gearbeitet werden
                        If TypeOf akt_cel.Value Is String Then
                            ozfree = akt_cel.Value.ToString().Trim()
                        Else
                            'Zelle ist leer oder kein Text, übergehe die Zelle
                            werte(index2, 0) = 0
                            Continue For
                        End If

                        If i_formatter.CheckFormattedOZ(ozfree) = False Then
                            werte(index2, 0) = 0
                        Else
                            ' vergleicht mit allen summen, wird korrigiert
                            ozgaeb = i_formatter.Formatted2GAEB(ozfree, False)
                            If hash.ContainsKey(ozgaeb) Then
                                'das Objekt existiert,hole index
                                index = CType(hash(ozgaeb), Integer)
                                'addiere wert zu objekt
                                summe(index) += CDbl(CType(sheet.Cells(akt_cel.Row, sumPositionColumn), Excel.Range).Value2)
                                'effektiv dummy Variable
                                werte(index2, 0) = summe(index)
                            Else
                                'objekt nicht im array vorhanden, füge ein im hash table speichere index
                                ReDim Preserve summe(index_summe + 1)
                                'weise wert zu
                                summe(index_summe) = CDbl(CType(sheet.Cells(akt_cel.Row, sumPositionColumn), Excel.Range).Value2)
                                'effektiv dummy Variable
                                werte(index2, 0) = summe(index_summe)
                                hash.Add(ozgaeb, index_summe)
                                'erhöhe zuweisungsindex
                                index_summe = index_summe + 1

                            End If
                            akt_cel = Nothing
                        End If
                    Next
                    ' Writes the column of running totals to the Zwischensumme column over the
                    ' same rows as the position range.
                    .Range(.Cells(bereich.StartZeile, sumLocationColumn), _
                    .Cells(bereich.EndZeile, sumLocationColumn)).Value = werte
                    .Protect()
                    End With
                Next
            End If
        End With

        'geschlossene Object von early binding L0115
        bereich = Nothing
        ' Clearing the flag makes later calls without blnHand return at once until DIRTYFLAG is
        ' set again.
        DIRTYFLAG = False
        'Wieder auswählen des Blauen Bereiches
        If CType(m_wb.ActiveSheet, Excel.Worksheet).Name <> aktSheet Then
            Dim ws As Excel.Worksheet
            ws = CType(m_wb.Sheets(aktSheet), Excel.Worksheet)
            ' The sheet is selected first because a cell can only be selected on the active sheet;
            ' then the remembered active cell is selected again.
            ws.Select()
            CType(ws.Cells(zaehlZeile, zaehlSpalte), Excel.Range).Select()
        End If
    End Sub
 
End Class
