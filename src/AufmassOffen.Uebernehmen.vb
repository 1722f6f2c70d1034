' Takes positions from the bill of quantities (LV) and room lists into the open measurement
' workbook, checks typed entries against that LV and room list, and fills the header fields on the
' first sheet. Position import finds the last occupied position cell across all sheets and appends
' after it. Room import lets the user pick sheets, then fills each one from its first free room
' cell, spilling onto a following, newly created or copied sheet when the layout area is full.
' Every writing entry point refuses when Abgeschlossen is set, and the workbook (m_wb) and layout
' (m_layout) are shared by all methods. A warning flag is passed along so that once NeuesBlatt or
' BlattAnStelleKopieren answers Speichern, later sheet creations run without a further warning.
Imports AufmassAddIn.AufmaßLayout
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports System.Runtime.CompilerServices

Partial Public Class AufmaßOffen
    Inherits Aufmaß

#Region "Variablen"
#End Region

#Region "Private"
#Region "Prüfen"
    ''' <summary>
    ''' Checks one position cell and, if its OZ is in the LV, copies that position's unit, short
    ''' text, unit price, total price and LV quantity into the cells the layout assigns to this
    ''' cell. Returns True for an empty or known OZ and False, with a red font and an entry in
    ''' i_fehlerliste, for a malformed or unknown OZ.
    ''' </summary>
    Private Function PrüfeEinzelnePosition(ByRef i_cell As Excel.Range, ByRef i_fehlerliste As List(Of String), ByRef i_formatter As OZFormatter, ByRef i_lv As LV) As Boolean
        Dim ergebnis As Boolean
        Dim Position As String = WorksheetFunktionen.GetCellValueAsString(i_cell)
        ' An empty cell counts as valid and is only reset to the black font of the default
        ' palette, which also clears an earlier red error mark.
        If Position = "" Then
            i_cell.Font.ColorIndex = 1
            ergebnis = True
        Else
            Dim PosGAEB As String
            Try
                ' The lookup in the LV uses the GAEB form of the OZ, so the typed text is
                ' converted first; text the formatter cannot parse ends the check here with an
                ' error.
                PosGAEB = i_formatter.Formatted2GAEB(Position, False)
            Catch ex As OZFormatter.InvalidFormatException
                i_cell.Font.ColorIndex = 3
                i_fehlerliste.Add("Blatt " + CType(i_cell.Parent, Excel.Worksheet).Name + ", Zeile " + CStr(i_cell.Row) + ", Spalte " + CStr(i_cell.Column) + ": " + Nachrichtensteuerung.FehlertextFalschesOZFormat(Position, i_formatter))
                Return False
            End Try
            If i_lv.EnthältOZGAEB(PosGAEB) Then
                i_cell.Font.ColorIndex = 1

                ' The position data is fetched by the formatted OZ, so the same formatter must be
                ' passed that produced the valid GAEB form above.
                Dim PositionsDaten As LVPosition = i_lv.GetPositionOZFormatiert(Position, i_formatter)
                Dim blatt As Excel.Worksheet = i_cell.Parent
                Dim zelle() As Integer

                'Einheit in die zugehörige Zelle
                zelle = m_layout.GetZelleFürKeyZellArt(ZellArt.LVEinheit, i_cell, ZellArt.LVPosition)
                ' GetZelleFürKeyZellArt returns a row and column pair; a value of 0 or below in
                ' either means the layout has no such field for this cell, and the field is
                ' skipped.
                If zelle(0) > 0 AndAlso zelle(1) > 0 Then
                    ' A value is written only when it differs from what is already shown, so
                    ' re-checking an unchanged position leaves the sheet untouched.
                    If WorksheetFunktionen.GetCellValueAsString(blatt, zelle(0), zelle(1)) <> PositionsDaten.Einheit Then
                        DirectCast(blatt.Cells(zelle(0), zelle(1)), Excel.Range).Value = PositionsDaten.Einheit
                    End If
                End If

                'Kurztext in die zugehörige Zelle
                zelle = m_layout.GetZelleFürKeyZellArt(ZellArt.LVKurzbeschreibung, i_cell, ZellArt.LVPosition)
                If zelle(0) > 0 AndAlso zelle(1) > 0 Then
                    If WorksheetFunktionen.GetCellValueAsString(blatt, zelle(0), zelle(1)) <> PositionsDaten.KurzText Then
                        DirectCast(blatt.Cells(zelle(0), zelle(1)), Excel.Range).Value = PositionsDaten.KurzText
                    End If
                End If

                'Einzelpreis in die zugehörige Zelle
                zelle = m_layout.GetZelleFürKeyZellArt(ZellArt.LVEinzelpreis, i_cell, ZellArt.LVPosition)
                If zelle(0) > 0 AndAlso zelle(1) > 0 Then
                    ' Prices and quantities are compared as numbers, so a cell showing the same
                    ' amount in another text form is not rewritten.
                    If WorksheetFunktionen.GetCellValueAsDouble(blatt, zelle(0), zelle(1)) <> PositionsDaten.Einzelpreis Then
                        DirectCast(blatt.Cells(zelle(0), zelle(1)), Excel.Range).Value = PositionsDaten.Einzelpreis
                    End If
                End If
                'Gesamtpreis in die zugehörige Zelle
                zelle = m_layout.GetZelleFürKeyZellArt(ZellArt.LVGesamtpreis, i_cell, ZellArt.LVPosition)
                If zelle(0) > 0 AndAlso zelle(1) > 0 Then
                    If WorksheetFunktionen.GetCellValueAsDouble(blatt, zelle(0), zelle(1)) <> PositionsDaten.Gesamtpreis Then
                        DirectCast(blatt.Cells(zelle(0), zelle(1)), Excel.Range).Value = PositionsDaten.Gesamtpreis
                    End If
                End If
                'Mengen in die zugehörige Zelle
                zelle = m_layout.GetZelleFürKeyZellArt(ZellArt.LVMenge, i_cell, ZellArt.LVPosition)
                If zelle(0) > 0 AndAlso zelle(1) > 0 Then
                    If WorksheetFunktionen.GetCellValueAsDouble(blatt, zelle(0), zelle(1)) <> PositionsDaten.MengeLV Then
                        DirectCast(blatt.Cells(zelle(0), zelle(1)), Excel.Range).Value = PositionsDaten.MengeLV
                    End If
                End If
                ergebnis = True
            Else
                ' The OZ is well formed but not part of the LV, so the cell is marked red (colour
                ' index 3) and reported with sheet, row and column.
                i_cell.Font.ColorIndex = 3
                i_fehlerliste.Add("Blatt " + CType(i_cell.Parent, Excel.Worksheet).Name + ", Zeile " + CStr(i_cell.Row) + ", Spalte " + CStr(i_cell.Column) + ": " + Nachrichtensteuerung.FehlertextOZNichtInLV(Position))
                ergebnis = False
            End If
        End If
        Return ergebnis
    End Function

    ''' <summary>
    '''  Überprüft die Raumnummern beim Wechsel in einer Zelle
    ''' </summary>
    ''' <param name="i_cell">die Zelle, die geprüft werden soll</param>
    ''' <param name="i_fehlerliste">Liste der Fehler als Referenz, um neue Fehler der Liste hinzuzufügen</param>
    ''' <param name="i_rl">Raumliste gegen die geprüft wird</param>
    ''' <returns>liefert "true" zurück, falls kein Fehler vorliegt bzw. "false", falls die Raumnummer nicht in der Raumliste enthalten ist</returns>
    Private Function PrüfeEinzelneRäume(ByRef i_cell As Excel.Range, ByVal i_fehlerliste As List(Of String), ByVal i_rl As RL) As Boolean
        ' Unlike the position check, the error list and room list are passed ByVal; new errors
        ' still reach the caller because the list object itself is shared.
        Dim ergebnis As Boolean

        Dim Raum As String = WorksheetFunktionen.GetCellValueAsString(i_cell)
        If Raum = "" Then
            i_cell.Font.ColorIndex = 1
            ergebnis = True
        ElseIf i_rl.EnthältRaum(Raum) OrElse i_rl.AnzahlRäume() = 0 Then
            i_cell.Font.ColorIndex = 1
            ergebnis = True
        Else
            i_cell.Font.ColorIndex = 3
            i_fehlerliste.Add("Blatt " + CType(i_cell.Parent, Excel.Worksheet).Name + ", Zeile " + CStr(i_cell.Row) + ", Spalte " + CStr(i_cell.Column) + ": Die Raumnummer " + Raum + " ist unzulässig, da sie nicht in der Raumliste enthalten ist!")
            ergebnis = False
        End If
        Return ergebnis
    End Function

#End Region


    ''' <summary>
    ''' Writes project name, the two building project lines and the two contractor lines into the
    ''' first sheet, lifting and restoring its sheet protection around the writes.
    ''' </summary>
    Public Sub SetzeWerteProjektNameANBV(i_projektName As String, i_AN1 As String, i_AN2 As String, i_BV1 As String, i_BV2 As String)
        Dim blatt As Excel.Worksheet = m_wb.Sheets(1)
        blatt.Unprotect()

        'Projektname
        Try
            ' Each field is wrapped in its own Try with an empty Catch, so a field the layout
            ' lacks or a failed write skips only that field and the rest are still written.
            blatt.Range(m_layout.GetZellBereich(ZellArt.ProjektName).GetRangeString).Value = i_projektName
        Catch
        End Try
        'Bauvorhaben 1
        Try
            blatt.Range(m_layout.GetZellBereich(ZellArt.Bauvorhaben1).GetRangeString).Value = i_BV1
        Catch
        End Try
        'Bauvorhaben 2
        Try
            blatt.Range(m_layout.GetZellBereich(ZellArt.Bauvorhaben2).GetRangeString).Value = i_BV2
        Catch
        End Try
        'Auftragnehmer1

        Try
            blatt.Range(m_layout.GetZellBereich(ZellArt.Auftragnehmer1).GetRangeString).Value = i_AN1
        Catch
        End Try

        'Auftragnehmer2
        Try
            blatt.Range(m_layout.GetZellBereich(ZellArt.Auftragnehmer2).GetRangeString).Value = i_AN2
        Catch
        End Try


        ' Protection is set again without a password, matching the Unprotect call above.
        blatt.Protect()
        blatt = Nothing
    End Sub

    ''' <summary>
    ''' Returns in its ByRef arguments the sheet, row and column of the last filled position cell,
    ''' searching from the last sheet backwards and within a sheet from the end of the position area
    ''' towards its start.
    ''' </summary>
    Private Sub FindeLetzteBelegtePositionszelle(ByRef i_blatt As Integer, ByRef i_zeile As Integer, ByRef i_spalte As Integer)
        Dim gefunden As Boolean = False
        Dim pBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(ZellArt.LVPosition)
        ' The ByRef sheet index is the loop variable itself, so it keeps its value on exit; if no
        ' sheet holds a position, the loop runs out and leaves it at 0.
        For i_blatt = m_wb.Sheets.Count To 1 Step -1
            ' Positions either run across columns in one fixed row or down rows in one fixed
            ' column; only that row or column is scanned.
            If m_layout.PositionenInSpalten Then
                i_zeile = pBereich.StartZeile
                ' When nothing is found on a sheet, the counter ends one column before
                ' StartSpalte, so adding one afterwards points at the first position column.
                For i_spalte = pBereich.EndSpalte To pBereich.StartSpalte Step -1
                    Dim Zelle As Excel.Range = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(i_zeile, i_spalte)
                    If WorksheetFunktionen.GetCellValueAsString(Zelle) <> "" Then
                        gefunden = True
                        Exit For
                    End If
                Next
            Else
                i_spalte = pBereich.StartSpalte
                ' Same as above along rows: with an empty area the row ends at StartZeile minus 1.
                For i_zeile = pBereich.EndZeile To pBereich.StartZeile Step -1
                    Dim Zelle As Excel.Range = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(i_zeile, i_spalte)
                    If WorksheetFunktionen.GetCellValueAsString(Zelle) <> "" Then
                        gefunden = True
                        Exit For
                    End If
                Next
            End If
            If gefunden Then Exit For
        Next
    End Sub


