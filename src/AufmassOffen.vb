Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class AufmaßOffen
    Inherits Aufmaß

#Region "Membervariablen"
    'Zugriff auf Workbook

#End Region

#Region "Properties"

#End Region

#Region "Public Functions"

    Public Sub BlattLoeschen()

        ' The lock is checked before anything else, so a locked measurement sheet never reaches
        ' the unprotect and delete steps.
        If BlätterGesperrt Then
            m_logger.SendeNutzerNachricht("Das Löschen von Blättern ist blockiert, da dieses oder ein neueres Aufmaß gesperrt sind.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        Dim sheet As Excel.Worksheet

        'Einen Aufmaß muss mindestens 1 Blatt angelegt sein
        If Me.GetBlattZahl() = 1 Then
            m_logger.SendeNutzerNachricht("Das Blatt kann nicht gelöscht werden. Es muss mindestens ein Blatt in der Arbeitsmappe vorhanden sein!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Exit Sub
        End If


        Dim intStartBlattNr As Integer
        'Blatt soll gelöscht werden
        Try
            ' The number of the first sheet is read before deletion, because renumbering restarts
            ' from it. A non-numeric name aborts the deletion with an exception.
            intStartBlattNr = CInt((CType(m_wb.Sheets(1), Excel.Worksheet)).Name)
        Catch
            m_logger.SendeDebugNachricht("Blatt löschen", "StartBlatt konnte nicht ermittelt werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Throw New Exception("Blatt löschen: Das Startblatt konnte nicht ermittelt werden.")
        End Try

        'deprecated, kann nur gelöscht werden, nachdem auf das erste geklickt wurde
        sheet = m_wb.ActiveSheet

        'Kleiner Test, ob wirklich das erste Blatt nicht gelöscht wird. 
        '(Es führte bei automatischen Versuchen, das erste Blatt zu löschen, zu Abstürzen.)
        If sheet.Name = (CType(m_wb.Sheets(1), Excel.Worksheet)).Name Then
            m_logger.SendeNutzerNachricht("Das erste Blatt eines Aufmaßes kann nicht gelöscht werden!", Nachrichtensteuerung.NachrichtenStil.Hinweis)
            Exit Sub
        End If

        ' Deleting a sheet needs the workbook structure unprotected. Protection is restored right
        ' after the deletion.
        m_wb.Unprotect()
        sheet.Delete()
        m_wb.Protect()
        ' Neu: Alten Pointer freigeben, damit Excel später bei Workbook.close nicht abstürzt.
        sheet = Nothing

        ' After the deletion the remaining sheets are renumbered consecutively from the first
        ' sheet's number, closing the gap.
        Me.BlaetterNummerieren(intStartBlattNr)

        ' Flag setzen, das anzeigt, dass Zell-Referenzen angepasst werden müssen
        Me.BLATTFLAG = True
        Me.DIRTYFLAG = True

    End Sub

    ''' <summary>
    ''' Funktion, welche alle Datensätze von Menge und Ordnungzahl aller Blätter liest
    ''' </summary>
    ''' <param name="i_datensammlung">Datensammlung in welche die gelesenen Positionen gespeichert werden sollen.</param>
    ''' <param name="i_formatter">Ordnungszahl Formatter, der die Ordnungszahlformate im Aufmaß verarbeitet.</param>
    ''' <remarks>Filter-Variablen
    ''' Ist ein Filter leer, werden alle Positionen übernommen. Ist ein Filter gefüllt, werden nur die im Filter enthaltenen übernommen.
    ''' <paramref name="i_filterPositionen"></paramref>
    ''' <paramref name="i_filterRäume"></paramref>
    ''' Art der Verknüpfung der Filter:
    ''' False: alle Positionen und alle Räume, die in den Filterlisten aufgeführt werden
    ''' True: alle Positionen und nur die innerhalb der oben aufgeführten Räume. 
    '''     Ist kein Raum vorhanden/der Raum nicht in der Raumliste, wird die Position versucht in den Filterlisten nachzuschlagen</remarks>
    Public Sub DatenSammeln(ByRef i_datensammlung As Datensammlung, ByRef i_formatter As OZFormatter, ByRef i_fehlerliste As List(Of String), ByRef i_filterPositionen As SortedSet(Of String), ByRef i_filterRäume As SortedSet(Of String), ByVal i_filterAND As Boolean, ByVal i_nullen As Boolean, Optional ByVal i_formeln As Boolean = False, Optional i_kommentar As Boolean = False)

        Dim strKommentarMenge As String = ""
        Dim intAufmaßNr As Integer = Me.GetAufmaßNummer()
        Dim zielZellen() As Integer
        Dim kurztext() As Integer
        Dim einheit() As Integer
        Dim raumNr() As Integer
        Dim raumBez() As Integer
        Dim raumBem() As Integer
        Dim intBlatt As Integer
        Dim lvExcel As String = ""
        Dim lvFormat As String = ""
        Dim kurztextExcel As String = ""
        Dim einheitExcel As String = ""
        Dim raumNrExcel As String = ""
        Dim raumBezExcel As String = ""
        Dim raumBemExcel As String = ""

        Dim matches As Dictionary(Of System.Type, Attribut)

        'Anlage der Attribut-Objekte
        'Attribute für die ganze Tabelle oder Arbeitsmappe müssen hier vor der Schleife angelegt werden!
        Dim AttAufmaßNummer As New AttributAufmaßNummer(intAufmaßNr)
        ' These workbook-wide attributes are built once, and the same instances are shared by
        ' every position collected below.
        Dim AttAufmaßNummerSchlüssel As New AttributAufmaßNummerSchlüssel(intAufmaßNr)
        For Each sheet As Excel.Worksheet In m_wb.Sheets
            'GUI aktualisieren
            m_logger.AktualisiereBerechnungsStatus("Daten aus Aufmaß " & intAufmaßNr.ToString() & ", Blatt " & sheet.Name & " lesen")

            'Unprotect muss innerhalb oder außerhalb der Schleife?
            Dim xlSheet As Excel.Worksheet = sheet
            ' Sheets are unprotected while their cells are read and are protected again after the
            ' loop over their cells.
            xlSheet.Unprotect()

            'Ermittle alle Zellen mit Wert ungleich 0 (ohne SummenZellen)
            Dim rangeMengeConst As Excel.Range
            Dim rangeMengeForm As Excel.Range
            Dim rangeMengeConstForm As Excel.Range
            ' Da es darum geht, die Hintergrundfarbe zu entfernen, müssen hier beide getestet werden, um die Drag&Drop-Anordnung richtig zu handeln.
            With sheet.Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.AufmaßMenge))
                ' Count only counts numeric cells. A sheet whose quantity column holds no numbers
                ' is skipped before SpecialCells is called, because SpecialCells throws when
                ' nothing matches.
                If m_wb.Application.WorksheetFunction.Count(.Cells) > 0 Then
                    Try
                        'In den Cells, in die ganze Zeilen eingefügt wurden, steht nach dem Drag&Drop 
                        'tatsächlich eine Konstante. (Bei Excel 2010)
                        rangeMengeConst = .SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                    Catch
                        rangeMengeConst = Nothing
                    End Try
                    ' Excel returns DBNull for HasFormula when the range mixes formula and
                    ' constant cells, and True when every cell has a formula. In both cases the
                    ' formula cells are fetched, because SpecialCells would throw if there were
                    ' none.
                    If IsDBNull(.HasFormula) = True OrElse .HasFormula Then
                        rangeMengeForm = .SpecialCells(Excel.XlCellType.xlCellTypeFormulas)
                    Else
                        rangeMengeForm = Nothing
                    End If
                    If rangeMengeConst Is Nothing AndAlso rangeMengeForm Is Nothing Then
                        xlSheet.Protect()
                        Continue For
                    End If

                    If rangeMengeConst Is Nothing Then
                        rangeMengeConstForm = rangeMengeForm
                    ElseIf rangeMengeForm Is Nothing Then
                        rangeMengeConstForm = rangeMengeConst
                    Else

                        ' Constant and formula cells do not overlap, so the union visits each
                        ' quantity cell exactly once.
                        rangeMengeConstForm = m_wb.Application.Union(rangeMengeConst, rangeMengeForm)
                    End If
                Else
                    xlSheet.Protect()
                    Continue For
                End If
            End With
            Try
                ' Sheet names are expected to be numbers. A non-numeric name is logged, and its
                ' positions are still collected under sheet number 0.
                intBlatt = CInt(sheet.Name)
            Catch
                intBlatt = 0
                m_logger.SendeDebugNachricht("Aufmaß Sammle Daten", "Blattnummer nicht lesbar", Nachrichtensteuerung.NachrichtenStil.Fehler)
            End Try
            Dim AttBlattNummer = New AttributBlattNummer(intBlatt)
            Dim AttBlattNummerSchlüssel = New AttributBlattNummerSchlüssel(intBlatt)
            For Each menge As Excel.Range In rangeMengeConstForm
                strKommentarMenge = ""
                Dim valMenge As Double = WorksheetFunktionen.GetCellValueAsDouble(menge)


                If i_kommentar Then
                    strKommentarMenge = WorksheetFunktionen.GetCellCommentAsString(menge).Trim(vbLf).Trim
                End If

                ' Zero quantities yield no position, but the comment of a zero cell is still read
                ' above.
                If valMenge <> 0 Then
                    ' The dictionary is keyed by attribute type, so each attribute type may appear
                    ' only once per position. A second Add of the same type would throw.
                    matches = New Dictionary(Of Type, Attribut)
                    If i_formeln AndAlso menge.HasFormula() Then
                        Dim tmpForm As String = WorksheetFunktionen.GetCellFormulaAsString(menge)
                        ' An empty result means the formula could not be converted. The position
                        ' is still collected with its value, and only the formula attribute is
                        ' left out.
                        If tmpForm = "" Then
                            i_fehlerliste.Add("Aufmaß " & Me.GetAufmaßNummer().ToString & ", Blatt " & intBlatt.ToString & ", Zelle " & menge.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1).Replace("$", "") & ": Die Formel " & menge.Formula.ToString & " hat kein gültiges Format. Es wurde nur das Ergebnis übernommen.")
                        Else
                            Dim attForm As New AttributFormelAufmaß(tmpForm)
                            matches.Add(attForm.GetType(), attForm)
                        End If
                    End If
                    matches.Add(AttAufmaßNummer.GetType(), AttAufmaßNummer)
                    matches.Add(AttAufmaßNummerSchlüssel.GetType(), AttAufmaßNummerSchlüssel)
                    matches.Add(AttBlattNummer.GetType(), AttBlattNummer)
                    matches.Add(AttBlattNummerSchlüssel.GetType(), AttBlattNummerSchlüssel)

                    Dim attMenge As New AttributMengeAufmaß(valMenge)
                    matches.Add(attMenge.GetType(), attMenge)

                    '####Ordnungszahl####'
                    zielZellen = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.LVPosition)

                    ' A first index of 0 or less means the layout has no item number cell for this
                    ' quantity. The item number and the position filter are then skipped entirely.
                    If zielZellen(0) > 0 Then
                        'Keine Ordnungszahl angegeben, weiter zur nächsten Position
                        If WorksheetFunktionen.GetCellValueAsString(sheet, zielZellen(0), zielZellen(1)) = "" Then
                            i_fehlerliste.Add("Aufmaß " & Me.GetAufmaßNummer().ToString & ", Blatt " & intBlatt.ToString & ", Zelle " & menge.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1).Replace("$", "") & ": Die Menge ist keiner Position zugeordnet.")
                            'Menge ohne LV-Zuordnung
                            Continue For
                        End If
                        If i_kommentar Then
                            ' The item number comment goes in front of the quantity comment. A
                            ' room comment is later put in front of both, giving the order room,
                            ' item, quantity.
                            strKommentarMenge = WorksheetFunktionen.GetCellCommentAsString(sheet, zielZellen(0), zielZellen(1)) & vbLf & strKommentarMenge.Trim(vbLf)
                        End If

                        Try
                            ' The round trip through the GAEB form puts the item number into the
                            ' formatter's standard notation, so it can be compared against the
                            ' position filter entries.
                            lvFormat = i_formatter.GAEB2Formatted(i_formatter.Formatted2GAEB(WorksheetFunktionen.GetCellValueAsString(sheet, zielZellen(0), zielZellen(1))))
                        Catch ex As OZFormatter.InvalidFormatException
                            i_fehlerliste.Add("Aufmaß " & Me.GetAufmaßNummer().ToString & ", Blatt " & intBlatt.ToString & ", Zelle " & menge.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1).Replace("$", "") & ": " & ex.Message)
                            Continue For
                        End Try

                        ' The position filter is applied here only in AND mode or when there is no
                        ' room filter. In OR mode with a room filter, the position is decided
                        ' together with its room further down.
                        If i_filterAND OrElse i_filterRäume Is Nothing Then
                            If Not i_filterPositionen Is Nothing AndAlso Not i_filterPositionen.Contains(lvFormat) Then
                                Continue For
                            End If

                        End If

                        Dim attZielOZ As New AttributOrdnungszahlFormat(lvFormat)
                        matches.Add(attZielOZ.GetType(), attZielOZ)

                        Try
                            ' A second conversion uses i_nullen to build the GAEB item number
                            ' stored with the position, which may differ from the text compared by
                            ' the filter.
                            lvExcel = i_formatter.Formatted2GAEB(lvFormat, i_nullen)
                        Catch ex As OZFormatter.InvalidFormatException
                            i_fehlerliste.Add("Aufmaß " & Me.GetAufmaßNummer().ToString & ", Blatt " & intBlatt.ToString & ", Zelle " & CType(sheet.Cells(zielZellen(0), zielZellen(1)), Excel.Range).Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1).Replace("$", "") & ": Die Ordnungszahl " & lvFormat & " ist ungültig.")
                            'Menge ohne LV-Zuordnung
                            Continue For
                        End Try

                        Dim attZielOZGAEB As New AttributOrdnungszahlGAEB(lvExcel)
                        matches.Add(attZielOZGAEB.GetType(), attZielOZGAEB)
                    End If
                    '####Kurztext LV####'
                    kurztext = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.LVKurzbeschreibung)

                    If kurztext(0) > 0 Then
                        kurztextExcel = WorksheetFunktionen.GetCellValueAsString(sheet, kurztext(0), kurztext(1))
                        Dim attKurztext As New AttributKurztextLV(kurztextExcel)
                        matches.Add(attKurztext.GetType(), attKurztext)
                    End If
                    '####Einheit vom LV####'
                    einheit = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.LVEinheit)
                    If einheit(0) > 0 Then
                        einheitExcel = WorksheetFunktionen.GetCellValueAsString(sheet, einheit(0), einheit(1))

                        Dim attEinheit As New AttributEinheitLV(einheitExcel)
                        matches.Add(attEinheit.GetType(), attEinheit)
                    End If

                    Dim intZeile As Integer = menge.Row()
                    Dim AttZeile As New AttributZeile(intZeile)
                    matches.Add(AttZeile.GetType(), AttZeile)
                    Dim intSpalte As Integer = menge.Column()
                    Dim AttSpalte As New AttributSpalte(intSpalte)
                    matches.Add(AttSpalte.GetType(), AttSpalte)

                    '####Raumnummer ####'
                    raumNr = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.RaumNummer)
                    ' Without a room number cell in the layout, neither filter is checked at the
                    ' room stage, so the position is kept.
                    If raumNr(0) > 0 Then
                        raumNrExcel = WorksheetFunktionen.GetCellValueAsString(sheet, raumNr(0), raumNr(1))
                        If i_kommentar Then
                            strKommentarMenge = WorksheetFunktionen.GetCellCommentAsString(sheet, raumNr(0), raumNr(1)) & vbLf & strKommentarMenge.Trim(vbLf)
                        End If

                        'Raum in Filterliste enthalten?
                        If Not i_filterPositionen Is Nothing OrElse i_filterRäume Is Nothing OrElse i_filterRäume.Contains(raumNrExcel) Then
                            If i_filterAND Then
                                'Raum in Filterliste enthalten und Management nur für Positionen in Filterliste
                                If Not i_filterRäume Is Nothing AndAlso Not i_filterRäume.Contains(raumNrExcel) Then
                                    'Position in Filterliste enthalten und Management nur für Räume in Filterliste
                                    Continue For
                                End If

                            Else
                                ' Positionsmanagement IN und Raummanagement IN und Position nicht in liste und Raum nicht in Liste
                                If Not i_filterRäume Is Nothing AndAlso Not i_filterRäume.Contains(raumNrExcel) Then
                                    'Position in Filterliste enthalten und Management nur für Räume in Filterliste
                                    If Not i_filterPositionen Is Nothing AndAlso Not i_filterPositionen.Contains(lvFormat) Then
                                        'Position nicht in Filterliste enthalten oder Management nur für Positionen in Filterliste
                                        Continue For
                                    End If
                                End If
                            End If

                            Dim AttRaumNummer As New AttributRaumNummer(raumNrExcel)
                            matches.Add(AttRaumNummer.GetType(), AttRaumNummer)
                        Else
                            ' Raum nicht in Filterliste enthalten
                            Continue For
                        End If
                    End If

                    '####Raumbezeichnung ####'
                    raumBez = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.RaumBezeichnung)
                    If raumBez(0) > 0 Then
                        raumBezExcel = WorksheetFunktionen.GetCellValueAsString(sheet, raumBez(0), raumBez(1))
                        Dim attRaumbez As New AttributRaumbezeichnung(raumBezExcel)
                        matches.Add(attRaumbez.GetType(), attRaumbez)
                    End If

                    '####Raumbemerkung####'
                    raumBem = m_layout.GetZelleFürKeyEintrag(menge, AufmaßLayout.ZellArt.RaumBemerkung)
                    If raumBem(0) > 0 Then
                        raumBemExcel = WorksheetFunktionen.GetCellValueAsString(sheet, raumBem(0), raumBem(1))
                        Dim attRaumbemerkung As New AttributRaumbemerkung(raumBemExcel)
                        matches.Add(attRaumbemerkung.GetType(), attRaumbemerkung)
                    End If
                    ' The comment attribute is added only if something remains after trimming line
                    ' feeds and spaces. This can happen when only some of the cells had comments.
                    If i_kommentar AndAlso (strKommentarMenge.Trim(vbLf).Trim() <> "") Then
                        Dim AttKommentarMenge As New AttributKommentarMenge(strKommentarMenge.Trim(vbLf).Trim())
                        matches.Add(AttKommentarMenge.GetType(), AttKommentarMenge)
                    End If

                    ' One evaluation position is produced for each non-zero quantity cell that
                    ' passed all checks.
                    Dim value As New AuswertePosition(matches)
                    i_datensammlung.Hinzufügen(value)

                End If
            Next

            xlSheet.Protect()
            xlSheet = Nothing
        Next
    End Sub

    Public Function HatBilder() As Boolean
        ' Only the first sheet is inspected, and any shape counts, not just pictures.
        If CType(m_wb.Sheets(1), Excel.Worksheet).Shapes.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Class
