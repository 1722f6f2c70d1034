''' <summary>
''' Dialog for choosing which loaded Aufmaß files to evaluate and which evaluation kinds to run,
''' optionally narrowed to chosen positions and rooms. The constructor fills the grid from the
''' project's Aufmaß list and the checked list from the Auswertungsfabrik. The OK handler checks the
''' choices, copies the selected grid rows into the result list and builds a compact number string
''' for them. The caller reads the results through the getter functions, and the list getters return
''' Nothing until OK has been clicked once. The position and room panels are created once and only
''' attached to or detached from the form by their checkboxes.
''' </summary>
Public Class frmAuswertung

    Private m_projekt As Projekt
    Private m_aufmaße As List(Of Aufmaß)
    ''' <summary>
    ''' Holds every Aufmaß loaded in the project; grid row i shows element i, and the OK handler
    ''' relies on this to map a selected row back to its Aufmaß.
    ''' </summary>
    Private m_aufmaßeImProjekt As List(Of Aufmaß)
    Private m_auswertungenGewählt As List(Of String)
    Private m_auswerteFabrik As Auswertungsfabrik
    ''' <summary>
    ''' Selected row numbers in compact form, for example "1-3, 5"; rebuilt on every OK click.
    ''' </summary>
    Private m_aufmaßNummernString As String
    ''' <summary>
    ''' Set while code unchecks cbxAlleMarkieren, so that its handler leaves the grid selection
    ''' alone.
    ''' </summary>
    Private m_noevent As Boolean = False
    Private m_raumPanel As RaumAuswahlPanel
    Private m_posPanel As PositionsAuswahlPanel

    Public Sub New(ByRef i_projekt As Projekt, ByRef i_auswerteFabrik As Auswertungsfabrik)

        m_projekt = i_projekt
        m_auswerteFabrik = i_auswerteFabrik
        m_aufmaßNummernString = ""
        m_raumPanel = New RaumAuswahlPanel(m_projekt.GetRL())
        m_posPanel = New PositionsAuswahlPanel(m_projekt.GetLV(), m_projekt.GetFormatter())

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitializeComponent()
        ' An upper bound of 2 gives three cells per row: the one-based number, the file name and
        ' the date.
        Dim column(2) As String

        m_aufmaßeImProjekt = New List(Of Aufmaß)
        'alle geladenen Aufmaßdateien in Liste eintragen
        m_aufmaßeImProjekt = m_projekt.GetAufmaßeArray()
        'Tabelle mit allen geladenen Aufmaßdateien füllen
        dgvTabelle.Rows.Clear()

        For i As Integer = 0 To m_aufmaßeImProjekt.Count - 1
            column(0) = (i + 1).ToString
            column(1) = m_aufmaßeImProjekt(i).GetDateiname()
            column(2) = m_aufmaßeImProjekt(i).GetAufmaßDatum()
            dgvTabelle.Rows.Add(column)
        Next

        For Each i_art As String In m_auswerteFabrik.GetAuswertungsListe()
            lbxArt.Items.Add(i_art)
        Next

        Label1.Text = "Auszuwertende Aufmaße markieren " & vbCrLf &
        "(mehrere Aufmaße markieren durch Drücken von Strg oder Shift):"

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        m_aufmaßNummernString = ""

        If lbxArt.CheckedIndices.Count = 0 Then
            Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Bitte wählen Sie mindestens eine Auswerteart aus!",
                                                                    Nachrichtensteuerung.NachrichtenStil.Warnung)
            ' Resetting DialogResult to None holds a modal dialog open so the user can correct the
            ' choice; the lists below are still rebuilt.
            Me.DialogResult = System.Windows.Forms.DialogResult.None
        End If

        If cbxPositionenWählen.Checked Then
            If m_posPanel.lbxGewählt.Items.Count = 0 Then
                Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Bitte wählen Sie mindestens eine Position zum Auswerten aus!",
                                                                        Nachrichtensteuerung.NachrichtenStil.Warnung)
                Me.DialogResult = System.Windows.Forms.DialogResult.None
            End If
        End If

        If cbxRäumeWählen.Checked Then
            If m_raumPanel.lbxGewählt.Items.Count = 0 Then
                Nachrichtensteuerung.GetInstance().SendeNutzerNachricht("Bitte wählen Sie mindestens einen Raum zum Auswerten aus!",
                                                                        Nachrichtensteuerung.NachrichtenStil.Warnung)
                Me.DialogResult = System.Windows.Forms.DialogResult.None
            End If
        End If

        ' Rows are walked in index order, so the list keeps grid order whatever order the rows
        ' were clicked in.
        m_aufmaße = New List(Of Aufmaß)
        For Each row As DataGridViewRow In dgvTabelle.Rows
            If row.Selected Then
                m_aufmaße.Add(m_aufmaßeImProjekt(row.Index))

                ' A number is written only where a run of selected rows starts or ends. With 5
                ' rows and rows 0, 1, 2 and 4 selected, row 0 writes "1" through the ElseIf, row 1
                ' writes nothing, row 2 writes "3" and row 4 writes "5".
                If (row.Index > 0 AndAlso Not (dgvTabelle.Rows(row.Index - 1).Selected)) OrElse
                    (row.Index < dgvTabelle.Rows.Count - 1 AndAlso Not (dgvTabelle.Rows(row.Index + 1).Selected)) Then
                    m_aufmaßNummernString &= (row.Index + 1).ToString

                ElseIf (row.Index = 0 OrElse row.Index = dgvTabelle.Rows.Count - 1) Then
                    m_aufmaßNummernString &= (row.Index + 1).ToString
                End If

                ' ", " closes a run and "-" opens one at most once. For the example above, this
                ' gives "1-", then "1-3, " and finally "1-3, 5".
                If (row.Index < dgvTabelle.Rows.Count - 1 AndAlso Not (dgvTabelle.Rows(row.Index + 1).Selected)) Then
                    m_aufmaßNummernString &= ", "
                ElseIf (row.Index < dgvTabelle.Rows.Count - 1 AndAlso m_aufmaßNummernString.Substring(m_aufmaßNummernString.Length - 1, 1) <> "-") Then
                    m_aufmaßNummernString &= "-"
                End If
            End If
        Next
        ' The last run can leave a trailing ", ". Trimming the space first exposes the comma, so a
        ' lone row 3 ends as "3".
        m_aufmaßNummernString = m_aufmaßNummernString.Trim.Trim(","c)

        m_auswertungenGewählt = New List(Of String)
        For Each index As Integer In lbxArt.CheckedIndices
            m_auswertungenGewählt.Add(lbxArt.Items(index).ToString())
        Next

    End Sub

    Public Function GetAufmaßListe() As List(Of Aufmaß)
        Return m_aufmaße
    End Function

    Public Function GetAuswerteArtList() As List(Of String)
        Return m_auswertungenGewählt
    End Function

    Public Function AlleAuswertungenInEineArbeitsmappe() As Boolean
        Return cbxEineArbeitsmappe.Checked
    End Function

    Public Function LeerePositionenAusblenden() As Boolean
        Return cbxPosAusblenden.Checked
    End Function

    Public Function LeereRäumeAusblenden() As Boolean
        Return cbxRaumAusblenden.Checked
    End Function

    Public Function GetAufmaßNummernString() As String
        Return m_aufmaßNummernString
    End Function

    Public Function GetAuswertePositionen() As List(Of LVPosition)
        Return m_posPanel.GetAuswahl()
    End Function

    Public Function GetAuswerteRäume() As List(Of Raum)
        Return m_raumPanel.GetAuswahl()
    End Function

    Private Sub cbxAlleMarkieren_CheckedChanged(sender As Object, e As EventArgs) Handles cbxAlleMarkieren.CheckedChanged
        ' Skipped while m_noevent is set, so a grid click that unchecks this box keeps the rows
        ' the user just clicked.
        If Not m_noevent Then
            If cbxAlleMarkieren.Checked Then
                dgvTabelle.SelectAll()
            Else
                dgvTabelle.ClearSelection()
            End If
        End If
    End Sub

    Private Sub dgvTabelle_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvTabelle.CellClick
        m_noevent = True
        cbxAlleMarkieren.Checked = False
        m_noevent = False
    End Sub


    Private Sub cbxPositionenWählen_CheckedChanged(sender As Object, e As EventArgs) Handles cbxPositionenWählen.CheckedChanged
        If cbxPositionenWählen.Checked Then
            ' Widens the form to the right edge of GroupBox1 plus a margin, so the attached panel
            ' fits.
            Me.Width = GroupBox1.Left + GroupBox1.Width + 15
            m_posPanel.Left = GroupBox1.Left
            m_posPanel.Top = 10
            Me.Controls.Add(m_posPanel)

        ElseIf Not cbxRäumeWählen.Checked Then
            ' The form shrinks back to the grid width only when the room panel is not shown
            ' either, since both panels need the wider form.
            Me.Controls.Remove(m_posPanel)
            Me.Width = dgvTabelle.Left + dgvTabelle.Width + 15
        Else
            Me.Controls.Remove(m_posPanel)
        End If

        ' GroupBox1 is shown only while both panels are active. The same rule is repeated in the
        ' room handler.
        If cbxRäumeWählen.Checked AndAlso cbxPositionenWählen.Checked Then
            GroupBox1.Visible = True
        Else
            GroupBox1.Visible = False
        End If

    End Sub

    Private Sub cbxRäumeWählen_CheckedChanged(sender As Object, e As EventArgs) Handles cbxRäumeWählen.CheckedChanged
        If cbxRäumeWählen.Checked Then
            m_raumPanel.Left = GroupBox1.Left
            ' Stacks the room panel 10 pixels below GroupBox1, beside the grid.
            m_raumPanel.Top = GroupBox1.Top + GroupBox1.Height + 10
            Me.Width = GroupBox1.Left + GroupBox1.Width + 15
            Me.Controls.Add(m_raumPanel)

        ElseIf Not cbxPositionenWählen.Checked Then
            Me.Controls.Remove(m_raumPanel)
            Me.Width = dgvTabelle.Left + dgvTabelle.Width + 15
        Else
            Me.Controls.Remove(m_raumPanel)
        End If

        If cbxRäumeWählen.Checked AndAlso cbxPositionenWählen.Checked Then
            GroupBox1.Visible = True
        Else
            GroupBox1.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Reports only the state of rbtAND. The form itself applies no filtering.
    ''' </summary>
    Public Function FilterAND() As Boolean
        Return rbtAND.Checked
    End Function

End Class