#End Region

#Region "Public"
#Region "LVPositionen"
    ''' <summary>
    ''' Appends the given positions after the last filled position cell, moving to the next sheet or
    ''' creating one whenever the position area overflows. Returns True on completion and False when
    ''' the measurement is locked or sheet creation was stopped.
    ''' </summary>
    Public Function LVPositionenÜbernehmen(ByVal i_posListe As List(Of LVPosition), Optional ByVal i_neuesBlatt As Boolean = False) As Boolean
        Dim letzteZeile, letzteSpalte, blattNummer As Integer


        ' Exit Function leaves the Boolean at its default False.
        If Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Function
        End If


        Dim posBereichLV As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(ZellArt.LVPosition)

        'Letzte beschriebene Zelle in einer LV-Kolonne suchen,
        FindeLetzteBelegtePositionszelle(blattNummer, letzteZeile, letzteSpalte)
        ' Example with positions in rows from row 10 to 40: if row 25 is the last filled one,
        ' writing starts at row 26; with no position anywhere the search yields sheet 0 and row 9,
        ' which becomes sheet 1, row 10.
        If Not i_neuesBlatt Then
            If blattNummer = 0 Then blattNummer = 1 'kein Eintrag gefunden, wenn Blattnummer=0
            If m_layout.PositionenInSpalten Then
                letzteSpalte += 1
            Else
                letzteZeile += 1
            End If
        Else
            ' Setting both coordinates past the area forces the overflow branch for the first
            ' position, which moves on to the following sheet; when no sheet holds a position yet,
            ' that step lands on sheet 1.
            letzteZeile = posBereichLV.EndZeile + 1
            letzteSpalte = posBereichLV.EndSpalte + 1
        End If

        ' Starts True so the first sheet creation may warn; it is cleared once NeuesBlatt reports
        ' Speichern.
        Dim warnung As Boolean = True

        For Each LVPos As LVPosition In i_posListe
            Dim xresult As KopierResultat

            ' Overflow is checked before each write, so a full area sends the next position to the
            ' start of the following sheet.
            If letzteZeile > posBereichLV.EndZeile OrElse letzteSpalte > posBereichLV.EndSpalte Then
                letzteZeile = posBereichLV.StartZeile
                letzteSpalte = posBereichLV.StartSpalte
                blattNummer += 1
                ' A new sheet is created only past the last sheet; otherwise the existing next
                ' sheet is filled from its start.
                If blattNummer > m_wb.Sheets.Count Then
                    'Neues Blatt anlegen
                    xresult = NeuesBlatt(warnung, True)
                    ' Stopp ends the import with False; positions already written stay in the
                    ' workbook and DIRTYFLAG is not set.
                    If xresult = KopierResultat.Stopp Then
                        Exit Function
                    ElseIf xresult = KopierResultat.Speichern Then
                        warnung = False
                    End If

                End If
            End If

            'Position setzen
            Dim blatt As Excel.Worksheet = m_wb.Sheets(blattNummer)
            Dim zelle As Excel.Range = DirectCast(m_wb.Sheets(blattNummer), Excel.Worksheet).Cells(letzteZeile, letzteSpalte)
            ' After filling, the cursor moves one column or one row along the position direction.
            FülleLVPositionsfelder(blatt, zelle, LVPos)
            If m_layout.PositionenInSpalten Then
                letzteSpalte += 1
            Else
                letzteZeile += 1
            End If
        Next
        ' Activates the workbook and selects the sheet that received the last position.
        m_wb.Activate()
        DirectCast(m_wb.Sheets(blattNummer), Excel.Worksheet).Select()
        DIRTYFLAG = True
        Return True
    End Function
#End Region

#Region "Räume"
    ''' <summary>
    ''' Asks the user which sheets should receive the rooms, takes them over, renumbers the sheets
    ''' and recomputes the subtotals. Nothing happens if the measurement is locked or the dialog is
    ''' cancelled.
    ''' </summary>
    Public Sub RäumeÜbernehmen(ByRef i_raumListe As List(Of Raum), ByRef i_formatter As OZFormatter)

        If Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        Dim Blaetterliste As New List(Of String)
        For Each Blatt As Excel.Worksheet In m_wb.Sheets
            Blaetterliste.Add(Blatt.Name)
        Next

        ' The dialog gets the sheet names in workbook order, and its BlattListe holds indices that
        ' are one less than the sheet numbers, as the +1 below shows.
        Dim frmÜbernahme As New frmRäumeÜbernehmen(Blaetterliste)


        If Not frmÜbernahme.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
            g_ExcelApplication.BildschirmRefresh()

            Dim Blätter As List(Of Integer) = frmÜbernahme.BlattListe


            m_logger.AktualisiereBerechnungsStatus("Räume werden übernommen")

            ' The warning flag starts True for this run, and the duplicate choice from the dialog
            ' decides whether full sheets are continued on copies.
            RäumeInBlätterÜbernehmen(i_raumListe, i_formatter, Blätter, frmÜbernahme.PositionenDuplizieren, True)
            ' Renumbering runs after the import because copies or new sheets may have been added.
            BlaetterNummerieren(GetStartBlattAusWorkbook())

            m_wb.Activate()
            Zwischensumme(i_formatter, False)
            ' Selects the first chosen sheet, converting its index to a sheet number with +1.
            DirectCast(m_wb.Sheets(Blätter.Item(0) + 1), Excel.Worksheet).Select()
        End If

    End Sub

    ''' <summary>
    ''' Fills the rooms into each chosen sheet, working from the last chosen index to the first and
    ''' stopping all remaining sheets when a sheet creation answers Stopp.
    ''' </summary>
    Public Sub RäumeInBlätterÜbernehmen(ByRef i_raumliste As List(Of Raum), ByRef i_formatter As OZFormatter, ByRef p_blätter As List(Of Integer), ByVal i_duplizieren As Boolean, i_warnung As Boolean)
        Dim xresult As KopierResultat


        If Abgeschlossen Then
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If


        ' The descending order means sheets added behind a later sheet cannot move the numbers of
        ' sheets still waiting, provided copies are placed directly behind their source.
        For i As Integer = p_blätter.Count - 1 To 0 Step -1
            ' Shows a rising counter although the loop runs backwards: with 3 sheets, i = 2 gives
            ' "1 von 3" and i = 0 gives "3 von 3".
            m_logger.AktualisiereBerechnungsStatus("Räume werden übernommen in Blatt " + (p_blätter.Count - i).ToString + " von " + p_blätter.Count.ToString)
            xresult = RäumeInBlattÜbernehmen(i_raumliste, i_formatter, p_blätter.Item(i) + 1, i_duplizieren, i_warnung)
            If xresult = KopierResultat.Stopp Then
                Exit For
            ElseIf xresult = KopierResultat.Speichern Then
                ' i_warnung is ByVal here but passed ByRef below, so a Speichern answer on any
                ' sheet also silences later sheets of this run.
                i_warnung = False
            End If

        Next
    End Sub


    ''' <summary>
    '''  Findet die erste freie Zelle in einem Bereich mit übergebenem Blatt und Basiszeile-/spalte
    ''' </summary>
    ''' <param name="i_bereich">der Zellbereich, der durchsucht werden soll</param>
    ''' <param name="i_blatt">das Blatt, in dem durchsucht werden soll</param>
    ''' <param name="i_zeile">liefert die erste gefundene freie Zeile zurück</param>
    ''' <param name="i_spalte">liefert die erste gefundene freie Spalte zurück</param>
    ''' <param name="i_mengenErlaubt">gibt an, ob eine leere Zelle auch dann als frei gilt, wenn in ihrer Spalte bzw. Zeile Mengen stehen</param>
    Private Sub FindeErsteFreieBereichsZelleInBlatt(ByRef i_bereich As AufmaßLayout.Zellbereich, ByRef i_blatt As Integer, ByRef i_zeile As Integer, ByRef i_spalte As Integer, ByRef i_mengenErlaubt As Boolean)
        ' Returns the first empty cell of the area in i_zeile and i_spalte. If none qualifies, the
        ' scan counter ends one past the area (EndSpalte + 1 or EndZeile + 1), which callers use
        ' as their overflow test.
        Dim MengenBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(ZellArt.AufmaßMenge)
        Dim frei As Boolean = False

        'Einzelnes Feld
        If i_bereich.StartZeile = i_bereich.EndZeile Then
            ' A one-row area is scanned left to right along that row; any taller area is scanned
            ' top to bottom in its first column only.
            i_zeile = i_bereich.StartZeile
            For i_spalte = i_bereich.StartSpalte To i_bereich.EndSpalte
                Dim Zelle As Excel.Range = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(i_zeile, i_spalte)

                If WorksheetFunktionen.GetCellValueAsString(Zelle) = "" Then
                    ' Without i_mengenErlaubt, an empty cell still counts as taken when its column
                    ' already holds a quantity entry in the quantity area.
                    If i_mengenErlaubt Then
                        Exit Sub
                    Else
                        'Check ob in der selben Spalte eine von der Basis abweichende Menge steht
                        For z As Integer = MengenBereich.StartZeile To MengenBereich.EndZeile
                            Zelle = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(z, i_spalte)
                            ' frei is set when a quantity is found, which lets the scan go on to
                            ' the next column; it is reset before the next candidate.
                            If WorksheetFunktionen.GetCellValueAsString(Zelle) <> "" Then frei = True
                        Next
                        If Not frei Then Exit Sub
                        frei = False
                    End If
                End If
            Next
        Else 'Mehrere Zeilen
            i_spalte = i_bereich.StartSpalte
            For i_zeile = i_bereich.StartZeile To i_bereich.EndZeile
                Dim Zelle As Excel.Range = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(i_zeile, i_spalte)
                If WorksheetFunktionen.GetCellValueAsString(Zelle) = "" Then
                    If i_mengenErlaubt Then
                        Exit Sub
                    Else
                        'Check ob in der selben Zeile eine von der Basis abweichende Menge steht
                        For s As Integer = MengenBereich.StartSpalte To MengenBereich.EndSpalte
                            Zelle = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(i_zeile, s)
                            ' Same quantity test along the row for the multi-row case.
                            If WorksheetFunktionen.GetCellValueAsString(Zelle) <> "" Then frei = True
                        Next
                        If Not frei Then Exit Sub
                        frei = False
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the rooms into one sheet starting at its first free room cell and continues on later
    ''' sheets when the room area fills up. Returns the last KopierResultat from a sheet creation or
    ''' copy, or the enum's default value if none took place.
    ''' </summary>
    Private Function RäumeInBlattÜbernehmen(ByRef i_raumListe As List(Of Raum), ByRef i_formatter As OZFormatter, ByVal i_blatt As Integer, ByVal i_duplizierePositionen As Boolean, ByRef i_warnung As Boolean) As KopierResultat
        Dim RaumBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(ZellArt.RaumNummer)
        Dim xresult As KopierResultat
        Dim letzteZeile, letzteSpalte As Integer
        ' Passing True means any empty room cell is accepted even if quantities are already
        ' entered beside it.
        FindeErsteFreieBereichsZelleInBlatt(RaumBereich, i_blatt, letzteZeile, letzteSpalte, True)

        ' A full room area on the chosen sheet moves the start to the following sheet; i_blatt is
        ' ByVal, so the caller's sheet index is unaffected.
        If letzteZeile > RaumBereich.EndZeile OrElse letzteSpalte > RaumBereich.EndSpalte Then
            letzteZeile = RaumBereich.StartZeile
            letzteSpalte = RaumBereich.StartSpalte
            i_blatt += 1
            If i_blatt > m_wb.Sheets.Count Then
                'Neues Blatt anlegen
                xresult = NeuesBlatt(i_warnung, True)
                If xresult = KopierResultat.Stopp Then
                    Return xresult
                ElseIf xresult = KopierResultat.Speichern Then
                    i_warnung = False
                End If

            End If
        End If


        For Each Raum As Raum In i_raumListe
            ' Occupied cells are skipped before each room is placed, so rooms already on the sheet
            ' are kept and filled around.
            While WorksheetFunktionen.GetCellValueAsString(DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet), letzteZeile, letzteSpalte) <> ""
                ' Rooms run across the other axis from positions: along columns when positions are
                ' in rows, along rows when positions are in columns.
                If Not m_layout.PositionenInSpalten Then
                    letzteSpalte += 1
                Else
                    letzteZeile += 1
                End If
                If letzteZeile > RaumBereich.EndZeile OrElse letzteSpalte > RaumBereich.EndSpalte Then
                    letzteZeile = RaumBereich.StartZeile
                    letzteSpalte = RaumBereich.StartSpalte
                    i_blatt += 1
                    Dim Name As String

                    ' With duplication, a full sheet is continued on a copy of the previous sheet,
                    ' so the same positions appear again for the next rooms; this happens even
                    ' when a following sheet already exists.
                    If i_duplizierePositionen Then
                        xresult = BlattAnStelleKopieren(i_blatt - 1, i_blatt, i_formatter, i_warnung, False)
                        If xresult = KopierResultat.Stopp Then
                            Return xresult
                        ElseIf xresult = KopierResultat.Speichern Then
                            i_warnung = False
                        End If
                        'Raumdaten löschen
                        Name = m_layout.GetRangeString(ZellArt.RaumNummer)
                        ' The copy keeps its positions but loses room numbers, room names and
                        ' quantities, so the While loop finds its room cells empty; an empty range
                        ' string means the layout lacks that area and the clearing is skipped.
                        If Not Name = "" Then
                            DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Range(Name).ClearContents()
                        End If
                        Name = m_layout.GetRangeString(ZellArt.RaumBezeichnung)
                        If Not Name = "" Then
                            DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Range(Name).ClearContents()
                        End If
                        Name = m_layout.GetRangeString(ZellArt.AufmaßMenge)
                        If Not Name = "" Then
                            DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Range(Name).ClearContents()
                        End If
                    ElseIf i_blatt > m_wb.Sheets.Count Then
                        'Neues Blatt anlegen
                        xresult = NeuesBlatt(i_warnung, True)
                        If xresult = KopierResultat.Stopp Then
                            Return xresult
                        ElseIf xresult = KopierResultat.Speichern Then
                            i_warnung = False
                        End If
                    End If
                End If
            End While
            Dim blatt As Excel.Worksheet = m_wb.Sheets(i_blatt)
            Dim zelle As Excel.Range = DirectCast(m_wb.Sheets(i_blatt), Excel.Worksheet).Cells(letzteZeile, letzteSpalte)
            ' The room is written at the first empty cell found, after which the next room's While
            ' loop moves past it.
            FülleRaumfelder(blatt, zelle, Raum)
        Next
        Return xresult
    End Function
#End Region
#End Region
End Class
