Imports Microsoft.Office.Interop


Partial Public Class AufmaßOffen
    Inherits Aufmaß

#Region "Attribute"
    Private m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance()
    Private m_status As AufmaßStatus
    Private m_blätterGesperrt As Boolean = False

    Private m_uebertragsliste As Dictionary(Of String, Double)

    ' Kennzeichnet, dass das Blatt mit dem LV in der aktuellen Sitzung durch die
    ' Funktion 'Blatt anlegen' angelegt wurde
    Public BLATTFLAG As Boolean = False

    ' Kennzeichnet, dass irgendwelche Änderungen des Aufmaßes vorgenommen wurden
    Public DIRTYFLAG As Boolean = False
#End Region

#Region "konstruktoren und getter"

    Public Overrides Sub ReadXml(reader As System.Xml.XmlReader)
    End Sub

    Public Sub New(ByVal i_wb As Excel.Workbook, ByRef i_layout As AufmaßLayout)
        MyBase.New()
        m_wb = i_wb
        m_layout = i_layout

        ' Aktives Sheet auf Nummer 1. Dadurch wird vermieden, dass
        ' das Zellformat immer aktiv implementiert wird
        CType(m_wb.Sheets(1), Excel.Worksheet).Select()

        ' Formats are applied to every sheet as soon as the object is built. Each sheet is
        ' unprotected and protected again along the way.
        NachkommastellenMengenSetzen()
        NachkommastellenPreiseSetzen()

    End Sub

    Public Function GetWorkbook() As Excel.Workbook
        Return m_wb
    End Function
#End Region

#Region "Anzahl der Nachkommastellen setzen"


    ' Setzt die Nachkommastellen im Mengenfeld entsprechend Benutzereinstellung
    Public Sub NachkommastellenMengenSetzen()
        Dim i_settings As Benutzereinstellungen = Benutzereinstellungen.GetInstance()

        Dim i_range As AufmaßLayout.Zellbereich
        ' Weil auch Displaywerte zwei Stellen behalten sollen, muss die komplette Liste
        ' und nicht die einzelnen Aufmaßzellen di Werte erhalten
        Dim i_summenBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßMenge)
        ' The total covers only the first column (or first row) of the quantity area, along the
        ' axis where the rooms run.
        If m_layout.PositionenInSpalten Then
            i_range = New AufmaßLayout.Zellbereich(i_summenBereich.StartZeile, i_summenBereich.StartSpalte, i_summenBereich.EndZeile, i_summenBereich.StartSpalte)
        Else
            i_range = New AufmaßLayout.Zellbereich(i_summenBereich.StartZeile, i_summenBereich.StartSpalte, i_summenBereich.StartZeile, i_summenBereich.EndSpalte)
        End If

        ' Alle Mengenbereiche durchlaufen
        For Each lv As Excel.Worksheet In m_wb.Sheets
            ' Schutz aufheben
            lv.Unprotect()
            For Each s As String In m_layout.GetMengenBereiche()
                ' Empty entries in the range list are skipped, since they name no range.
                If Not s = "" Then
                    lv.Range(s).NumberFormat = i_settings.GetNachkommaMengenFormatString()
                End If
            Next
            ' Each quantity is rounded to the user's decimal places before summing, so the sheet
            ' total matches the displayed values. With two places, 1.004 + 1.004 gives 2.00 here,
            ' where a plain SUM would give 2.008, shown as 2.01.
            lv.Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.Blattsumme)).Formula = "=sumproduct(round(" & i_range.GetRangeString() & "," & CStr(i_settings.NachkommastellenMengen) & "))"
            ' Protection is restored per sheet, so no sheet stays open after the loop.
            lv.Protect()
        Next

    End Sub

    ' Setzt die Nachkommastellen im Preisfeld entsprechend Benutzereinstellung
    Public Sub NachkommastellenPreiseSetzen()

        Dim i_settings As Benutzereinstellungen = Benutzereinstellungen.GetInstance()

        Dim i_bereiche As String()

        ' Alle Mengenbereiche durchlaufen
        For Each lv As Excel.Worksheet In m_wb.Sheets
            ' Schutz aufheben
            lv.Unprotect()
            ' The price ranges are the same for all sheets. They are read from the layout again on
            ' each pass.
            i_bereiche = m_layout.GetPreisBereiche()
            For Each s As String In i_bereiche
                ' Empty entries in the range list are skipped, since they name no range.
                If Not s = "" Then
                    lv.Range(s).NumberFormat = i_settings.GetNachkommaPreiseFormatString()
                End If
            Next
            lv.Protect()
        Next

    End Sub

#End Region


