''' <summary>
''' A dialog that builds an ordered list of Excel measurement files in a grid, checks each file's
''' stored number against its row, and collects project, contractor, folder and formatter settings
''' for an import. Load reads the cell positions from a layout. Double-clicking a row picks one
''' file, and the auto-fill button derives the rest from the first path. Each file read records its
''' row number in the LV and RL combo boxes when the matching sheet exists. The grid is kept ending
''' in one placeholder row. The start button validates the grid, copies the paths into m_aufmaße and
''' hides the form, after which callers read the results through the Get functions.
''' </summary>
Public Class frmImport

    Dim row0() As String = {"1", "[Doppelklicken zur Dateiauswahl]", ""}
    ''' <summary>
    ''' Set only by btnStart_Click; until then GetAufmaßArray returns Nothing.
    ''' </summary>
    Dim m_aufmaße() As String

    ''' <summary>
    ''' Each pair holds the row in index 0 and the column in index 1, as passed to LeseWert; all
    ''' five are replaced in Load.
    ''' </summary>
    Dim m_zelleAN1(1) As Integer
    Dim m_zelleAN2(1) As Integer
    Dim m_zelleBV1(1) As Integer
    Dim m_zelleBV2(1) As Integer
    Dim m_zelleAufmaßNr(1) As Integer

    ''' <summary>
    ''' Starts as an OZFormatter90 in Load and is replaced only through btnFormat_Click.
    ''' </summary>
    Dim m_formatter As OZFormatter

    Private Sub frmGesamt_Load(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
            Handles MyBase.Load

        ' The cell coordinates come from the old measurement template's layout XML, so a different
        ' template moves every cell read below.
        Dim layout As AufmaßLayout = AufmaßLayout.XMLDeserialize(g_ExcelApplication.GetAltesAufmaßVorlageXML)
        Dim AN1 As AufmaßLayout.Zellbereich = layout.GetZellBereich(AufmaßLayout.ZellArt.Auftragnehmer1)
        Dim AN2 As AufmaßLayout.Zellbereich = layout.GetZellBereich(AufmaßLayout.ZellArt.Auftragnehmer2)
        Dim BV1 As AufmaßLayout.Zellbereich = layout.GetZellBereich(AufmaßLayout.ZellArt.Bauvorhaben1)
        Dim BV2 As AufmaßLayout.Zellbereich = layout.GetZellBereich(AufmaßLayout.ZellArt.Bauvorhaben2)
        Dim AufmaßNr As AufmaßLayout.Zellbereich = layout.GetZellBereich(AufmaßLayout.ZellArt.AufmaßNummer)

        m_zelleAN1 = {AN1.StartZeile, AN1.StartSpalte}
        ' The second contractor and project lines use the end row of their range, while the first
        ' lines and the number use the start row.
        m_zelleAN2 = {AN2.EndZeile, AN2.StartSpalte}
        m_zelleBV1 = {BV1.StartZeile, BV1.StartSpalte}
        m_zelleBV2 = {BV2.EndZeile, BV2.StartSpalte}
        m_zelleAufmaßNr = {AufmaßNr.StartZeile, AufmaßNr.StartSpalte}

        ' The default save folder is the user's Documents folder; picking a file later switches it
        ' to that file's folder.
        txtOrdner.Text = Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToString
        fbdSpeicherort.SelectedPath = txtOrdner.Text

        dgvTabelle.Rows.Clear()
        dgvTabelle.Rows.Add(row0)
        ToolTip1.SetToolTip(btnAutomFuellen, "Füllt die Tabelle automatisch aus, wenn die erste Datei" + vbNewLine + _
                            "ausgewählt ist und die folgenden Dateinamen sich nur" + vbNewLine + _
                            "durch die Aufmaßnummer von der ersten unterscheiden.")
        ' Both lists are still empty here, so this fills each with only its empty entry and
        ' selects it.
        LöscheComboBoxen(0)

        ' The Stromkreis option is shown only when the user setting enables it, and it is then
        ' preset to checked.
        cbxStromkreis.Visible = Benutzereinstellungen.GetInstance.StromkreisVersion
        cbxStromkreis.Checked = Benutzereinstellungen.GetInstance.StromkreisVersion

        m_formatter = New OZFormatter90
        AktualisiereFormatlabel()

    End Sub

    ''' <summary>
    ''' A formatter of any other type leaves the label text as it was.
    ''' </summary>
    Private Sub AktualisiereFormatlabel()
        If TypeOf m_formatter Is OZFormatter90 Then
            txtFormat.Text = "GAEB DA1990, Format: " + m_formatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_formatter Is OZFormatter2000 Then
            txtFormat.Text = "GAEB DA2000, Format: " + m_formatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_formatter Is OZFormatter2000XML Then
            txtFormat.Text = "GAEB DA2000 XML, Format: " + m_formatter.GetShortMaskStringGAEB
        End If
    End Sub


    ' Füllt die Tabelle automatisch aus
    Private Sub btnAutomFuellen_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) _
            Handles btnAutomFuellen.Click

        Dim aktuellerIndex As Integer
        Dim datei_links As String = ""
        Dim datei_rechts As String = ""
        Dim datei_aktuell As String = ""
        Dim Zahl_0_links As Integer
        Dim Zahl_0_rechts As Integer
        Dim Verzeichnis_Pos As Integer
        Dim istFehler As Boolean = False

        Try
            Me.Cursor = Cursors.WaitCursor

            ' Auto-fill needs row 1 chosen; its path is the pattern for all later file names.
            If dgvTabelle.Rows.Item(0).Cells(1).Value.ToString <> "[Doppelklicken zur Dateiauswahl]" Then ' Erster Eintrag
                datei_links = dgvTabelle.Rows.Item(0).Cells(1).Value.ToString.Replace("/", "\")
                ' Positions from InStrRev are 1-based and 0 when not found; a match at or before
                ' the last backslash lies in the folder part and is discarded below.
                Verzeichnis_Pos = InStrRev(datei_links, "\")

                ' Two patterns are tried: the last "1" for unpadded numbering and the last "01"
                ' for two-digit numbering. For "C:\A\Aufmass01.xls" (length 18), "1" is at 14,
                ' "01" at 13 and the last backslash at 5.
                Zahl_0_links = InStrRev(datei_links, "1")
                Zahl_0_rechts = InStrRev(datei_links, "01")

                If Zahl_0_links < Verzeichnis_Pos Then Zahl_0_links = 0
                If Zahl_0_rechts < Verzeichnis_Pos Then Zahl_0_rechts = 0

                ' With no usable number in the file name there is nothing to vary; the Finally
                ' block still restores the cursor.
                If Zahl_0_links + Zahl_0_rechts = 0 Then Exit Sub

                ' aktuellerIndex is the 1-based row number, and row aktuellerIndex - 1 is written.
                ' Row 1 is already given, so the loop starts at 2.
                aktuellerIndex = 1

                While Not istFehler
                    aktuellerIndex += 1

                    ' With the example path and index 2, the prefix "C:\A\Aufmass0" plus "2" plus
                    ' ".xls" gives "C:\A\Aufmass02.xls". At index 10 this gives "Aufmass010.xls".
                    If Zahl_0_links Then _
                        datei_rechts = datei_links.Substring(0, Zahl_0_links - 1) & _
                                       aktuellerIndex.ToString & _
                                       Microsoft.VisualBasic.Right(datei_links, Len(datei_links) - Zahl_0_links)
                    ' The padded variant replaces both characters of "01": index 2 gives
                    ' "Aufmass02.xls" and index 10 gives "Aufmass10.xls".
                    If Zahl_0_rechts Then
                        If aktuellerIndex < 10 Then
                            datei_aktuell = datei_links.Substring(0, Zahl_0_rechts - 1) & _
                            "0" & aktuellerIndex.ToString & _
                                           Microsoft.VisualBasic.Right(datei_links, Len(datei_links) - Zahl_0_rechts - 1)
                        Else
                            datei_aktuell = datei_links.Substring(0, Zahl_0_rechts - 1) & _
                            aktuellerIndex.ToString & _
                                           Microsoft.VisualBasic.Right(datei_links, Len(datei_links) - Zahl_0_rechts - 1)
                        End If

                    End If

                    Dim dateipfad As String

                    ' Both candidates are tried in turn. If both exist, the padded one is written
                    ' last and wins the row.
                    If datei_rechts <> "" Then ' ET links
                        dateipfad = Microsoft.VisualBasic.Right(datei_rechts, Len(datei_rechts) - InStrRev(datei_rechts, "\"))
                        dateipfad = datei_rechts.Substring(0, InStrRev(datei_rechts, "\") - 1) & "\" & dateipfad

                        ' Dir returns an empty string when no file matches.
                        If Dir(dateipfad) <> "" Then ' Datei existiert
                            Dim verbindung As New ADODBVerbindung(dateipfad)

                            Try
                                ' An unreadable or non-numeric number cell is ignored and leaves
                                ' the check column as it was.
                                If aktuellerIndex = Convert.ToInt16(verbindung.LeseWert(m_zelleAufmaßNr(0), m_zelleAufmaßNr(1))) Then
                                    ' This row exists because the previous pass, or the earlier
                                    ' manual pick of row 1, appended it.
                                    dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(2).Value = "JA"
                                Else
                                    dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(2).Value = "NEIN"
                                End If
                            Catch
                            End Try
                            dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(1).Value = dateipfad
                            Try
                                ' The Finally closes the connection even when reading the sheet
                                ' names fails.
                                FülleComboBoxen(aktuellerIndex - 1, verbindung.HatBlattName("LV"), verbindung.HatBlattName("RL"))
                            Finally
                                verbindung.Close()
                            End Try
                        End If
                    End If

                    If datei_aktuell <> "" Then ' ET rechts
                        dateipfad = Microsoft.VisualBasic.Right(datei_aktuell, Len(datei_aktuell) - InStrRev(datei_aktuell, "\"))
                        dateipfad = datei_aktuell.Substring(0, InStrRev(datei_aktuell, "\") - 1) & "\" & dateipfad

                        If Dir(dateipfad) <> "" Then
                            Dim verbindung As New ADODBVerbindung(dateipfad)

                            Try
                                If aktuellerIndex = Convert.ToInt16(verbindung.LeseWert(m_zelleAufmaßNr(0), m_zelleAufmaßNr(1))) Then
                                    dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(2).Value = "JA"
                                Else
                                    dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(2).Value = "NEIN"
                                End If
                            Catch
                            End Try
                            dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(1).Value = dateipfad
                            Try
                                FülleComboBoxen(aktuellerIndex - 1, verbindung.HatBlattName("LV"), verbindung.HatBlattName("RL"))
                            Finally
                                verbindung.Close()
                            End Try
                        End If
                    End If

                    ' The loop ends at the first row still holding the placeholder. A row already
                    ' filled by an earlier manual pick keeps the loop going even when no generated
                    ' file exists.
                    If dgvTabelle.Rows.Item(aktuellerIndex - 1).Cells(1).Value.ToString <> row0(1) Then
                        ' When the row just filled is the last one, a new numbered placeholder is
                        ' appended so the next pass has a row to write into.
                        If aktuellerIndex = dgvTabelle.Rows.Count Then
                            dgvTabelle.Rows.Add(row0)
                            dgvTabelle.Rows.Item(dgvTabelle.Rows.Count - 1).Cells(0).Value = dgvTabelle.Rows.Count.ToString
                        End If
                        Continue While
                    Else
                        istFehler = True
                    End If

                End While
            Else
                Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Es muss die erste Datei ausgewählt sein!", _
                                                                      Nachrichtensteuerung.NachrichtenStil.Fehler)
            End If
        Catch ex As Exception
            ' Unexpected errors go to the debug channel, not to the user; rows filled so far
            ' remain.
            Nachrichtensteuerung.GetInstance.SendeDebugNachricht(ex.Message, _
                                                                 "AutomatischFüllen", _
                                                                 Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            Me.Cursor = Cursors.Default
            dgvTabelle.Refresh()
        End Try

    End Sub

    Private Sub btnLeeren_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeeren.Click
        ' Rows are removed from the end so the remaining indices stay valid, and each removed row
        ' number is dropped from both lists.
        For i As Integer = dgvTabelle.Rows.Count - 1 To 1 Step -1
            dgvTabelle.Rows.Remove(dgvTabelle.Rows.Item(i))
            LöscheComboBoxen(i)
        Next
        ' Row 1 is kept but reset to the placeholder, so the grid again holds exactly one row.
        dgvTabelle.Rows.Item(0).SetValues(row0)
        LöscheComboBoxen(0)
    End Sub

    Public Function GetBauvorhaben() As String()
        Return {txtBV1.Text, txtBV2.Text}
    End Function
    Public Function GetAuftragnehmer() As String()
        Return {txtAN1.Text, txtAN2.Text}
    End Function

    Public Function GetSpeicherordner() As String
        Return txtOrdner.Text
    End Function

    Public Function GetProjektname() As String
        ' A blank or whitespace-only name falls back to "Projekt".
        If txtProjektname.Text.Trim = "" Then
            Return "Projekt"
        End If

        Return txtProjektname.Text
    End Function

    Public Function StromkreisImport() As Boolean
        Return cbxStromkreis.Checked
    End Function

    Public Function GetLVAufmaßNrIndex() As Integer
        ' The empty entry sits at index 0, so it maps to -1. Other results are positions in the
        ' list, which holds row numbers in the order they were added, not sorted.
        Return cbxNrLV.SelectedIndex - 1
    End Function

    Public Function GetRLAufmaßNrIndex() As Integer
        Return cbxNrRL.SelectedIndex - 1
    End Function

    Public Function GetFormatter() As OZFormatter
        Return m_formatter
    End Function


    Private Sub btnStart_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
            Handles btnStart.Click
        Dim i As Integer
        Dim nummernFalsch As Boolean = False

        ' A single row can only be the trailing placeholder. Setting DialogResult to None keeps a
        ' modal dialog open.
        If dgvTabelle.Rows.Count <= 1 Then
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Es sind keine Aufmaßdateien eingetragen!", _
                                                                  Nachrichtensteuerung.NachrichtenStil.Fehler)
            Me.DialogResult = Windows.Forms.DialogResult.None
            Exit Sub
        End If

        ' The last row is the placeholder, so it is skipped. Any placeholder before it is a gap in
        ' the numbering.
        For i = 0 To dgvTabelle.Rows.Count - 2
            If dgvTabelle.Rows.Item(i).Cells.Item(1).Value.ToString = row0(1) Then
                Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Bitte geben Sie die Aufmaßdateien lückenlos an!", _
                                                                      Nachrichtensteuerung.NachrichtenStil.Fehler)
                Me.DialogResult = Windows.Forms.DialogResult.None
                Exit Sub
            End If
            ' Only an explicit "NEIN" counts as a mismatch; rows whose number could not be read
            ' stay empty and pass.
            If dgvTabelle.Rows.Item(i).Cells.Item(2).Value.ToString = "NEIN" Then
                nummernFalsch = True
            End If
        Next

        If nummernFalsch Then ' Einige Aufmaßnummern sind falsch
            If Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Die Nummern einiger Aufmaße stimmen nicht mit den Vorgaben in der Tabelle überein. " + _
                                                                     "Beim Import werden diese falschen Aufmaßnummern entsprechend der Vorgabe in der " + _
                                                                     "Tabelle geändert. Soll der Import trotzdem gestartet werden?", _
                                                                     Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein Then
                Me.DialogResult = Windows.Forms.DialogResult.None
                Exit Sub
            End If
        End If

        ' Element i holds the file for measurement number i + 1.
        ReDim m_aufmaße(0 To dgvTabelle.Rows.Count - 2)
        For i = 0 To dgvTabelle.Rows.Count - 2
            m_aufmaße(i) = dgvTabelle.Rows.Item(i).Cells(1).Value.ToString
        Next
        ' The form is hidden rather than closed, so its controls and m_aufmaße stay readable by
        ' the caller.
        Me.Hide()
    End Sub


    Public Function GetAufmaßArray() As String()
        Return m_aufmaße
    End Function


    Private Sub btnAbbr_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) _
            Handles btnAbbr.Click
        ' Cancelling only hides the form; m_aufmaße keeps whatever an earlier start stored.
        Me.Hide()
    End Sub

    Private Sub dgvTabelle_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvTabelle.CellDoubleClick
        Dim aufmaßdatei As String = ""
        Dim verbindung As ADODBVerbindung
        Dim fehlerListe As New List(Of String)

        ' A double-click on the column header reports row -1 and is ignored.
        If e.RowIndex >= 0 Then
            ofdAufmass.Filter = "Excel-Dateien (*.xls)|*.xls"
            ofdAufmass.Title = "Aufmaß-" & (e.RowIndex + 1).ToString & "-Datei auswählen"
            If ofdAufmass.ShowDialog() = DialogResult.OK Then
                aufmaßdatei = ofdAufmass.FileName
                verbindung = New ADODBVerbindung(aufmaßdatei)

                ' Each read below has its own Try, so one failing cell does not stop the others;
                ' the messages are collected and shown together at the end.
                Try
                    If Convert.ToInt16(verbindung.LeseWert(m_zelleAufmaßNr(0), m_zelleAufmaßNr(1))) <> e.RowIndex + 1 Then
                        dgvTabelle.Rows.Item(e.RowIndex).Cells(2).Value = "NEIN"
                    Else
                        dgvTabelle.Rows.Item(e.RowIndex).Cells(2).Value = "JA"
                    End If
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try

                dgvTabelle.Rows.Item(e.RowIndex).Cells(1).Value = aufmaßdatei
                Try
                    FülleComboBoxen(e.RowIndex, verbindung.HatBlattName("LV"), verbindung.HatBlattName("RL"))
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try
                ' Picking a file for the trailing placeholder row appends a new numbered
                ' placeholder.
                If e.RowIndex = dgvTabelle.Rows.Count - 1 Then
                    dgvTabelle.Rows.Add(row0)
                    dgvTabelle.Rows.Item(dgvTabelle.Rows.Count - 1).Cells(0).Value = dgvTabelle.Rows.Count.ToString
                End If


                Try
                    ' These fields are filled only while empty, so the first picked file supplies
                    ' them; line feeds become spaces. Setting txtBV1 also regenerates the project
                    ' name through txtBV1_TextChanged.
                    If txtBV1.Text.Trim = "" Then txtBV1.Text = verbindung.LeseWert(m_zelleBV1(0), m_zelleBV1(1)).ToString.Replace(Chr(10), " ") ' BV1
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try

                Try
                    If txtBV2.Text.Trim = "" Then txtBV2.Text = verbindung.LeseWert(m_zelleBV2(0), m_zelleBV2(1)).ToString.Replace(Chr(10), " ") ' BV2
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try

                Try
                    If txtAN1.Text.Trim = "" Then txtAN1.Text = verbindung.LeseWert(m_zelleAN1(0), m_zelleAN1(1)).ToString.Replace(Chr(10), " ") 'AN1
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try

                Try
                    If txtAN2.Text.Trim = "" Then txtAN2.Text = verbindung.LeseWert(m_zelleAN2(0), m_zelleAN2(1)).ToString.Replace(Chr(10), " ") 'AN2
                Catch ex As Exception
                    fehlerListe.Add(ex.Message)
                End Try

                verbindung.Close()

                ' The save folder follows the folder of the most recently picked file.
                txtOrdner.Text = IO.Path.GetDirectoryName(ofdAufmass.FileName)
                fbdSpeicherort.SelectedPath = txtOrdner.Text
                ' Trailing placeholder rows left by earlier deletions are trimmed.
                GridKonsistentHalten()

                If fehlerListe.Count > 0 Then
                    Nachrichtensteuerung.GetInstance.SendeNutzerFehlerlisteNachricht("Folgende Fehler wurden ignoriert:", _
                                                                                     fehlerListe, Nothing)
                End If
            End If
        End If

    End Sub

    Private Sub btnLoeschen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoeschen.Click
        For Each zeile As DataGridViewRow In dgvTabelle.SelectedRows
            ' Selected rows become placeholders but keep their row number; only trailing ones are
            ' removed afterwards.
            zeile.SetValues(zeile.Index + 1, row0(1), row0(2))
            LöscheComboBoxen(zeile.Index)
        Next

        GridKonsistentHalten()
    End Sub


    ''' <summary>
    ''' Removes row number index + 1 from both lists, first moving a list's selection to its empty
    ''' entry if that number was selected.
    ''' </summary>
    Private Sub LöscheComboBoxen(ByVal index As Integer)
        ' When neither list holds more than its empty entry, both lists are rebuilt with only
        ' their empty entries. Both counts decide this.
        If cbxNrLV.Items.Count <= 1 AndAlso cbxNrRL.Items.Count <= 1 Then
            cbxNrLV.Items.Clear()
            cbxNrRL.Items.Clear()
            cbxNrLV.Items.Add("Leeres LV")
            cbxNrRL.Items.Add("Leere RL")
            cbxNrRL.SelectedIndex = 0
            cbxNrLV.SelectedIndex = 0
            Exit Sub
        End If
        If cbxNrRL.Text = CStr(index + 1) Then cbxNrRL.SelectedIndex = 0
        If cbxNrLV.Text = CStr(index + 1) Then cbxNrLV.SelectedIndex = 0
        cbxNrLV.Items.Remove(CStr(index + 1))
        cbxNrRL.Items.Remove(CStr(index + 1))
    End Sub


    ''' <summary>
    ''' Adds row number index + 1 to a list only when the file has that sheet; the Contains check
    ''' avoids duplicates when a row is picked again.
    ''' </summary>
    Private Sub FülleComboBoxen(ByVal index As Integer, ByRef i_hatLV As Boolean, ByRef i_hatRL As Boolean)
        If i_hatLV Then
            If Not cbxNrLV.Items.Contains(CStr(index + 1)) Then
                cbxNrLV.Items.Add(CStr(index + 1))
            End If
        End If
        If i_hatRL Then
            If Not cbxNrRL.Items.Contains(CStr(index + 1)) Then
                cbxNrRL.Items.Add(CStr(index + 1))
            End If
        End If
    End Sub

    Private Sub GridKonsistentHalten()
        ' Walks back from the second-to-last row and removes placeholders until the first filled
        ' row. The last row is never removed, so one placeholder always remains.
        For i As Integer = dgvTabelle.Rows.Count - 2 To 0 Step -1
            If dgvTabelle.Rows.Item(i).Cells(1).Value.ToString <> row0(1) Then
                Exit For
            End If
            dgvTabelle.Rows.Remove(dgvTabelle.Rows.Item(i))
            LöscheComboBoxen(i)
        Next
        ' Renumbers the remaining last row to match the row count after removals.
        dgvTabelle.Rows.Item(dgvTabelle.Rows.Count - 1).Cells(0).Value = dgvTabelle.Rows.Count
    End Sub

    Private Sub btnOrdner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOrdner.Click
        ' Cancelling the folder dialog leaves the folder unchanged.
        If fbdSpeicherort.ShowDialog() = DialogResult.OK Then
            txtOrdner.Text = fbdSpeicherort.SelectedPath
        End If
    End Sub

    Private Sub txtBV1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBV1.TextChanged
        ' Any change to the first project line overwrites the project name, including a name typed
        ' by hand.
        txtProjektname.Text = KonvertiereInOrdnername(txtBV1.Text)
    End Sub
    Private Sub txtProjektname_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtProjektname.Validating
        ' A name typed by hand is passed through the same folder-name conversion when the box is
        ' validated.
        txtProjektname.Text = KonvertiereInOrdnername(txtProjektname.Text)
    End Sub


    Private Sub btnFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFormat.Click
        Dim formatForm As New frmOptions
        formatForm.Initialize()
        ' The options form is prefilled from the current formatter. On OK a new formatter is built
        ' from the chosen options; on cancel the current one stays.
        m_formatter.FülleOptionenForm(formatForm, False)
        If formatForm.ShowDialog(Me.Owner) = Windows.Forms.DialogResult.OK Then
            m_formatter = Nothing
            m_formatter = OZFormatterFabrik.NewOZFormatter(formatForm)
            AktualisiereFormatlabel()
        End If
    End Sub
End Class
