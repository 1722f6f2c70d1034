' Gathers measured quantities from an open measurement workbook (m_wb), copies areas from an
' import sheet into a target sheet, and checks ordinal numbers, all using the cell layout in
' m_layout. DatenSummenSammeln reads every sheet. Each nonzero sheet-sum cell becomes an
' AuswertePosition whose attributes are stored in a dictionary keyed by attribute type, and the
' position is added to the data collection. Problems found along the way are written as readable
' text to the error list instead of being thrown. KopiereBereich and KopiereRaumStromkreisBereich
' move values from an import sheet onto a target sheet and log failures rather than raising them.
' PrüfePositionen checks every filled position cell through PrüfeEinzelnePosition and then calls
' BlattfehlerMarkieren once for the whole workbook.
Option Explicit On
Option Infer Off

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Public Class AufmaßOffen
    Inherits Aufmaß

    ''' <summary>
    ''' Sheets are visited in workbook order and each one is unprotected while it is read. The
    ''' dictionary is keyed by attribute type, so each attribute kind can appear at most once per
    ''' entry, and adding the same type twice would throw. A quantity whose position cell is empty
    ''' or invalid, or which the filter excludes, is skipped and is not added to the collection.
    ''' </summary>
    Public Sub DatenSummenSammeln(ByRef i_datensammlung As Datensammlung, ByRef i_formatter As OZFormatter, ByRef i_fehlerliste As List(Of String), ByRef i_filterPositionen As SortedSet(Of String), Optional ByVal i_nullen As Boolean = False)
        'Alle Daten sammeln, die irgendwo auf den Folgeseiten stehen und zur Endsumme addiert werden
        Dim bs As Integer
        Dim ap As AuswertePosition
        Dim menge As Double
        ' The measurement number is read once, so the two measurement attributes created below are
        ' the same objects in every entry.
        Dim aufmassNummer As Integer = GetAufmaßNummer()
        Dim blattZeilen() As Integer, kurztextZeilen() As Integer, einheitZeilen() As Integer
        Dim ordnungszahlGAEB As String = ""
        Dim zeile As Integer, spalte As Integer
        Dim ordnungszahlFormatiert As String, kurztext As String, einheit As String
        Dim attribut As Dictionary(Of Type, Attribut)
        Dim attributBlattnummer As AttributBlattNummer, attributBlattNummerSchlüssel As AttributBlattNummerSchlüssel
        Dim aufmassAttribut As New AttributAufmaßNummer(aufmassNummer), aufmassNummerSchlüsselAttribut As New AttributAufmaßNummerSchlüssel(aufmassNummer)
        'Bis auf die Blattsummen-Zeilen sind alle Bereiche gleichmässig über den Aufmaßzeitraum verteilt...

        'Aufmaß blattweise lesen und alle gefüllten Blattsummen-Zellen auswerten
        For Each ws As Excel.Worksheet In m_wb.Sheets
            m_logger.AktualisiereBerechnungsStatus("Daten aus Aufmaß " & aufmassNummer.ToString & ", Blatt " & ws.Name & " lesen")
            With ws
                .Unprotect()

                Try
                    ' The sheet name gives the sheet number. A sheet named "3" yields 3, while a
                    ' non-numeric name yields 0 and a debug message is logged, but its cells are
                    ' still read.
                    bs = CInt(.Name)
                Catch
                    bs = 0
                    m_logger.SendeDebugNachricht("Aufmaß Sammle Daten", "Blattnummer nicht lesbar", Nachrichtensteuerung.NachrichtenStil.Fehler)
                End Try

                attributBlattnummer = New AttributBlattNummer(bs)
                attributBlattNummerSchlüssel = New AttributBlattNummerSchlüssel(bs)

                ' Only cells in the layout's sheet-sum area are read, and a value of exactly 0
                ' produces no entry.
                For Each zelleMengenzeile As Excel.Range In .Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.Blattsumme))
                    menge = WorksheetFunktionen.GetCellValueAsDouble(zelleMengenzeile)
                    If menge <> 0.0# Then
                        ' A new dictionary is created for each quantity, so entries do not share
                        ' their attribute set.
                        attribut = New Dictionary(Of Type, Attribut)

                        attribut.Add(aufmassAttribut.GetType, aufmassAttribut)
                        attribut.Add(aufmassNummerSchlüsselAttribut.GetType, aufmassNummerSchlüsselAttribut)

                        attribut.Add(attributBlattnummer.GetType, attributBlattnummer)
                        attribut.Add(attributBlattNummerSchlüssel.GetType, attributBlattNummerSchlüssel)

                        Dim attributMenge As New AttributMengeAufmaß(menge)
                        attribut.Add(attributMenge.GetType, attributMenge)

                        ' The result holds a row at index 0 and a column at index 1. A row of 0 or
                        ' less means the layout has no position cell here; the entry is then kept
                        ' without ordinal-number attributes and the filter is not applied.
                        blattZeilen = m_layout.GetZelleFürKeyEintrag(zelleMengenzeile, AufmaßLayout.ZellArt.LVPosition)
                        If blattZeilen(0) > 0 Then
                            ' The error text gives the address without "$", for example "Aufmaß 2,
                            ' Blatt 3, Zelle F12: …". Continue For moves on to the next sum cell.
                            If WorksheetFunktionen.GetCellValueAsString(ws, blattZeilen(0), blattZeilen(1)) = "" Then
                                i_fehlerliste.Add("Aufmaß " & GetAufmaßNummer.ToString & ", Blatt " & bs.ToString & ", Zelle " & zelleMengenzeile.Address(, , Excel.XlReferenceStyle.xlA1).ToString.Replace("$", "") & ": Die Menge ist keiner Position zugeordnet.")
                                Continue For
                            Else
                                ' Converting to GAEB form and back normalizes how the ordinal
                                ' number is written, so differently typed forms of the same number
                                ' end up identical.
                                Try
                                    'Formatierung aufräumen
                                    ordnungszahlFormatiert = i_formatter.GAEB2Formatted(i_formatter.Formatted2GAEB(WorksheetFunktionen.GetCellValueAsString(ws, blattZeilen(0), blattZeilen(1)), False))
                                Catch fex As OZFormatter.InvalidFormatException
                                    i_fehlerliste.Add("Aufmaß " & GetAufmaßNummer.ToString & ", Blatt " & bs.ToString & ", Zelle " & zelleMengenzeile.Address(, , Excel.XlReferenceStyle.xlA1).ToString.Replace("$", "") & ": " & fex.Message)
                                    Continue For
                                End Try
                                ' Filter entries are compared with the value normalized again in
                                ' the same way. A filter of Nothing accepts every position.
                                If i_filterPositionen Is Nothing OrElse i_filterPositionen.Contains(i_formatter.GAEB2Formatted(i_formatter.Formatted2GAEB(ordnungszahlFormatiert, False))) Then
                                    'Position in Filterliste oder Filter nicht aktiv -> Position und Menge hinzunehmen
                                    Dim attributOrdnungszahlFormat As New AttributOrdnungszahlFormat(ordnungszahlFormatiert)
                                    attribut.Add(attributOrdnungszahlFormat.GetType, attributOrdnungszahlFormat)
                                    Try
                                        ' Here i_nullen controls the GAEB conversion that is
                                        ' stored. The normalization above always passes False.
                                        ordnungszahlGAEB = i_formatter.Formatted2GAEB(ordnungszahlFormatiert, i_nullen)
                                    Catch ex As OZFormatter.InvalidFormatException
                                        i_fehlerliste.Add("Aufmaß " & GetAufmaßNummer.ToString & ", Blatt " & bs.ToString & ", Zelle " & CType(ws.Cells(blattZeilen(0), blattZeilen(1)), Excel.Range).Address(, , Excel.XlReferenceStyle.xlA1).ToString.Replace("$", "") & ": Die Ordnungszahl " & ordnungszahlFormatiert & " ist ungültig.")
                                        Continue For
                                    End Try
                                    Dim attributOrdnungszahlGAEB As New AttributOrdnungszahlGAEB(ordnungszahlGAEB)
                                    attribut.Add(attributOrdnungszahlGAEB.GetType, attributOrdnungszahlGAEB)
                                Else
                                    'Position nicht in Filterliste -> Position überspringen
                                    Continue For
                                End If
                            End If
                        End If

                        ' Short text and unit are optional. Each is added only when the layout
                        ' provides a matching cell for this sum cell.
                        kurztextZeilen = m_layout.GetZelleFürKeyEintrag(zelleMengenzeile, AufmaßLayout.ZellArt.LVKurzbeschreibung)
                        If kurztextZeilen(0) > 0 Then
                            kurztext = WorksheetFunktionen.GetCellValueAsString(ws, kurztextZeilen(0), kurztextZeilen(1))
                            Dim attributKurztext As New AttributKurztextLV(kurztext)
                            attribut.Add(attributKurztext.GetType, attributKurztext)
                        End If

                        einheitZeilen = m_layout.GetZelleFürKeyEintrag(zelleMengenzeile, AufmaßLayout.ZellArt.LVEinheit)
                        If einheitZeilen(0) > 0 Then
                            einheit = WorksheetFunktionen.GetCellValueAsString(ws, einheitZeilen(0), einheitZeilen(1))
                            Dim attributEinheit As New AttributEinheitLV(einheit)
                            attribut.Add(attributEinheit.GetType, attributEinheit)
                        End If

                        ' The row and column of the sum cell are stored so the entry can be traced
                        ' back to where it was read.
                        zeile = zelleMengenzeile.Row
                        Dim attributZeile As New AttributZeile(zeile)
                        attribut.Add(attributZeile.GetType, attributZeile)

                        spalte = zelleMengenzeile.Column
                        Dim attributSpalte As New AttributSpalte(spalte)
                        attribut.Add(attributSpalte.GetType, attributSpalte)

                        ap = New AuswertePosition(attribut)
                        i_datensammlung.Hinzufügen(ap)
                    End If
                Next
                ' Continue For only leaves the inner cell loop, so skipped quantities still reach
                ' this point and the sheet is protected again.
                .Protect()
            End With
        Next
    End Sub


    ''' <summary>
    ''' Copies one area type from the import sheet into this layout's area of the same type. This
    ''' happens only when both layouts define the area and both addresses span the same number of
    ''' rows and columns. The sizes are measured from the address strings, so measuring both on i_ws
    ''' gives the correct counts.
    ''' </summary>
    Private Sub KopiereBereich(ByVal i_ws As Excel.Worksheet, ByVal i_wsimport As Excel.Worksheet, ByVal i_zellArt As AufmaßLayout.ZellArt, ByRef i_importlayout As AufmaßLayout)
        'Ein Bereich eines Zelllayouts wird vom Aufmass kopiert (um Sonderanordnungen zu ermöglichen)

        Dim rangeZiel As String = m_layout.GetRangeString(i_zellArt)
        Dim rangeKopie As String = i_importlayout.GetRangeString(i_zellArt)

        If rangeZiel <> "" AndAlso rangeKopie <> "" Then
            If i_ws.Range(rangeZiel).Rows.Count = i_ws.Range(rangeKopie).Rows.Count AndAlso i_ws.Range(rangeZiel).Columns.Count = i_ws.Range(rangeKopie).Columns.Count Then
                'Kopierbereich und Zielbereich sind deckungsgleich

                Try
                    i_ws.Unprotect()

                    i_wsimport.Range(rangeKopie).Copy()

                    With i_ws
                        ' Borders are left out of the paste, so the target keeps its own frame
                        ' while content and formats are taken over. The copy goes through the
                        ' clipboard.
                        .Range(rangeZiel).PasteSpecial(Excel.XlPasteType.xlPasteAllExceptBorders, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone) 'z.B. Pfeile!
                    End With
                Catch ex As Exception
                    m_logger.SendeDebugNachricht("AufmaßOffen", "Kopiere Bereich von " & rangeKopie & " auf " & rangeZiel & " ist fehlgeschlagen!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    m_logger.SendeDebugException(ex)
                    Try
                        ' As a fallback, only the values are copied through an object array. If
                        ' that also fails, the user is told instead of receiving an exception.
                        Dim strArray(,) As Object = WorksheetFunktionen.GetObjectArrayFromRange(i_wsimport.Range(rangeKopie))
                        i_ws.Range(rangeZiel).Value = strArray
                    Catch exNoOpt As Exception
                        m_logger.SendeNutzerNachricht("Kopiere Bereich von " & rangeKopie & " auf " & rangeZiel & " ist fehlgeschlagen!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    End Try
                Finally
                    ' Finally re-protects the target whether the paste worked, fell back, or
                    ' failed.
                    i_ws.Protect()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits the import sheet's room cells at the first "/". The part before it goes to the same
    ''' address on the target sheet, and the part after it goes to the remark columns in that row.
    ''' The room area comes from the import layout, but the remark columns come from this layout.
    ''' </summary>
    Private Sub KopiereRaumStromkreisBereich(ByVal i_ws As Excel.Worksheet, ByVal i_wsimport As Excel.Worksheet, ByRef i_importlayout As AufmaßLayout)
        'Raum und Stromkreis und Bemerkungen werden vom Maßblatt kopiert, da die Länge der Bereiche nicht konstant gehalten werden kann

        Dim rangeName As String = i_importlayout.GetRangeString(AufmaßLayout.ZellArt.RaumNummer)
        Dim strRaumStrom As String
        Dim ixSch As Integer

        Try
            'Wenn die Zellen für Etage, Raum und Stromkreis in der Vorlage und im Originaldokument verschieden sind, funktioniert das nicht!!...
            i_ws.Range("J3:L3").Value = i_wsimport.Range("M3:O3").Value()
        Catch ex As Exception
            m_logger.SendeDebugNachricht("AufmaßOffen", "Kopiere Etage, Raum und Stromkreis fehlgeschlagen", Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)
        End Try

        Try
            For Each zelle As Excel.Range In i_wsimport.Range(rangeName).Cells
                strRaumStrom = WorksheetFunktionen.GetCellValueAsString(zelle)
                ' For example, "R12 / Steckdosen" writes "R12" and "Steckdosen". A text without
                ' "/" writes the trimmed text and clears the remark.
                ixSch = strRaumStrom.IndexOf("/"c)
                Dim rBe As New AufmaßLayout.Zellbereich(zelle.Row, m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumBemerkung).StartSpalte, zelle.Row, m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumBemerkung).EndSpalte)
                If ixSch >= 0 Then
                    i_ws.Range(zelle.Address(, , Excel.XlReferenceStyle.xlA1)).Value = strRaumStrom.Substring(0, ixSch).Trim()
                    i_ws.Range(rBe.GetRangeString).Value = strRaumStrom.Substring(ixSch + 1).Trim()
                Else
                    i_ws.Range(zelle.Address(, , Excel.XlReferenceStyle.xlA1)).Value = strRaumStrom.Trim()
                    i_ws.Range(rBe.GetRangeString).Value = ""
                End If
            Next
        Catch ex As Exception
            m_logger.SendeDebugNachricht("AufmaßOffen", "Kopiere RaumStromkreisBereich fehlgeschlagen", Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_logger.SendeDebugException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each sheet is unprotected while its position area is checked and protected again afterwards.
    ''' Only constant cells are visited when Excel can find some; if SpecialCells throws, the whole
    ''' area is used instead. Sheet-level error marking happens once, after all sheets.
    ''' </summary>
    Public Sub PrüfePositionen(ByVal i_formatter As OZFormatter, ByRef i_lv As LV, ByRef i_fehlerliste As List(Of String))
        m_logger.AktualisiereBerechnungsStatus("Positionen werden überprüft")

        Dim bBlatt As Boolean

        'Position prüfen
        Dim positionsBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
        Dim blattZeilen() As Integer
        Dim zelleOZ As Excel.Range
        Dim bereichOZ, zellenOZ As Excel.Range
        Dim x As Integer

        bBlatt = True
        For Each wsPosition As Excel.Worksheet In m_wb.Sheets
            ' The per-sheet result is reset for each sheet and combined with the result of every
            ' cell on it.
            bBlatt = True
            wsPosition.Unprotect()
            bereichOZ = wsPosition.Range(positionsBereich.GetRangeString)
            'Ordnungszahl(en) markieren, die im AZ Bauteil vorkommen (Blatt- und Sammelsumme)
            If wsPosition.Application.WorksheetFunction.CountA(bereichOZ) Then
                Try
                    zellenOZ = bereichOZ.SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                Catch cex As Exception
                    'Fehler = kein Kontantbereich vorhanden
                    zellenOZ = bereichOZ
                End Try
                x = -1
                For Each zelleOZ In zellenOZ
                    x += 1

                    ' And does not short-circuit, so PrüfeEinzelnePosition still runs for every
                    ' cell after an earlier cell has failed. Each faulty position can therefore
                    ' add its own entry to the error list.
                    bBlatt = bBlatt And PrüfeEinzelnePosition(zelleOZ, i_fehlerliste, i_formatter, i_lv)
                Next
            End If
            wsPosition.Protect()
        Next

        BlattfehlerMarkieren()
    End Sub

End Class