#Region "Daten Importieren"
    ' Importiert die Daten aus 'i_daten' in das aktuelle Aufmaß
    ' Wenn bereits vorhandene Raumnummern gefunden werden (aus vorigen Importvorgängen),
    ' werden weitere Aufmaßdaten untereinander gesetzt.
    ' Ansonsten werden die Daten an der ersten freien Stelle im Blatt gesetzt.

    Public Sub ImportiereDaten(ByRef i_daten As AbstrakteDatensammlung)

        ' Das Aufmaß muss geöffnet sein
        If Abgeschlossen Then
            ' A locked measurement is left unchanged and DIRTYFLAG is not set.
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        Dim i_belegtesBlatt As Integer
        Dim i_startZeile As Integer, i_startSpalte As Integer
        Dim i_importZeile As Integer, i_importSpalte As Integer

        Dim i_positionBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)
        Dim i_raumBereich As AufmaßLayout.Zellbereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.RaumNummer)

        Dim vorlageZeile As Integer, vorlageSpalte As Integer

        ' Ermitteln der letzten Aufmaßzeile
        FindeLetzteBelegtePositionszelle(i_belegtesBlatt, vorlageZeile, vorlageSpalte)


        ' Bei leerem LV wird nach der Kopfzeile gesucht. In diesem Fall ist das erste Blatt zu verwenden
        If i_belegtesBlatt = 0 Then
            ' Zero means no position is filled yet. Excel sheet indices start at 1, so the first
            ' sheet is used.
            i_belegtesBlatt = 1
        End If

        If m_layout.PositionenInSpalten Then
            i_importSpalte = vorlageSpalte
        Else
            i_importZeile = vorlageZeile
        End If


        Dim neuesAufmaßBlatt As Boolean = True

        ' Durchlaufen der zu importierenden Positionen
        For Each p As AuswertePosition In i_daten.GetDaten()

            ' importZeilen holds the room axis and importSpalten the position axis. When positions
            ' do not run in columns, importZeilen holds column numbers and importSpalten row
            ' numbers.
            Dim importZeilen As New List(Of Integer)
            Dim importSpalten As New List(Of Integer)
            Dim leerOderKommentar As Boolean

            ' Ermitteln der Zielzeilenzahl
            If p.GetAttribut(Of AttributRaumNummer)() Is Nothing Then

                ' Leere Zeile oder Kommentarzeile, an neueste Stelle anfügen
                leerOderKommentar = True
                ' A row without a room number is passed with leerOderKommentar True to find its
                ' free slot.
                FindeErsteFreieBereichsZelleInBlatt(i_raumBereich, i_belegtesBlatt, i_startZeile, i_startSpalte, leerOderKommentar)
                If m_layout.PositionenInSpalten Then
                    i_importZeile = i_startZeile
                    importZeilen.Add(i_startZeile)
                Else
                    i_importSpalte = i_startSpalte
                    importZeilen.Add(i_startSpalte)
                End If
            Else
                ' Rooms are only matched on the current target sheet. A room number on another
                ' sheet is not found and gets a new free slot.
                Dim lvBlatt As Excel.Worksheet = m_wb.Sheets(i_belegtesBlatt)
                ' RaumNummern-Bereich Durchlaufen und Positionszeile ermitteln


                Dim raspan As Excel.Range
                raspan = lvBlatt.Range(i_raumBereich.GetRangeString)
                ' An empty area is skipped because SpecialCells raises an error when no cell
                ' matches.
                If lvBlatt.Application.WorksheetFunction.CountA(raspan) <> 0 Then
                    Dim constRange As Excel.Range
                    ' If SpecialCells fails, for example because the area holds only formulas, the
                    ' whole area is scanned instead.
                    Try
                        lvBlatt.Unprotect()
                        constRange = raspan.SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                    Catch ex As Exception
                        constRange = raspan
                    Finally
                        lvBlatt.Protect()
                    End Try

                    ' Only the first cell with a matching room number is used.
                    For Each raumzelle As Excel.Range In constRange
                        If WorksheetFunktionen.GetCellValueAsString(raumzelle) = p.GetAttribut(Of AttributRaumNummer)().Wert Then
                            If m_layout.PositionenInSpalten Then
                                i_importZeile = raumzelle.Row
                                importZeilen.Add(raumzelle.Row)
                            Else
                                i_importSpalte = raumzelle.Column
                                importZeilen.Add(raumzelle.Column)
                            End If
                            Exit For
                        End If
                    Next
                End If

                ' Wenn keine Raumzeile verwendet wurde, wird die erste freie Lücke benutzt
                If importZeilen.Count = 0 Then
                    leerOderKommentar = False
                    FindeErsteFreieBereichsZelleInBlatt(i_raumBereich, i_belegtesBlatt, i_startZeile, i_startSpalte, leerOderKommentar)
                    If m_layout.PositionenInSpalten Then
                        i_importZeile = i_startZeile
                        importZeilen.Add(i_startZeile)
                    Else
                        i_importSpalte = i_startSpalte
                        importZeilen.Add(i_startSpalte)
                    End If
                End If

            End If

            Dim lvBlatt2 As Excel.Worksheet = m_wb.Sheets(i_belegtesBlatt)

            ' Nun kann die Positionszeile identifiziert werden, indem 
            ' der Positions-Bereich Durchlaufen
            Dim pospan As Excel.Range = lvBlatt2.Range(i_positionBereich.GetRangeString)

            Dim posrange As Excel.Range

            If lvBlatt2.Application.WorksheetFunction.CountA(pospan) <> 0 Then
                ' Pospan-Durchlaufen und die Zelle finden, wo die LV-Nummer steht

                Try
                    lvBlatt2.Unprotect()
                    posrange = pospan.SpecialCells(Excel.XlCellType.xlCellTypeConstants)
                Catch ex As Exception
                    posrange = pospan
                Finally
                    lvBlatt2.Protect()
                End Try

                ' Unlike the room search, there is no Exit For here. Every cell carrying the
                ' position number is collected, so a position listed several times offers several
                ' candidate cells.
                For Each zelle As Excel.Range In posrange
                    If WorksheetFunktionen.GetCellValueAsString(zelle) = p.GetAttribut(Of AttributOrdnungszahlFormat)().Wert Then

                        If m_layout.PositionenInSpalten Then
                            i_importSpalte = zelle.Column
                            importSpalten.Add(zelle.Column)
                        Else
                            i_importZeile = zelle.Row
                            importSpalten.Add(zelle.Row)
                        End If
                    End If
                Next
            End If


            ' Posposition wurde nicht gefunden
            If importSpalten.Count = 0 Then

                ' Position wurde noch nicht montiert und Mengen dazn wurden nicht gefunden
                leerOderKommentar = False
                ' This overwrites vorlageZeile/vorlageSpalte, so later positions start from the
                ' newest free position cell.
                FindeErsteFreieBereichsZelleInBlatt(i_positionBereich, i_belegtesBlatt, vorlageZeile, vorlageSpalte, leerOderKommentar)
                If m_layout.PositionenInSpalten Then
                    i_importSpalte = vorlageSpalte
                    importSpalten.Add(vorlageSpalte)
                Else
                    i_importZeile = vorlageZeile
                    importSpalten.Add(vorlageZeile)
                End If

            End If

            ' Ermitteln, ob freie Zelle bereich (Raumspalte, Positions/Mengenzeile) existiert
            ' und diese ggf. als Importzelle festlegen
            Dim freigefunden As Boolean = False
            Dim iz As Integer, ispa As Integer

            ' importZeilen always holds exactly one entry, so the outer loop runs once. Exit For
            ' leaves the inner loop at the first empty room/position intersection, which keeps
            ' existing quantities from being overwritten.
            For Each iz In importZeilen
                For Each ispa In importSpalten
                    If m_layout.PositionenInSpalten Then
                        If WorksheetFunktionen.GetCellValueAsString(m_wb.Sheets(i_belegtesBlatt), iz, ispa) = "" Then
                            i_importSpalte = ispa
                            i_importZeile = iz
                            freigefunden = True
                            Exit For
                        End If
                    Else
                        ' In this layout ispa is the row and iz the column, so the arguments and
                        ' targets are swapped compared with the branch above.
                        If WorksheetFunktionen.GetCellValueAsString(m_wb.Sheets(i_belegtesBlatt), ispa, iz) = "" Then
                            i_importZeile = ispa
                            i_importSpalte = iz
                            freigefunden = True
                            Exit For
                        End If
                    End If
                Next
            Next

            ' Every intersection is occupied, so the quantity goes under a newly appended position
            ' cell while the room coordinate stays.
            If Not freigefunden Then

                ' Leere Zeile oder Kommentarzeile, an neueste Stelle anfügen
                leerOderKommentar = False
                FindeErsteFreieBereichsZelleInBlatt(i_positionBereich, i_belegtesBlatt, vorlageZeile, vorlageSpalte, leerOderKommentar)
                If m_layout.PositionenInSpalten Then
                    i_importSpalte = vorlageSpalte
                Else
                    i_importZeile = vorlageZeile

                End If

            End If

            ' Ab hier sind die Zellkoordinaten für den Import ausgewählt

            ' Immer vom nächsten Start beginnen
            If m_layout.PositionenInSpalten Then
                ' Leaving the area in either direction restarts at its top-left corner on the next
                ' sheet. After the first reset the second check cannot also fire.
                If i_importSpalte > i_positionBereich.EndSpalte Then
                    ' Nächste Zeile, erste Spalte verwenden
                    i_importSpalte = i_positionBereich.StartSpalte
                    i_importZeile = i_raumBereich.StartZeile
                    i_belegtesBlatt += 1
                End If

                If i_importZeile > i_raumBereich.EndZeile Then
                    ' Nächste Zeile, erste Spalte verwenden
                    i_importSpalte = i_positionBereich.StartSpalte
                    i_importZeile = i_raumBereich.StartZeile
                    i_belegtesBlatt += 1
                End If

            Else
                If i_importZeile > i_positionBereich.EndZeile Then
                    ' Nächste Zeile, erste Spalte verwenden
                    i_importZeile = i_positionBereich.StartZeile
                    i_importSpalte = i_raumBereich.StartSpalte
                    i_belegtesBlatt += 1
                End If

                If i_importSpalte > i_raumBereich.EndSpalte Then
                    ' Nächste Zeile, erste Spalte verwenden
                    i_importZeile = i_positionBereich.StartZeile
                    i_importSpalte = i_raumBereich.StartSpalte
                    i_belegtesBlatt += 1
                End If
            End If

            Dim resultat As KopierResultat

            ' A sheet index past the last sheet means a new sheet is created. On Stopp the
            ' remaining positions are not imported, and cells already written stay in the
            ' workbook.
            If i_belegtesBlatt > m_wb.Sheets.Count Then
                resultat = NeuesBlatt(neuesAufmaßBlatt, True)
                If resultat = KopierResultat.Stopp Then
                    Exit Sub
                ElseIf resultat = KopierResultat.Speichern Then
                    ' After a Speichern result, later new sheets in this import are requested with
                    ' False as the first argument.
                    neuesAufmaßBlatt = False
                End If
            End If

            Dim pos As LVPosition = p.ToLVPosition()
            Dim zielRaum As Raum = p.ToRaum()

            FülleLVPositionsfelder(m_wb.Sheets(i_belegtesBlatt), CType(m_wb.Sheets(i_belegtesBlatt), Excel.Worksheet).Cells(i_importZeile, i_importSpalte), pos)
            FülleRaumfelder(m_wb.Sheets(i_belegtesBlatt), CType(m_wb.Sheets(i_belegtesBlatt), Excel.Worksheet).Cells(i_importZeile, i_importSpalte), zielRaum)

            ' The quantity goes into the room/position intersection after the position and room
            ' fields for that cell have been filled.
            CType(CType(m_wb.Sheets(i_belegtesBlatt), Excel.Worksheet).Cells(i_importZeile, i_importSpalte), Excel.Range).Value = p.GetAttribut(Of AttributMengeAufmaß)().Wert

        Next

        ' Only reached when every position has been processed.
        DIRTYFLAG = True

    End Sub

    ' Importiert das ActiveSheet nach der Methode "Massen eintragen"
    Public Sub ImportiereAufmaßBlatt(ByRef i_importSheet As Excel.Worksheet, ByRef i_layout As AufmaßLayout)

        ' Das Aufmaß muss geöffnet sein
        If Abgeschlossen Then
            ' A locked measurement is left unchanged and DIRTYFLAG is not set.
            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Exit Sub
        End If

        ' Ermittlung der letzten belegten Positionszelle
        Dim i_letztesBlatt As Integer
        Dim i_letztePositionsZeile As Integer, i_letztePositionsSpalte As Integer

        ' Ermitteln der letzten Aufmaßzeile
        FindeLetzteBelegtePositionszelle(i_letztesBlatt, i_letztePositionsZeile, i_letztePositionsSpalte)

        ' Bestimmen, ob ein neues Blatt anzulegen ist
        Dim i_neuesBlatt As Excel.Worksheet
        Dim melden As Boolean
        ' Only when the last occupied sheet is also the last sheet is a new one created. Otherwise
        ' the following existing sheet is reused.
        If i_letztesBlatt = m_wb.Sheets.Count Then
            melden = False
            If NeuesBlatt(melden, True) = KopierResultat.Stopp Then
                Exit Sub
            End If

            ' Das aktive Blatt ist das Zielblatt
            i_neuesBlatt = m_wb.ActiveSheet
        Else
            i_neuesBlatt = m_wb.Sheets(i_letztesBlatt + 1)
            i_neuesBlatt.Activate()
        End If

        Dim kopierZellArten As AufmaßLayout.ZellArt() = i_layout.GetKopierZellArten()

        ' Each cell kind the import layout marks for copying is transferred from the import sheet
        ' to the target sheet.
        For Each z As AufmaßLayout.ZellArt In kopierZellArten
            KopiereBereich(i_neuesBlatt, i_importSheet, z, i_layout)
        Next

        ' Aktive Zelle auf die erste Zelle setzen
        i_neuesBlatt.Range("A1").Select()

        DIRTYFLAG = True

    End Sub

#End Region

End Class
