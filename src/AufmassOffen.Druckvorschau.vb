' Builds a temporary print-ready view of the workbook, opens Excel's print preview, and then
' undoes its changes. Depending on user settings, it collects cell comments into an extra summary
' sheet and marks each commented cell with a numbered label, shows formulas as text next to their
' quantity results, and hides carry-over values. Each change made before the preview has a
' matching restore step after it, in mostly the same order. The restore steps rely on shared local
' state: the comment sheet reference, the "KommNr" shape name prefix, and the saved row heights
' keyed by sheet and row.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports AufmassAddIn.AufmaßLayout
Imports AufmassAddIn.MeldungsAusgabe
Imports AufmassAddIn.GlobaleVariablen
Imports AufmassAddIn.WorksheetFunktionen

Partial Public Class AufmaßOffen
    Inherits Aufmaß

#Region "Methoden"
    ''' <summary>
    ''' The formatter is used only for the subtotal pass. Every sheet is unprotected for each change
    ''' and protected again afterwards, so the sheets end up protected even if they were not before.
    ''' </summary>
    Public Sub Druckvorschau(ByRef i_formatter As OZFormatter)
        '=== Zwischensummenzeilen eventuell berechnen
        Me.Zwischensumme(i_formatter, False)

        m_logger.AktualisiereBerechnungsStatus("Druckvorschau wird erstellt")

        ' The name is stored so the originally active sheet can be selected again, because the
        ' loops below call Select on every sheet.
        Dim l_ActivesheetName As String = CType(m_wb.ActiveSheet, Worksheet).Name
        Dim l_FormelnDrucken As Boolean = Benutzereinstellungen.GetInstance().FormelnDrucken
        Dim l_UebertraegeAusblenden As Boolean = Benutzereinstellungen.GetInstance().UebertraegeAusblenden
        Dim l_NeueRowheigtht As Double = 0
        ' Keyed by "SheetName!Row", for example "Blatt1!12". It holds each row's height from
        ' before the AutoFit for formula text, so the height can be put back later.
        Dim l_Zeilenhoehen As New Dictionary(Of String, Double)
        Dim wsKommentare As Worksheet = Nothing

        Dim rngMenge As Range, l_rngDummy As Range

        '=== Kommentare durchwandern und dokumentieren
        If Benutzereinstellungen.GetInstance().KommentareDrucken Then
            'Zuerst alle Kommentare einmal durchwandern und in die Datenliste übertragen
            Dim colKommentare As ArrayList = New ArrayList()
            ' Comment numbers start again at 1 on each sheet, so the summary sheet lists the sheet
            ' name next to the number.
            For Each l_ws As Worksheet In m_wb.Sheets
                With l_ws
                    .Unprotect()
                    .Select()
                    Dim rPos As Range
                    Dim shpA As Excel.Shape
                    Dim kommNr As Integer
                    Dim l_width As Integer = 15
                    Dim l_height As Integer = 10

                    kommNr = 1
                    For Each comm As Comment In l_ws.Comments
                        'Zeile FÜR den Kommentar ins Datenfeld
                        Dim values(5) As String
                        values(0) = l_ws.Name
                        values(1) = kommNr.ToString()
                        values(2) = comm.Text()
                        colKommentare.Add(values)

                        rPos = CType(comm.Parent, Range)

                        'Irgendwas einfügen, auf dem der Kommentar liegt
                        'Aber nicht NEBEN die Zelle, wo der Kommentar angeheftet ist
                        With rPos
                            ' The 15x10 label is placed so it ends at the left edge of the next
                            ' column. It therefore lies inside the commented cell's right edge, at
                            ' the cell's top.
                            shpA = l_ws.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, CInt(.Offset(0, 1).Left) - l_width, .Top, l_width, l_height)
                        End With
                        ' The position, short text and quantity with unit are added only for cells
                        ' in the quantity area. For other comments slot 3 stays Nothing, and the
                        ' summary writes an empty cell.
                        If m_layout.GetZellArt(rPos) = ZellArt.AufmaßMenge Then
                            'Position ergänzen
                            Dim l_Posrow As Integer() = m_layout.GetZelleFürKeyZellArt(ZellArt.LVPosition, rPos, ZellArt.LVPosition)
                            ' A row or column of 0 or less means the layout found no matching
                            ' cell, so that part is skipped.
                            If l_Posrow(0) > 0 AndAlso l_Posrow(1) > 0 Then
                                values(3) = WorksheetFunktionen.GetCellValueAsString(CType(l_ws.Cells(l_Posrow(0), l_Posrow(1)), Range))
                            End If

                            'KurzText ergänzen
                            Dim l_Textrow As Integer() = m_layout.GetZelleFürKeyZellArt(ZellArt.LVKurzbeschreibung, rPos, ZellArt.LVPosition)
                            If l_Textrow(0) > 0 AndAlso l_Textrow(1) > 0 Then
                                values(3) &= " - " & WorksheetFunktionen.GetCellValueAsString(CType(l_ws.Cells(l_Textrow(0), l_Textrow(1)), Range))
                            End If

                            'Menge ergänzen
                            Dim l_MengeRow As Integer() = m_layout.GetZelleFürKeyZellArt(ZellArt.LVEinheit, rPos, ZellArt.LVPosition)
                            If l_MengeRow(0) > 0 AndAlso l_MengeRow(1) > 0 Then
                                ' With formula printing on, the text reads value, formula and
                                ' unit, for example ": 12,50=2.5*5 m". Without it, the unit
                                ' follows the value directly.
                                If l_FormelnDrucken AndAlso CBool(rPos.HasFormula) Then
                                    values(3) &= ": " & WorksheetFunktionen.GetCellValueAsDouble(rPos).ToString(Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString) & "=" & WorksheetFunktionen.GetCellFormulaAsString(rPos) & " " & WorksheetFunktionen.GetCellValueAsString(CType(l_ws.Cells(l_MengeRow(0), l_MengeRow(1)), Range))
                                Else
                                    values(3) &= ": " & WorksheetFunktionen.GetCellValueAsDouble(rPos).ToString(Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString) & WorksheetFunktionen.GetCellValueAsString(CType(l_ws.Cells(l_MengeRow(0), l_MengeRow(1)), Range))
                                End If
                            End If
                        End If

                        'Formatierung
                        With shpA
                            ' The "KommNr" prefix is how the cleanup after the preview finds these
                            ' labels again and deletes them.
                            .Name = "KommNr" & .Name
                            .Fill.Visible = MsoTriState.msoFalse
                            .Line.Visible = MsoTriState.msoFalse
                            With .TextFrame
                                .Characters().Text = "*" & kommNr.ToString()
                                .Characters().Font.Size = 7
                                .Characters().Font.ColorIndex = Excel.Constants.xlAutomatic
                                .MarginLeft = 0
                                .MarginRight = 0
                                .MarginTop = 0
                                .MarginBottom = 0
                                .HorizontalAlignment = XlHAlign.xlHAlignRight
                            End With
                            ' The label's position is changed slightly once all its formatting has
                            ' been set.
                            .Top = .Top + 0.001
                        End With

                        kommNr = kommNr + 1
                    Next
                    .Protect()
                End With
            Next
            ' Workbook protection has to be lifted before a sheet can be added. The new sheet goes
            ' after the last sheet, and Excel makes it the active sheet.
            m_wb.Unprotect()
            wsKommentare = m_wb.Sheets.Add(, m_wb.Sheets(m_wb.Sheets.Count))
            With wsKommentare
                Dim rg As Range
                rg = CType(.Columns("A:C"), Range)
                rg.NumberFormat = "@"
                rg.VerticalAlignment = XlVAlign.xlVAlignTop
                ' Rows 1 to 3 are left free for the title, which is written to row 2, and they are
                ' repeated as print titles.
                Dim l_row As Integer = 4
                For Each comment As String() In colKommentare
                    CType(wsKommentare.Cells(l_row, 1), Range).Value = "Blatt " & comment(0)
                    CType(wsKommentare.Cells(l_row, 2), Range).Value = "Zeile *" & comment(1)
                    Dim text As String() = comment(2).Split(vbLf)
                    Dim x As Integer = 0
                    While x < text.Length
                        Dim existingText As String = WorksheetFunktionen.GetCellValueAsString(CType(wsKommentare.Cells(l_row, 3), Range))
                        If existingText <> "" Then
                            CType(wsKommentare.Cells(l_row, 3), Range).Value = existingText & vbLf & text(x)
                        Else
                            CType(wsKommentare.Cells(l_row, 3), Range).Value = text(x)
                        End If
                        x = x + 1
                        If x Mod 4 = 0 Then
                            l_row = l_row + 1
                        End If
                    End While
                    ' The position text goes one row below the last text row. Adding 3 leaves one
                    ' empty row before the next entry.
                    CType(wsKommentare.Cells(l_row + 1, 3), Range).Value = comment(3)
                    l_row = l_row + 3
                Next
                CType(.Columns("A"), Range).AutoFit()
                CType(.Columns("B"), Range).AutoFit()
                rg = CType(.Columns("C"), Range)
                rg.ColumnWidth = 80
                rg.WrapText = True
                .Rows.AutoFit()
                rg = CType(wsKommentare.Cells(2, 1), Range)
                rg.Value = "Kommentare zu Aufmaß Nr. " & GetAufmaßNummer().ToString()
                rg.Font.Size = 12
                rg.Font.Bold = True

                Dim dl As ExcelDruckLayout = New ExcelDruckLayout
                With dl
                    .Orientation = XlPageOrientation.xlPortrait
                    .LeftMargin = 0.6
                    .RightMargin = 0.6
                    .BottomMargin = 0.8
                    .TopMargin = 1
                    .HeaderMargin = 0.4
                    .FooterMargin = 0.4
                    ' FitToPagesWide 1 with FitToPagesTall 0 scales the page to one page in width
                    ' and lets the number of pages in height follow the content.
                    .TitleRows = New Integer() {1, 3}
                    .PrintArea = "$A:$C"
                    .Zoom = -1
                    .FitToPagesWide = 1
                    .FitToPagesTall = 0
                    .BlackAndWhite = False
                End With

                ' These helpers work on the active sheet, which is the comment sheet just added.
                SeitenEinrichter.AktiveSeiteEinrichtenPrintArea(CType(.Application, Excel.Application), dl)
                SeitenEinrichter.AktiveSeiteEinrichtenPrintTitles(CType(.Application, Excel.Application), dl)
                SeitenEinrichter.AktiveSeiteEinrichtenPageSetup(CType(.Application, Excel.Application), dl)
                ' The first sheet's page setup is copied onto the comment sheet. Any error here is
                ' ignored, so the layout set above still applies.
                Try ' PageSetup vom ersten Blatt übertragen
                    .PageSetup(Type.Missing) = CType(m_wb.Sheets(1), Worksheet).PageSetup(Type.Missing)
                Catch
                End Try
            End With
            m_wb.Protect()
        End If

        If l_FormelnDrucken Then
            ' Calculation is turned off while formula cells are turned into text, and it is
            ' switched back to automatic only after the formulas have been restored.
            GlobaleVariablen.g_ExcelApplication.Calculation = Excel.XlCalculation.xlCalculationManual
            For Each l_ws As Worksheet In m_wb.Sheets
                With l_ws
                    .Unprotect()

                    'Formeln finden und in das Zellgewicht schreiben
                    rngMenge = CType(.Range(m_layout.GetZellBereich(ZellArt.AufmaßMenge).GetRangeString()), Range).Cells
                    ' Count counts only numeric cells. A result of 0 converts to False, so a sheet
                    ' with no numbers in the quantity area is skipped.
                    If l_ws.Application.WorksheetFunction.Count(rngMenge) Then
                        Dim l_HasFormula As Object = rngMenge.HasFormula
                        ' HasFormula gives DBNull for a mix of formula and value cells and True if
                        ' all are formulas. Only in these cases can SpecialCells find formulas
                        ' without raising an error.
                        If IsDBNull(l_HasFormula) OrElse CBool(l_HasFormula) Then
                            l_rngDummy = rngMenge.SpecialCells(Excel.XlCellType.xlCellTypeFormulas)

                            For Each oZelle As Range In l_rngDummy
                                If CBool(oZelle.HasFormula) Then
                                    oZelle.NumberFormat = "@"
                                    ' The cell becomes text made of the result followed by the
                                    ' formula. For example, 12.5 with =2.5*5 becomes "12.5=2.5*5",
                                    ' and the restore step later finds the formula again by the
                                    ' first "=".
                                    oZelle.Value = oZelle.Value.ToString() & oZelle.Formula.ToString()
                                    l_rngDummy = oZelle.EntireRow
                                    ' Only the first height seen for a row is kept, so several
                                    ' formulas in one row still restore the height from before any
                                    ' AutoFit.
                                    If Not l_Zeilenhoehen.ContainsKey(.Name & "!" & oZelle.Row.ToString()) Then l_Zeilenhoehen(.Name & "!" & oZelle.Row.ToString()) = CType(l_rngDummy.RowHeight, Double)
                                    l_rngDummy.AutoFit()
                                End If
                            Next
                        End If
                    End If
                    .Protect()
                End With
            Next
        End If

        'Name von "Übertragstexte" muss wieder an das aktuelle Aufmaßformat angepasst werden
        If l_UebertraegeAusblenden Then
            For Each l_ws As Worksheet In m_wb.Sheets
                With l_ws
                    l_ws.Unprotect()
                    With l_ws
                        Dim ubrString As String = m_layout.GetRangeString(ZellArt.Übertrag)
                        If ubrString <> "" Then
                            ' Character 59 is ";", and the format ";;;" hides the value in every
                            ' number case. The row heights 0 and 1 below hide the carry-over rows
                            ' in the print.
                            l_ws.Range(ubrString).NumberFormat = Chr(59) & Chr(59) & Chr(59)
                            CType(l_ws.Rows(m_layout.GetZellBereich(ZellArt.LaufendeMengenSumme).StartZeile), Range).RowHeight = 0
                            CType(l_ws.Rows(m_layout.GetZellBereich(ZellArt.LVMenge).StartZeile), Range).RowHeight = 1
                        End If

                    End With
                    l_ws.Protect()
                End With
            Next
        End If

        ' Screen updating is turned on only while the preview is shown and turned off again
        ' afterwards.
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = True
        m_wb.Sheets.PrintPreview(False)
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating = False

        CType(m_wb.Sheets(l_ActivesheetName), Worksheet).Select()

        '=== Formate wieder zurückgeben, jetzt wieder als Vorausmaß formatieren und Kommentarworksheet löschen
        If Benutzereinstellungen.GetInstance().KommentareDrucken Then
            If wsKommentare IsNot Nothing Then
                m_wb.Unprotect()
                ' Alerts are switched off so that deleting the sheet does not ask for
                ' confirmation.
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = False
                wsKommentare.Delete()
                GlobaleVariablen.g_ExcelApplication.DisplayAlerts = True
                m_wb.Protect()
            End If
            For Each l_ws As Worksheet In m_wb.Sheets
                With l_ws
                    .Unprotect()
                    .Select()
                    For Each l_Shape As Excel.Shape In .Shapes
                        ' Only labels added above are deleted: they carry the prefix and sit on a
                        ' cell that has a comment.
                        If l_Shape.TopLeftCell.Comment IsNot Nothing AndAlso Left(l_Shape.Name, 6) = "KommNr" Then
                            l_Shape.Delete()
                        End If
                    Next
                    .Protect()
                End With
            Next
        End If

        If l_FormelnDrucken Then
            For Each l_ws As Worksheet In m_wb.Sheets

                With l_ws
                    .Unprotect()

                    'Formeln wieder berechnen und Formeln wieder einsetzen
                    rngMenge = CType(.Range(m_layout.GetZellBereich(ZellArt.AufmaßMenge).GetRangeString()), Range).Cells
                    ' CountA also counts the text cells made earlier, while Count would miss them.
                    If l_ws.Application.WorksheetFunction.CountA(rngMenge) Then
                        Try
                            ' SpecialCells raises an error when no constant cells exist. The sheet
                            ' is then protected again and skipped.
                            l_rngDummy = rngMenge.SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                        Catch ex As Exception
                            .Protect()
                            Continue For
                        End Try

                        For Each oZelle As Range In l_rngDummy
                            ' Every text-formatted constant that contains "=" is treated as a
                            ' converted formula cell.
                            If oZelle.NumberFormat.ToString() = "@" AndAlso oZelle.Value.ToString().IndexOf("=") >= 0 Then
                                oZelle.NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                                ' Everything from the first "=" onward is used as the formula, so
                                ' "12.5=2.5*5" gives =2.5*5 again.
                                oZelle.Formula = oZelle.Value.ToString().Substring(oZelle.Value().ToString().IndexOf("="))
                                ' Rows that got AutoFit get their saved height back. Rows not in
                                ' the dictionary are left as they are.
                                If l_Zeilenhoehen.TryGetValue(.Name & "!" & oZelle.Row.ToString(), l_NeueRowheigtht) Then oZelle.EntireRow.RowHeight = l_NeueRowheigtht
                            End If
                        Next
                    End If
                    .Protect()
                End With
            Next

            GlobaleVariablen.g_ExcelApplication.Calculation = Excel.XlCalculation.xlCalculationAutomatic
        End If

        If l_UebertraegeAusblenden Then
            For Each l_ws As Worksheet In m_wb.Sheets
                With l_ws
                    .Unprotect()
                    With l_ws
                        Dim ubrString As String = m_layout.GetRangeString(ZellArt.Übertrag)
                        If ubrString <> "" Then
                            ' The carry-over values get the quantity number format again, and
                            ' their rows are autofitted instead of being set back to a fixed
                            ' height.
                            l_ws.Range(ubrString).NumberFormat = Benutzereinstellungen.GetInstance().GetNachkommaMengenFormatString
                            '22.05.2008 eigene Zeile AutoFit einführen wg LVText
                            CType(l_ws.Rows(m_layout.GetZellBereich(ZellArt.LaufendeMengenSumme).StartZeile), Range).AutoFit()
                            CType(l_ws.Rows(m_layout.GetZellBereich(ZellArt.LVMenge).StartZeile), Range).AutoFit()
                        End If
                    End With
                    .Protect()
                End With
            Next
        End If
        ' Selecting the sheets during cleanup can change the active sheet again, so the original
        ' sheet is selected once more if needed.
        If CType(m_wb.ActiveSheet, Worksheet).Name <> l_ActivesheetName Then CType(m_wb.Sheets(l_ActivesheetName), Worksheet).Select()
    End Sub

#End Region

End Class
