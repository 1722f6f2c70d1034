Imports Microsoft.Office.Interop

Partial Public Class AufmaßOffen
    Inherits Aufmaß

    Enum KopierResultat

        NichtSpeichern

        Speichern

        Stopp
    End Enum

    Public Enum AufmaßStatus
        Unbekannt
        AktuellesAufmass
        NeuesAufmass
        AltesAufmass
        Zukunft
        KeineDatei
    End Enum

    ''' <summary>
    ''' Does nothing but show an error once the record is closed. Otherwise each room text element
    ''' goes to the cell that the layout gives for its element type, relative to i_target.
    ''' </summary>
    Public Sub FülleRaumfelder(ByRef i_sh As Excel.Worksheet, ByRef i_target As Excel.Range, ByRef i_raum As Raum)

        If Abgeschlossen() = True Then

            m_logger.SendeNutzerNachricht("Das Aufmaß ist gesperrt und darf nicht verändert werden.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return
        End If

        Dim raumText() As String
        Dim ZElleCode() As Integer


        raumText = i_raum.ToStringArray()

        For i As Integer = 0 To raumText.GetUpperBound(0)

            ZElleCode = m_layout.GetZelleFürKeyZellArt(Raum.GetTypeOfStringArrayElement(i), i_target, AufmaßLayout.ZellArt.RaumNummer)

            ' A row or column of 0 means the layout has no cell for this element type, so the
            ' element is skipped.
            If ZElleCode(0) > 0 AndAlso ZElleCode(1) > 0 Then
                With i_sh
                    ' Protection is lifted only around the single write, so the sheet is protected
                    ' again between elements.
                    i_sh.Unprotect()
                    Dim currCell As Excel.Range
                    currCell = CType(i_sh.Cells(ZElleCode(0), ZElleCode(1)), Excel.Range)
                    currCell.Value = raumText(i)
                    currCell.Font.ColorIndex = 1
                    i_sh.Protect()
                End With

            End If

        Next

        ' Set even when no element found a cell, as long as the record was not closed.
        DIRTYFLAG = True

    End Sub

    Public Function GetLayout() As AufmaßLayout

        Return m_layout

    End Function


    ''' <summary>
    ''' Entsperrt Bereich für Aufmaßnummer in Blatt 1
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AufmaßNummernZelleEntsperren()

        ' Unlocked cells stay editable after Protect, so the number cell remains open to the user
        ' while the rest of the sheet is protected again.
        With CType(m_wb.Sheets(1), Excel.Worksheet)
            .Unprotect()
            With .Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.AufmaßNummer))
                .Locked = False
                .Interior.ColorIndex = 0
            End With
            .Protect()
        End With


    End Sub

    ''' <summary>
    ''' Activiert das erste Blatt
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ErstesBlattAktivieren()

        CType(m_wb.Sheets(1), Excel.Worksheet).Activate()

    End Sub

    ''' <summary>
    ''' Schaltet Blattschutz aus
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BlätterEntsperren()

        ' Removes workbook protection first, then each sheet's. Nothing here protects them again.
        m_wb.Unprotect()

        For Each sh As Excel.Worksheet In m_wb.Sheets

            sh.Unprotect()

        Next

    End Sub

    ''' <summary>
    ''' Schreibt die Aufmaßnummer in die Nummernzelle
    ''' </summary>
    ''' <param name="i_nummer">Aufmaßnummer</param>
    ''' <remarks></remarks>
    Public Sub SetzeAufmaßNummer(ByVal i_nummer As Integer)

        ' Failures are only sent as a debug message; the caller gets no exception.
        Try
            With CType(m_wb.Sheets(1), Excel.Worksheet)
                .Unprotect()
                .Range(m_layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßNummer).GetRangeString()).Value = i_nummer
                .Protect()
            End With
        Catch ex As Exception
            m_logger.SendeDebugNachricht("AufmaßOffen: Setze Werte", ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        End Try

    End Sub

    ''' <summary>
    ''' Setzt Inhalt der Übertragsliste
    ''' </summary>
    ''' <param name="i_uebertragsliste">Übertragsliste</param>
    ''' <remarks></remarks>
    Public Sub SetzeÜbertragsListe(ByRef i_uebertragsliste As System.Collections.Generic.Dictionary(Of String, Double))

        ' Keeps the caller's dictionary itself, so later changes the caller makes to it are seen
        ' here. Nothing disables carry-over writing.
        m_uebertragsliste = i_uebertragsliste

    End Sub

    ''' <summary>
    ''' Trägt bei allen LV-Positionsnummern die Übertragsformel ein
    ''' </summary>
    ''' <param name="i_formatter">OZ-Formatter für das Umrechnen der Ozeränderung auf GAEB-Format</param>
    ''' <remarks></remarks>
    Public Sub SetzeÜberträge(ByRef i_formatter As OZFormatter)

        Dim pos As Excel.Range
        Dim bereich As AufmaßLayout.Zellbereich
        bereich = m_layout.GetZellBereich(AufmaßLayout.ZellArt.LVPosition)

        ' Uses the same position range on every sheet, and writes every cell in it, including
        ' empty ones.
        For Each sh As Excel.Worksheet In m_wb.Sheets
            With sh
                .Unprotect()
                pos = .Range(bereich.GetRangeString())

                For Each cell As Excel.Range In pos
                    SetzeÜbertrag(cell, sh, i_formatter)
                Next
                .Protect()
            End With
        Next


    End Sub


    ''' <summary>
    ''' Trägt Übertragsformel in Zelle ein, wenn sich die Formel auf eine LV-Position bezieht
    ''' </summary>
    ''' <param name="i_cell">Zelle vom Typ LV-Positionsnummer</param>
    ''' <param name="i_sh">Arbeitsblatt</param>
    Private Sub SetzeÜbertrag(ByVal i_cell As Excel.Range, ByVal i_sh As Excel.Worksheet, ByVal i_formatter As OZFormatter)
        ' With the carry-over setting off, target cells keep their current values.
        If (Benutzereinstellungen.GetInstance.ÜbertragsVersion() = False) Then

            Exit Sub

        End If

        ' If the number cannot be formatted, the empty string is used as the lookup key and the
        ' write still happens.
        Dim OZzeile As String = ""

        Try

            OZzeile = i_formatter.Formatted2GAEB(WorksheetFunktionen.GetCellValueAsString(i_cell), False)

        Catch ex As OZFormatter.InvalidFormatException

        End Try

        SetzeÜbertrag(i_cell, i_sh, OZzeile)


    End Sub

    ''' <summary>
    ''' Trägt Übertragsformel in Zelle ein, wenn sich Formel auf LV-Position bezieht
    ''' </summary>
    ''' <param name="i_cell">Zelle vom Typ LV-Positionsnummer</param>
    ''' <param name="i_sh">Arbeitsblatt</param>
    ''' <param name="i_posGAEB">Positionsnummer im GAEB-Format</param>
    ''' <remarks></remarks>
    Private Sub SetzeÜbertrag(ByVal i_cell As Excel.Range, ByVal i_sh As Excel.Worksheet, ByRef i_posGAEB As String)

        ' With the setting off or no list set, target cells are left untouched.
        If (Benutzereinstellungen.GetInstance.ÜbertragsVersion() = False OrElse m_uebertragsliste Is Nothing) Then

            Exit Sub

        End If

        Dim targetcell As Integer()

        targetcell = m_layout.GetZelleFürÜbertrag(i_cell)

        If targetcell(0) > 0 AndAlso targetcell(1) > 0 Then
            With i_sh
                i_sh.Unprotect()
                ' Positions not in the list get 0.0 rather than keeping an older value.
                If m_uebertragsliste.ContainsKey(i_posGAEB) Then
                    CType(i_sh.Cells(targetcell(0), targetcell(1)), Excel.Range).Value = m_uebertragsliste(i_posGAEB)
                Else
                    CType(i_sh.Cells(targetcell(0), targetcell(1)), Excel.Range).Value = 0.0
                End If

                i_sh.Protect()
            End With

        End If


    End Sub

    ''' <summary>
    ''' Löscht Übertragsformel in der gegebenen Zelle, wenn sich die Formel auf eine LV-Position bezieht
    ''' </summary>
    ''' <param name="i_cell">Zelle vom Typ LV-Positionsnummer</param>
    ''' <param name="i_sh">Arbeitsblatt</param>
    ''' <remarks></remarks>
    Private Sub LöscheÜbertrag(ByVal i_cell As Excel.Range, ByVal i_sh As Excel.Worksheet)

        ' Clearing writes 0.0 instead of emptying the cell, and does so whether or not a list is
        ' set.
        If (Benutzereinstellungen.GetInstance.ÜbertragsVersion() = False) Then

            Exit Sub

        End If

        Dim targetcell As Integer()

        targetcell = m_layout.GetZelleFürÜbertrag(i_cell)

        If targetcell(0) > 0 AndAlso targetcell(1) > 0 Then

            With i_sh
                i_sh.Unprotect()
                CType(i_sh.Cells(targetcell(0), targetcell(1)), Excel.Range).Value = 0.0
                i_sh.Protect()
            End With

        End If

    End Sub


End Class
