' Dialog for viewing and editing a project's properties: the contractor and site fields, the
' starting sheet number, the discount, the numbering format, the linked LV and RL files, and the
' ordered list of Aufmaß files. The constructor takes the Projekt and prepares a frmOptions
' instance. Load copies the project's values into the controls, and GridFüllen lists the Aufmaße.
' The context-menu handlers and the LV/RL buttons change the project as soon as they run. Header
' fields, the format and the sheet number are written back only in btnOK_Click. The discount is
' written back when its text box is validated.
Imports System.IO
Imports System.ComponentModel

Public Class frmProjektEigenschaften

    ''' <summary>
    ''' Project being edited, passed in by the caller; every handler reads from and writes to this
    ''' one object.
    ''' </summary>
    Private m_projekt As Projekt
    ''' <summary>
    ''' Options dialog created once, so a format chosen in btnFormat_Click is still available when
    ''' btnOK_Click applies it.
    ''' </summary>
    Private m_frmOptionenForm As frmOptions
    ''' <summary>
    ''' Set when the options dialog is confirmed, so the formatter is replaced only if the user
    ''' actually opened and accepted it.
    ''' </summary>
    Private blnFormatÄnderung As Boolean = False
    Private m_lvPfad As String = ""
    Private m_rlPfad As String = ""
    ''' <summary>
    ''' Starting sheet number at construction; btnOK_Click subtracts it from the new value to get
    ''' the renumbering offset.
    ''' </summary>
    Private m_StartBlattAlt As Integer

    Public Sub New(ByRef i_projekt As Projekt)

        InitializeComponent()
        m_projekt = i_projekt
        ' The options form is filled from the project's current formatter, so an unchanged
        ' confirmation keeps the existing settings.
        m_frmOptionenForm = New frmOptions
        m_frmOptionenForm.Initialize()
        m_projekt.GetFormatter.FülleOptionenForm(m_frmOptionenForm, False)
        m_StartBlattAlt = m_projekt.Startblatt

    End Sub

    ''' <summary>
    ''' Owner-drawn tab headers: each label is drawn in black, 6 pixels from the left edge and
    ''' centred vertically.
    ''' </summary>
    Private Sub TabControl1_DrawItem(ByVal sender As Object, _
                    ByVal e As System.Windows.Forms.DrawItemEventArgs) _
                    Handles TabControl1.DrawItem

        Dim tabControl As TabControl = CType(sender, TabControl)

        ' Get the item from the collection. 
        Dim g As Graphics = e.Graphics
        Dim tabName As String = tabControl.TabPages(e.Index).Text
        Dim szText As SizeF = g.MeasureString(tabName, tabControl.Font)

        Dim nX As Integer = e.Bounds.Left + 6
        ' Example: bounds height 20 and text height 13 give Top + 3.5; CInt rounds half to even,
        ' so the text starts 4 pixels down.
        Dim nY As Integer = CInt(e.Bounds.Top + (e.Bounds.Height - szText.Height) / 2)

        ' Draw the string.
        g.DrawString(tabName, tabControl.Font, Brushes.Black, nX, nY)

    End Sub

    Private Sub frmProjektEigenschaften_Load(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles MyBase.Load

        ' Column 3 holds the Abgeschlossen value that GridFüllen adds only when this setting is
        ' on, so it is hidden otherwise.
        If Benutzereinstellungen.GetInstance.KommentareSiemens = False Then
            dgvTabelle.Columns(3).Visible = False
        End If

        txtAN1.Text = m_projekt.AN1
        txtAN2.Text = m_projekt.AN2
        txtBV1.Text = m_projekt.BV1
        txtBV2.Text = m_projekt.BV2
        nudStartBlatt.Value = m_projekt.Startblatt
        txtRabatt.Text = m_projekt.Rabatt.ToString("0.00")

        ' The prefix depends on the formatter's runtime type; for any other type the text box
        ' keeps its designer text.
        If TypeOf m_projekt.GetFormatter Is OZFormatter90 Then
            txtFormat.Text = "GAEB DA1990, Format: " & m_projekt.GetFormatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_projekt.GetFormatter Is OZFormatter2000 Then
            txtFormat.Text = "GAEB DA2000, Format: " & m_projekt.GetFormatter.GetShortMaskStringGAEB
        ElseIf TypeOf m_projekt.GetFormatter Is OZFormatter2000XML Then
            txtFormat.Text = "GAEB DA2000 XML, Format: " & m_projekt.GetFormatter.GetShortMaskStringGAEB
        End If

        ' Only the file name part of the stored paths is shown, not the directory.
        txtLVDatei.Text = WorksheetFunktionen.ExtrahiereDateiName(m_projekt.GetLVPfad)
        txtRLDatei.Text = WorksheetFunktionen.ExtrahiereDateiName(m_projekt.GetRLPfad())

        txtProjektname.Text = m_projekt.ProjektName

        GridFüllen(0)
        txtSpeicherort.Text = m_projekt.Pfadname

        ' With this setting on, the labels and the discount field are switched to the alternate
        ' layout and made visible.
        If Benutzereinstellungen.GetInstance.KommentareSiemens = True Then

            lblBV1.Text = "Gebäude:"
            lblBV2.Text = "Bearbeiter:"
            lblBV2.Visible = True

            lblAN1.Text = "Nr. Bestellung:"
            lblAN2.Text = "Nr. Projekt:"
            lblAN2.Visible = True

            lblRabatt.Visible = True
            txtRabatt.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the project's Aufmaß list, numbering the rows from 1, then selects
    ''' the row at i_index.
    ''' </summary>
    Private Sub GridFüllen(ByVal i_index As Integer)

        If Benutzereinstellungen.GetInstance.KommentareSiemens = True Then

            ' Object array so the fourth cell can hold the Abgeschlossen value as it is rather
            ' than as text.
            Dim rowTmp(3) As Object
            Dim al As List(Of Aufmaß) = m_projekt.GetAufmaßeArray
            Dim anz As Integer = al.Count

            Me.dgvTabelle.Rows.Clear()

            For i As Integer = 0 To anz - 1

                rowTmp(0) = (i + 1).ToString
                rowTmp(1) = al(i).GetDateiname
                rowTmp(2) = al(i).GetAufmaßDatum
                rowTmp(3) = al(i).Abgeschlossen
                dgvTabelle.Rows.Add(rowTmp)

            Next

        Else

            Dim rowTmp(2) As String
            Dim al As List(Of Aufmaß) = m_projekt.GetAufmaßeArray
            Dim anz As Integer = al.Count

            Me.dgvTabelle.Rows.Clear()

            For i As Integer = 0 To anz - 1

                rowTmp(0) = (i + 1).ToString
                rowTmp(1) = al(i).GetDateiname
                rowTmp(2) = al(i).GetAufmaßDatum
                dgvTabelle.Rows.Add(rowTmp)

            Next

        End If

        ' An index past the end selects the last row instead, e.g. after deleting the last of
        ' three rows index 2 becomes row 1.
        If i_index < dgvTabelle.Rows.Count Then
            dgvTabelle.Rows(i_index).Selected = True
        Else
            dgvTabelle.Rows(dgvTabelle.Rows.Count - 1).Selected = True
        End If

    End Sub

    Private Sub btnFormat_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles btnFormat.Click

        If m_frmOptionenForm.ShowDialog() = DialogResult.OK Then

            ' The list indices 0, 1 and 2 map to the same three format labels that Load derives
            ' from the formatter type.
            Select Case m_frmOptionenForm.cbxNorm.SelectedIndex
                Case 0
                    txtFormat.Text = "GAEB DA1990, Format: " & m_frmOptionenForm.lblMaske.Text
                Case 1
                    txtFormat.Text = "GAEB DA2000, Format: " & m_frmOptionenForm.lblMaske.Text
                Case 2
                    txtFormat.Text = "GAEB DA2000 XML, Format: " & m_frmOptionenForm.lblMaske.Text
            End Select

            ' Set on every OK, even if the same format was chosen again.
            blnFormatÄnderung = True

        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles btnOK.Click

        ' The formatter is only swapped here, so cancelling this dialog leaves the format choice
        ' unapplied.
        If blnFormatÄnderung Then
            m_projekt.ÄndereFormatter(m_frmOptionenForm)
        End If

        m_projekt.AN1 = txtAN1.Text
        m_projekt.AN2 = txtAN2.Text
        m_projekt.BV1 = txtBV1.Text
        m_projekt.BV2 = txtBV2.Text
        m_projekt.Startblatt = Convert.ToInt32(nudStartBlatt.Value)
        ' Header fields are pushed to the project before renumbering; the discount is not written
        ' here because txtRabatt_Validating already stores it.
        m_projekt.AktualisiereANBV()

        ' Example: an old start sheet of 1 and a new one of 5 give an offset of 4; an offset of 0
        ' skips renumbering entirely.
        Dim i_offset As Integer = m_projekt.Startblatt - m_StartBlattAlt

        If i_offset <> 0 Then

            ' The warning is shown only when the project holds more than one Aufmaß.
            If m_projekt.GetAufmaßeArray.Count > 1 Then
                Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die Änderung der Blattnummer betrifft auch bereits abgeschlossene Aufmaße. Solche Änderungen bedürfen einer neuen Abrechnung.", _
                                                                      Nachrichtensteuerung.NachrichtenStil.Warnung)
            End If

            m_projekt.BlattnummernAktualisieren(i_offset)
        End If

    End Sub

    Private Sub dgvTabelle_MouseDown(ByVal sender As Object, _
                    ByVal e As System.Windows.Forms.MouseEventArgs) _
                    Handles dgvTabelle.MouseDown

        ' A right click opens the row context menu at the cursor, converted to grid coordinates.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim tmpPoint As Point = dgvTabelle.PointToClient(System.Windows.Forms.Cursor.Position)
            ctmÄndern.Show(CType(dgvTabelle, Control), tmpPoint)
        End If

    End Sub


    Private Sub itemEinfügenDanach_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles itemEinfügenDanach.Click

        Dim indexTmp As Integer

        ' Host alerts, redraw and events are switched off during the insert and are switched back
        ' on in Finally; an Exit Sub on a cancelled file dialog still runs Finally.
        g_ExcelApplication.DisplayAlerts = False
        g_ExcelApplication.ScreenUpdating = False
        g_ExcelApplication.EnableEvents = False

        Try

            For Each Row As DataGridViewRow In dgvTabelle.Rows
                If Row.Selected = True Then
                    Dim dlgTmp As New OpenFileDialog
                    dlgTmp.Filter = "Excel-Dateien (*.xls)|*.xls|Alle Dateien (*.*) |*.*"
                    dlgTmp.Title = "Einzufügende Aufmaßdatei auswählen"
                    dlgTmp.InitialDirectory = m_projekt.Pfadname()
                    If dlgTmp.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If
                    ' Row.Index + 2 is the 1-based position after the selected row, e.g. row index
                    ' 0 (position 1) inserts at position 2; the False flag goes with the "after"
                    ' case.
                    m_projekt.AufmaßEinfügenAnStelle(Row.Index + 2, False, Row.Cells(1).Value.ToString, dlgTmp.FileName)
                    indexTmp = Row.Index
                End If
            Next

            ' Reselects the row that was selected, so it stays selected after the refresh.
            GridFüllen(indexTmp)

        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Fehler beim Einfügen eines Aufmaßes: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            g_ExcelApplication.DisplayAlerts = True
            g_ExcelApplication.ScreenUpdating = True
            g_ExcelApplication.EnableEvents = True
            Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
        End Try

    End Sub

    Private Sub itemLöschen_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles itemLöschen.Click

        Dim indexTmp As Integer

        g_ExcelApplication.DisplayAlerts = False
        g_ExcelApplication.ScreenUpdating = False
        g_ExcelApplication.EnableEvents = False

        Try

            For Each Row As DataGridViewRow In dgvTabelle.Rows

                If Row.Selected = True Then

                    ' Checked against the grid, so the last remaining Aufmaß can never be deleted
                    ' from here.
                    If dgvTabelle.Rows.Count < 2 Then
                        Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Dieses Aufmaß ist das einzige Aufmaß im Projekt und kann nicht gelöscht werden!", Nachrichtensteuerung.NachrichtenStil.Fehler)
                        Exit Sub
                    End If

                    ' Row.Index + 1 turns the zero-based grid index into the 1-based Aufmaß
                    ' position; the file name from column 1 is passed along.
                    m_projekt.LöscheAufmaß(Row.Index + 1, Row.Cells(1).Value.ToString)
                    indexTmp = Row.Index

                End If
            Next

            GridFüllen(indexTmp)

        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Fehler beim Löschen eines Aufmaßes: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            g_ExcelApplication.DisplayAlerts = True
            g_ExcelApplication.ScreenUpdating = True
            g_ExcelApplication.EnableEvents = True
            Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
        End Try

    End Sub

    Private Sub itemEinfügenVorher_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles itemEinfügenVorher.Click

        Dim indexTmp As Integer

        g_ExcelApplication.DisplayAlerts = False
        g_ExcelApplication.ScreenUpdating = False
        g_ExcelApplication.EnableEvents = False

        Try

            For Each Row As DataGridViewRow In dgvTabelle.Rows
                If Row.Selected = True Then
                    Dim dlgTmp As New OpenFileDialog
                    dlgTmp.Filter = "Excel-Dateien (*.xls)|*.xls|Alle Dateien (*.*) |*.*"
                    dlgTmp.Title = "Einzufügende Aufmaßdatei auswählen"
                    dlgTmp.InitialDirectory = m_projekt.Pfadname()
                    If dlgTmp.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If
                    ' Row.Index + 1 is the selected row's own 1-based position, so the new file is
                    ' inserted before it; the flag is True for this case.
                    m_projekt.AufmaßEinfügenAnStelle(Row.Index + 1, True, Row.Cells(1).Value.ToString, dlgTmp.FileName)
                    indexTmp = Row.Index
                End If
            Next

            GridFüllen(indexTmp)

        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Fehler beim Einfügen eines Aufmaßes: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
        Finally
            g_ExcelApplication.DisplayAlerts = True
            g_ExcelApplication.ScreenUpdating = True
            g_ExcelApplication.EnableEvents = True
            Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
        End Try

    End Sub

    Private Sub itemUmbenennen_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles itemUmbenennen.Click

        Dim i As Integer

        For Each Row As DataGridViewRow In dgvTabelle.Rows
            If Row.Selected Then
                Dim strBuffer As String = Row.Cells(1).Value.ToString
                Do
                    ' The prompt repeats while a file with the new name exists and the user
                    ' declines to overwrite; an empty answer, as returned on cancel, leaves
                    ' without renaming.
                    strBuffer = InputBox("Neuer Dateiname", "Datei umbenennen", strBuffer)
                    If strBuffer = vbNullString Then
                        Exit Sub
                    End If
                Loop While File.Exists(m_projekt.Pfadname & "\" & strBuffer) AndAlso Nachrichtensteuerung.GetInstance.ErwarteNutzerAntwort("Eine Datei mit diesem Namen ist bereits vorhanden. Soll die Datei überschrieben werden?", Nachrichtensteuerung.AntwortArt.JaNein) = Nachrichtensteuerung.Antwort.Nein

                ' Both paths are built by joining the project directory and the file names with a
                ' backslash.
                m_projekt.AufmaßUmbenennen(m_projekt.Pfadname & "\" & Row.Cells(1).Value.ToString, m_projekt.Pfadname & "\" & strBuffer)
                i = Row.Index
            End If
        Next

        ' No Try block here, so an error from the rename leaves this handler without refreshing
        ' the grid.
        GridFüllen(i)

    End Sub


    Private Sub btnLVÄndern_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles btnLVÄndern.Click

        Dim ofdTmp As New OpenFileDialog

        ofdTmp.Filter = "Excel-Dateien (*.xls)|*.xls| Alle Dateien (*.*)| *.*"
        ofdTmp.InitialDirectory = m_projekt.Pfadname

        If ofdTmp.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            m_lvPfad = ofdTmp.FileName
            ' The LV file is replaced in the project at once, not on OK, so cancelling the dialog
            ' afterwards does not undo it.
            m_projekt.ÄndereLVDatei(m_lvPfad)
            txtLVDatei.Text = m_projekt.GetLVName()
            Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
            ofdTmp = Nothing
        End If

    End Sub

    Private Sub btnRLÄndern_Click(ByVal sender As Object, _
                    ByVal e As System.EventArgs) _
                    Handles btnRLÄndern.Click

        Dim ofdTmp As New OpenFileDialog

        ofdTmp.Filter = "Excel-Dateien (*.xls)|*.xls| Alle Dateien (*.*)| *.*"
        ofdTmp.InitialDirectory = m_projekt.Pfadname

        If ofdTmp.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            m_rlPfad = ofdTmp.FileName
            ' As with the LV file, the RL change takes effect immediately and the text box shows
            ' the project's new RL name.
            m_projekt.ÄndereRLDatei(m_rlPfad)
            txtRLDatei.Text = m_projekt.GetRLName()
            Nachrichtensteuerung.GetInstance.SchließeBerechnungsStatus()
            ofdTmp = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Normalises and stores the discount whenever the field loses focus; the event is never
    ''' cancelled, so invalid input is replaced rather than kept.
    ''' </summary>
    Private Sub txtRabatt_Validating(ByVal sender As Object, _
                    ByVal e As System.ComponentModel.CancelEventArgs) _
                    Handles txtRabatt.Validating

        Dim rabattWert As Double = 0.0

        txtRabatt.Text = txtRabatt.Text.Trim

        If txtRabatt.Text = "" Then
            rabattWert = 0.0
        Else

            ' Points become commas before IsNumeric and CDbl, so with a comma decimal culture "
            ' 12.5 " becomes 12.5 and is shown again as "12,50".
            txtRabatt.Text = txtRabatt.Text.Replace(Char.Parse("."), Char.Parse(","))

            If IsNumeric(txtRabatt.Text) Then

                rabattWert = CDbl(txtRabatt.Text)

                ' Values outside 0 to 100 are reported and reset to 0; 0 and 100 themselves are
                ' accepted.
                If rabattWert < 0 OrElse rabattWert > 100 Then
                    Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Ungültiger Projektrabatt", "Der Projektrabatt muss zwischen 0 und 100 Prozent liegen.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                    rabattWert = 0.0
                End If

            Else
                Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Ungültiger Projektrabatt", "Der Projektrabatt muss numerisch sein.", Nachrichtensteuerung.NachrichtenStil.Fehler)
                rabattWert = 0.0
            End If

        End If

        ' The formatted value and the project's Rabatt are both updated here, so the discount is
        ' kept even if the dialog is later cancelled.
        txtRabatt.Text = rabattWert.ToString("0.00")
        m_projekt.Rabatt = rabattWert

    End Sub

End Class
