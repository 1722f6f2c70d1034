Imports System.Windows.Forms

Partial Public Class AufmaßOffen
    Inherits Aufmaß

    ''' <summary>
    ''' Cell locking only takes effect while a sheet is protected, and a protected sheet's Locked
    ''' flags cannot be changed. So each sheet is unprotected, adjusted and protected again, and the
    ''' workbook protection is lifted around the whole pass.
    ''' </summary>
    Public Sub UpdateWorkbookSperrung()
        'Aktualisiert den Schutzstatus der Datei

        Dim LöschBereiche As String() = m_layout.GetLöschBereiche()
        Dim FormelBereiche As String() = m_layout.GetFormelBereiche()

        'Arbeitsmappe entsperren
        m_wb.Unprotect()

        'Wenn das Aufmaß final ist, könnende die 'LöschBereiche' nicht mehr gelöscht werden. Das wird durch sperren des Bereichs verhindert
        If Me.Abgeschlossen = True Then
            ' The deletable ranges are applied to every sheet, including sheet 1. Formula ranges
            ' are applied to sheet 1 only.
            For i As Integer = 1 To m_wb.Sheets.Count
                'Arbeitsblatt entsperren
                m_wb.Sheets(i).Unprotect
                For Each str As String In LöschBereiche
                    ' Empty entries in the layout list are skipped. Addresses Excel rejects are
                    ' ignored silently, so one bad entry does not stop the rest.
                    If str <> "" Then
                        Try
                            m_wb.Sheets(i).Range(str).Locked = True
                        Catch ex As Exception

                        End Try
                    End If
                Next
                'Formelbereiche sperren, aber nur im InfoBlatt
                If i = 1 Then
                    For Each str As String In FormelBereiche
                        If str <> "" Then
                            Try
                                m_wb.Sheets(i).Range(str).Locked = True
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
                'Arbeitsblatt schützen
                m_wb.Sheets(i).Protect()
            Next
        Else
            For i As Integer = 1 To m_wb.Sheets.Count
                'Arbeitsblatt entsperren
                m_wb.Sheets(i).Unprotect
                For Each str As String In LöschBereiche
                    If str <> "" Then
                        Try
                            ' When not closed, deletable ranges become editable again after the
                            ' sheet is protected.
                            m_wb.Sheets(i).Range(str).Locked = False
                        Catch ex As Exception

                        End Try
                    End If
                Next
                'Formelbereiche entsperren, aber nur im InfoBlatt
                If i = 1 Then
                    For Each str As String In FormelBereiche
                        If str <> "" Then
                            Try
                                m_wb.Sheets(i).Range(str).Locked = False
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
                'Arbeitsblatt schützen
                m_wb.Sheets(i).Protect()
            Next
        End If

        'Arbeitsmappe schützen
        m_wb.Protect()
    End Sub

    Public Sub BlaetterNummerieren(ByVal i_startblatt As Integer)
        'Nummeriert alle Blätter in der Datei ab dem Startblatt 'i_startblatt' durch.
        BlaetterNummerieren(m_wb, i_startblatt)
    End Sub

    Public Shared Sub BlaetterNummerieren(ByRef i_wb As Microsoft.Office.Interop.Excel.Workbook, ByVal i_startblatt As Integer)
        'Nummeriert alle Blätter in der Datei ab dem Startblatt 'i_startblatt' durch.

        Dim Anzahl As Integer 'Anzahl Blätter die durchnummeriert werden
        ' The sheet renaming below ends with Clipboard.Clear, so the current content is saved
        ' first. If reading fails, Inhalt stays Nothing and the restore at the end fails silently.
        Dim Inhalt As System.Windows.Forms.IDataObject = Nothing 'Während dieses Sheets wird die Zwischenablage leergeräumt
        Dim HöchsteNummer As Integer
        Dim ZielBlattNummer As Integer
        Dim Nummer As Integer

        Anzahl = i_wb.Sheets.Count

        With Nachrichtensteuerung.GetInstance()
            .SendeDebugNachricht("AufmaßOffen BlaetterNummerieren", i_startblatt.ToString, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End With

        Try
            Inhalt = Clipboard.GetDataObject()
        Catch ex As Exception
        End Try
        i_wb.Unprotect()

        ' Excel rejects a name already held by another sheet, so the renaming order matters. Going
        ' from last to first works when numbers rise. Example: sheets named 1, 2, 3 with start 2
        ' become 4, 3, 2 in that order with no clash.
        Try
            '1. Versuch: vorhandene Nummern hochzählen
            Nummer = Anzahl
            Do Until Nummer < 1
                'Heraufstufen bis andere Zahl erreicht --> Gesamtzahl durchlaufen
                With CType(i_wb.Sheets(Nummer), Microsoft.Office.Interop.Excel.Worksheet)
                    'Wenn vorhandene Nummern größer werden (bis Grenze erreicht wird) bis eine Ziffer größer als die Anzahl der Blätter...
                    ZielBlattNummer = Nummer + i_startblatt - 1
                    .Name = ZielBlattNummer.ToString
                End With
                Nummer -= 1
            Loop
        Catch ex As Exception
            ' Going from first to last handles falling numbers, where the first pass hits a clash.
            ' Example: sheets named 2, 3, 4 with start 1. The first pass fails renaming sheet 3 to
            ' "3", and this pass gives 1, 2, 3.
            Try
                '2. Versuch: fortlaufende Zahlen von 1 bis zur Anzahl der Blätter in aktuelle Reihenfolge eintragen
                HöchsteNummer = Anzahl
                Nummer = 1
                Do Until Nummer > HöchsteNummer
                    'Heraufstufen bis andere Zahl erreicht --> Gesamtzahl durchlaufen
                    With CType(i_wb.Sheets(Nummer), Microsoft.Office.Interop.Excel.Worksheet)
                        ZielBlattNummer = Nummer + i_startblatt - 1
                        .Name = ZielBlattNummer.ToString
                    End With
                    Nummer += 1
                Loop
            Catch
                'Zu mehr ist Anwender selbst in der Lage
                Throw New Exception("Die Blattnummerierung ist fehlerhaft. Bitte korrigieren Sie die" & _
                                    " Blattreihenfolge, schließen Sie Excel und öffnen Sie die Datei erneut.")
            End Try
        End Try
        i_wb.Protect()
        'Zwischenablage leeren
        Clipboard.Clear()

        'Zwischenablage wiederherstellen, geht nicht immer zuverlässig
        Try
            Clipboard.SetDataObject(Inhalt)
        Catch
        End Try
    End Sub

    Public Sub Schließen()
        'Schließt die Arbeitsmappe ohne zu speichern
        With m_logger
            .SendeDebugNachricht("AufmaßOffen Schließen", m_wb.Name, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End With
        m_wb.Close(False)
    End Sub

    Public Sub SpeichernUnter(ByRef i_speichername As String)
        With m_logger
            .SendeDebugNachricht("AufmaßOffen Speichern Unter ", i_speichername, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End With
        'Arbeitsmappe an neuem Ort ohne nachzufragen überschreibend speichern
        m_wb.SaveAs(i_speichername, Microsoft.Office.Interop.Excel.XlWindowState.xlNormal)
    End Sub

    Public Sub Speichern()
        'Speichert die Arbeitsmappe ohne nachzufragen
        With m_logger
            .SendeDebugNachricht("AufmaßOffen Speichern", m_wb.Name, Nachrichtensteuerung.NachrichtenStil.Hinweis)
        End With
        m_wb.Save()
    End Sub

    Public Function NeuesBlatt(ByRef i_warnung As Boolean, Optional ByVal i_löschen As Boolean = True) As KopierResultat
        'Fügt am Ende des Aufmaßes ein neues leeres Aufmaßblatt ein und kopiert die Ganzpositions-Formeln ins Aufmaßblatt.
        'Rückgabe:
        'Kopierresultat

        If Me.BlätterGesperrt Then
            m_logger.SendeNutzerNachricht("Das Erstellen neuer Aufmaßblätter ist blockiert, da dieses oder ein " & _
                                          "neueres Aufmaß gesperrt sind.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return KopierResultat.Stopp
        End If

        Dim Ergebnis As KopierResultat = KopierResultat.NichtSpeichern
        Dim neueNummer As Integer
        Dim LastBlattNr As Integer
        Dim startblatt As Integer

        neueNummer = Me.GetBlattZahl() 'Monatszahl

        ' Sheet 1 must carry a numeric name. If it does not, numbering continues from 1.
        Try
            'Startblatt feststellen
            startblatt = CInt(CType(m_wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Name)
        Catch
            m_logger.SendeDebugNachricht("Neues Blatt", "StartBlatt konnte nicht ermittelt werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
            startblatt = 1
        End Try

        'Arbeitsmappe entsperren
        m_wb.Unprotect()

        ' Sheet 1 is copied after the sheet at index neueNummer. Excel leaves the copy active, and
        ' ActiveSheet below relies on that.
        Ergebnis = WorksheetKopieren(1, neueNummer, False, i_warnung) 'Aufmaßdatei

        'Wenn Kopieren fehlschlägt
        If Ergebnis = KopierResultat.Stopp Then
            m_wb.Protect()
            Return Ergebnis
        End If

        With CType(m_wb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            ' This follows the BlaetterNummerieren scheme, where index n carries name n +
            ' startblatt - 1. The copy sits at index neueNummer + 1.
            .Name = (neueNummer + startblatt).ToString()

            'Arbeitsblatt entsperren
            .Unprotect()

            Dim cellstring As String = ""

            'Zellinhalt löschen
            If i_löschen = True Then
                Dim LöschBereiche As String() = m_layout.GetLöschBereiche()

                For Each cellstring In LöschBereiche
                    If cellstring <> "" Then
                        With .Range(cellstring)
                            .ClearContents()
                            .Font.ColorIndex = 1 'Schriftfarbe auf schwarz setzen
                            .ClearComments()
                        End With
                    End If
                Next
            End If

            'Formeln einfügen
            Dim FormelBereiche As String() = m_layout.GetFormelBereiche()

            ' Here a non-numeric sheet 1 name skips all formulas silently, unlike startblatt
            ' above.
            Try
                'Letztes Blatt für Verweis bestimmen
                LastBlattNr = CInt(CType(m_wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Name)

                For Each cellstring In FormelBereiche
                    If cellstring <> "" Then
                        With .Range(cellstring)
                            'Zellinhalt löschen, anschließend sperren und neue Formel einfügen
                            .Locked = True
                            .ClearContents()
                            ' Each cell mirrors the same address on sheet 1. The IF shows an empty
                            ' cell as blank instead of 0. Example: with "C5" and sheet 1 named
                            ' "1", the formula is =if('1'!C5<>"",'1'!C5,"").
                            .Formula = "=if('" & LastBlattNr.ToString & "'!" & cellstring & "<>""""," & "'" & LastBlattNr.ToString & "'!" & cellstring & ",""""" & ")"
                        End With
                    End If
                Next
            Catch ex As Exception

            End Try

            'Arbeitsblatt schützen
            .Protect()

            'Undo-Option löschen
            GlobaleVariablen.g_ExcelApplication.CutCopyMode = False
        End With

        'Nummerierung prüfen
        BlattfehlerMarkieren(CType(m_wb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet))

        'Arbeitsmappe schützen
        m_wb.Protect()

        'Undo-Option löschen
        GlobaleVariablen.g_ExcelApplication.CutCopyMode = False

        Me.BLATTFLAG = True

        ' Speichern means the workbook had to be saved and reopened to make the copy.
        Return Ergebnis
    End Function

    Public Function BlattKopieren(ByRef i_formatter As OZFormatter) As KopierResultat
        'Kopiert ein Aufmaßblatt an eine ausgewählte Stelle im Aufmaß.
        Dim Auswahl As Integer

        Dim Liste As New List(Of String)
        ' Index 1 is left out, so list position k stands for sheet k + 2.
        For i As Integer = 2 To m_wb.Sheets.Count
            'In der Liste alle bereits vorhandenen Blätter aufführen mit Ausnahme des ersten (Info-Blatt)
            Liste.Add(CType(m_wb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
        Next

        'Letzten Eintrag festlegen (letztes Blatt + 1)
        Liste.Add((CInt(CType(m_wb.Sheets(m_wb.Sheets.Count), Microsoft.Office.Interop.Excel.Worksheet).Name) + 1).ToString)

        'Formular zur Auswahl des Zielblattes anzeigen
        Dim myDialog As New frmBlattKopieren(Liste, CType(m_wb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Index - 1)

        If myDialog.ShowDialog() = DialogResult.Cancel Then
            ' Cancel returns the default KopierResultat value.
            Exit Function
        End If

        ' This converts the list position back to a sheet index. The dialog's preselection, active
        ' index - 1, maps to the slot just after the active sheet.
        Auswahl = myDialog.cbxAuswahl.SelectedIndex + 2
        Dim MengenKopieren As Boolean = myDialog.cbxMengenKopieren.Checked

        Dim ergebnis As KopierResultat = BlattAnStelleKopieren(CType(m_wb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Index, _
                                                               Auswahl, i_formatter, True, MengenKopieren)

        'Wenn Kopieren gestoppt wurde
        If ergebnis = KopierResultat.Stopp Then
            Return ergebnis
        End If

        'Aktives Sheet auf das kopierte Sheet umleiten
        CType(m_wb.Sheets(Auswahl), Microsoft.Office.Interop.Excel.Worksheet).Activate()

        'Blätter nummerieren
        Me.BlaetterNummerieren(Me.GetStartBlattAusWorkbook())

        'Zwischensumme neu berechnen
        Me.Zwischensumme(i_formatter, False)

        Return ergebnis
    End Function

    Private Function WorksheetKopieren(ByRef i_startnr As Integer, ByRef i_zielnr As Integer, _
                                   ByRef i_vor As Boolean, ByRef i_warnung As Boolean) As KopierResultat

        If Me.BlätterGesperrt Then
            m_logger.SendeNutzerNachricht("Das Erstellen neuer Aufmaßblätter ist blockiert, da dieses oder ein " & _
                                          "neueres Aufmaß gesperrt sind.", Nachrichtensteuerung.NachrichtenStil.Fehler)
            Return KopierResultat.Stopp
        End If

        ' If the copy fails, the workbook is saved, closed and reopened from its full path, then
        ' the copy is retried once. A second failure is not caught. m_wb is replaced, so any
        ' earlier reference to the old workbook is stale.
        Try
            If i_vor = True Then
                CType(m_wb.Sheets(i_startnr), Microsoft.Office.Interop.Excel.Worksheet).Copy(m_wb.Sheets(i_zielnr))
            Else
                CType(m_wb.Sheets(i_startnr), Microsoft.Office.Interop.Excel.Worksheet).Copy(, m_wb.Sheets(i_zielnr))
            End If

            Me.BLATTFLAG = True

            Return KopierResultat.NichtSpeichern
        Catch

            'Wenn nicht gespeichert ist
            If i_warnung = True Then
                If m_logger.ErwarteNutzerAntwort("Die Datei muss erst gespeichert werden, ehe das Arbeitsblatt hinzugefügt werden kann. " & _
                                                 "Soll die Datei jetzt gespeichert werden?", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                    Return KopierResultat.Stopp
                End If
            End If

            'Aktuellen Dateinamen sichern
            Dim str_temp As String = m_wb.FullName

            'Datei speichern, schließen und neu laden
            m_wb.Save()
            m_wb.Close()
            m_wb = GlobaleVariablen.g_ExcelApplication.Workbooks.Open(str_temp)

            'Arbeitsblatt wieder kopieren
            If i_vor = True Then
                CType(m_wb.Sheets(i_startnr), Microsoft.Office.Interop.Excel.Worksheet).Copy(m_wb.Sheets(i_zielnr))
            Else
                CType(m_wb.Sheets(i_startnr), Microsoft.Office.Interop.Excel.Worksheet).Copy(, m_wb.Sheets(i_zielnr))
            End If

            Me.BLATTFLAG = True

            Return KopierResultat.Speichern
        End Try
    End Function

    Private Function BlattAnStelleKopieren(ByRef i_startnr As Integer, _
                                 ByVal i_zielnr As Integer, _
                                 ByRef i_formatter As OZFormatter, _
                                 ByRef i_warnung As Boolean, _
                                 ByRef i_mengenKopieren As Boolean) As KopierResultat
        'Kopiert ein Blatt, wobei es immer vor dem übergebenen 'i_zielnr' eingefügt wird.

        'Das Blatt wird kopiert
        Dim ergebnis As KopierResultat
        m_wb.Unprotect()
        ' In both branches the copy ends up at index i_zielnr. Either it is appended after the
        ' last sheet or placed before i_zielnr. The code below and BlattKopieren rely on that.
        If i_zielnr > m_wb.Sheets.Count Then
            ergebnis = WorksheetKopieren(i_startnr, i_zielnr - 1, False, i_warnung)
        Else
            ergebnis = WorksheetKopieren(i_startnr, i_zielnr, True, i_warnung)
        End If

        'Wenn Kopieren gestoppt wurde
        If ergebnis = KopierResultat.Stopp Then
            m_wb.Protect()
            Return ergebnis
        End If

        ' Only the quantity cells of the copy are cleared. Everything else is kept from the source
        ' sheet.
        If i_mengenKopieren = False Then
            'Daten löschen
            With CType(m_wb.Sheets(i_zielnr), Microsoft.Office.Interop.Excel.Worksheet)
                .Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.AufmaßMenge)).ClearContents()
                .Range(m_layout.GetRangeString(AufmaßLayout.ZellArt.AufmaßMenge)).ClearComments()
            End With
        End If

        Me.DIRTYFLAG = True

        m_wb.Protect()
        m_wb.Application.CutCopyMode = False
        Return ergebnis
    End Function

End Class
