<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImport
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents btnLeeren As System.Windows.Forms.Button
    Public WithEvents btnAutomFuellen As System.Windows.Forms.Button
    Public WithEvents btnAbbr As System.Windows.Forms.Button
    Public WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents ofdAufmass As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dgvTabelle As System.Windows.Forms.DataGridView
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents btnLoeschen As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents txtProjektname As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtAN1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBV1 As System.Windows.Forms.TextBox
    Friend WithEvents cbxNrLV As System.Windows.Forms.ComboBox
    Friend WithEvents lblLV As System.Windows.Forms.Label
    Friend WithEvents cbxNrRL As System.Windows.Forms.ComboBox
    Friend WithEvents lblRL As System.Windows.Forms.Label
    Friend WithEvents txtOrdner As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.btnLeeren = New System.Windows.Forms.Button
        Me.btnAutomFuellen = New System.Windows.Forms.Button
        Me.btnAbbr = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.ofdAufmass = New System.Windows.Forms.OpenFileDialog
        Me.dgvTabelle = New System.Windows.Forms.DataGridView
        Me.AufmaßNr = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Übereinstimmung = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnLoeschen = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtAN2 = New System.Windows.Forms.TextBox
        Me.txtBV2 = New System.Windows.Forms.TextBox
        Me.Label21 = New System.Windows.Forms.Label
        Me.txtProjektname = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtAN1 = New System.Windows.Forms.TextBox
        Me.txtBV1 = New System.Windows.Forms.TextBox
        Me.cbxNrLV = New System.Windows.Forms.ComboBox
        Me.lblLV = New System.Windows.Forms.Label
        Me.cbxNrRL = New System.Windows.Forms.ComboBox
        Me.lblRL = New System.Windows.Forms.Label
        Me.txtOrdner = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnOrdner = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.fbdSpeicherort = New System.Windows.Forms.FolderBrowserDialog
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnFormat = New System.Windows.Forms.Button
        Me.txtFormat = New System.Windows.Forms.TextBox
        Me.cbxStromkreis = New System.Windows.Forms.CheckBox
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnLeeren
        '
        Me.btnLeeren.BackColor = System.Drawing.SystemColors.Control
        Me.btnLeeren.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLeeren.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnLeeren.Location = New System.Drawing.Point(639, 22)
        Me.btnLeeren.Name = "btnLeeren"
        Me.btnLeeren.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLeeren.Size = New System.Drawing.Size(127, 25)
        Me.btnLeeren.TabIndex = 4
        Me.btnLeeren.Text = "Tabelle &leeren"
        Me.btnLeeren.UseVisualStyleBackColor = False
        '
        'btnAutomFuellen
        '
        Me.btnAutomFuellen.BackColor = System.Drawing.SystemColors.Control
        Me.btnAutomFuellen.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnAutomFuellen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnAutomFuellen.Location = New System.Drawing.Point(491, 22)
        Me.btnAutomFuellen.Name = "btnAutomFuellen"
        Me.btnAutomFuellen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnAutomFuellen.Size = New System.Drawing.Size(127, 25)
        Me.btnAutomFuellen.TabIndex = 5
        Me.btnAutomFuellen.Text = "automatisch aus&füllen"
        Me.btnAutomFuellen.UseVisualStyleBackColor = False
        '
        'btnAbbr
        '
        Me.btnAbbr.BackColor = System.Drawing.SystemColors.Control
        Me.btnAbbr.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnAbbr.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnAbbr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnAbbr.Location = New System.Drawing.Point(577, 551)
        Me.btnAbbr.Name = "btnAbbr"
        Me.btnAbbr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnAbbr.Size = New System.Drawing.Size(153, 25)
        Me.btnAbbr.TabIndex = 7
        Me.btnAbbr.Text = "&Abbrechen"
        Me.btnAbbr.UseVisualStyleBackColor = False
        '
        'btnStart
        '
        Me.btnStart.BackColor = System.Drawing.SystemColors.Control
        Me.btnStart.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnStart.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnStart.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnStart.Location = New System.Drawing.Point(753, 551)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnStart.Size = New System.Drawing.Size(153, 25)
        Me.btnStart.TabIndex = 6
        Me.btnStart.Text = "Importieren"
        Me.btnStart.UseVisualStyleBackColor = False
        '
        'dgvTabelle
        '
        Me.dgvTabelle.AllowUserToAddRows = False
        Me.dgvTabelle.AllowUserToDeleteRows = False
        Me.dgvTabelle.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvTabelle.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTabelle.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AufmaßNr, Me.Column2, Me.Übereinstimmung})
        Me.dgvTabelle.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvTabelle.Location = New System.Drawing.Point(14, 53)
        Me.dgvTabelle.Name = "dgvTabelle"
        Me.dgvTabelle.ReadOnly = True
        Me.dgvTabelle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.dgvTabelle.RowHeadersVisible = False
        Me.dgvTabelle.RowHeadersWidth = 20
        Me.dgvTabelle.RowTemplate.ReadOnly = True
        Me.dgvTabelle.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTabelle.Size = New System.Drawing.Size(900, 333)
        Me.dgvTabelle.TabIndex = 3
        '
        'AufmaßNr
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.AufmaßNr.DefaultCellStyle = DataGridViewCellStyle1
        Me.AufmaßNr.HeaderText = "Aufmaß-Nr"
        Me.AufmaßNr.Name = "AufmaßNr"
        Me.AufmaßNr.ReadOnly = True
        Me.AufmaßNr.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.AufmaßNr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.AufmaßNr.Width = 65
        '
        'Column2
        '
        Me.Column2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle2.NullValue = Nothing
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Column2.DefaultCellStyle = DataGridViewCellStyle2
        Me.Column2.DividerWidth = 1
        Me.Column2.HeaderText = "Aufmaßdatei"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column2.Width = 720
        '
        'Übereinstimmung
        '
        Me.Übereinstimmung.HeaderText = "Übereinstimmung"
        Me.Übereinstimmung.Name = "Übereinstimmung"
        Me.Übereinstimmung.ReadOnly = True
        '
        'btnLoeschen
        '
        Me.btnLoeschen.BackColor = System.Drawing.SystemColors.Control
        Me.btnLoeschen.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLoeschen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnLoeschen.Location = New System.Drawing.Point(787, 22)
        Me.btnLoeschen.Name = "btnLoeschen"
        Me.btnLoeschen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLoeschen.Size = New System.Drawing.Size(127, 25)
        Me.btnLoeschen.TabIndex = 8
        Me.btnLoeschen.Text = "Eintrag löschen"
        Me.btnLoeschen.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtAN2)
        Me.GroupBox1.Controls.Add(Me.txtBV2)
        Me.GroupBox1.Controls.Add(Me.Label21)
        Me.GroupBox1.Controls.Add(Me.txtProjektname)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtAN1)
        Me.GroupBox1.Controls.Add(Me.txtBV1)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 406)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(378, 169)
        Me.GroupBox1.TabIndex = 33
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Projektdetails"
        '
        'txtAN2
        '
        Me.txtAN2.Location = New System.Drawing.Point(91, 104)
        Me.txtAN2.Name = "txtAN2"
        Me.txtAN2.Size = New System.Drawing.Size(275, 20)
        Me.txtAN2.TabIndex = 3
        '
        'txtBV2
        '
        Me.txtBV2.Location = New System.Drawing.Point(91, 44)
        Me.txtBV2.Name = "txtBV2"
        Me.txtBV2.Size = New System.Drawing.Size(275, 20)
        Me.txtBV2.TabIndex = 1
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(16, 143)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(69, 13)
        Me.Label21.TabIndex = 19
        Me.Label21.Text = "Projektname:"
        '
        'txtProjektname
        '
        Me.txtProjektname.Location = New System.Drawing.Point(91, 140)
        Me.txtProjektname.Name = "txtProjektname"
        Me.txtProjektname.Size = New System.Drawing.Size(275, 20)
        Me.txtProjektname.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 81)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Auftragnehmer:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Bauvorhaben:"
        '
        'txtAN1
        '
        Me.txtAN1.Location = New System.Drawing.Point(91, 78)
        Me.txtAN1.Name = "txtAN1"
        Me.txtAN1.Size = New System.Drawing.Size(275, 20)
        Me.txtAN1.TabIndex = 2
        '
        'txtBV1
        '
        Me.txtBV1.Location = New System.Drawing.Point(91, 17)
        Me.txtBV1.Name = "txtBV1"
        Me.txtBV1.Size = New System.Drawing.Size(275, 20)
        Me.txtBV1.TabIndex = 0
        '
        'cbxNrLV
        '
        Me.cbxNrLV.FormattingEnabled = True
        Me.cbxNrLV.Location = New System.Drawing.Point(515, 422)
        Me.cbxNrLV.Name = "cbxNrLV"
        Me.cbxNrLV.Size = New System.Drawing.Size(90, 21)
        Me.cbxNrLV.TabIndex = 38
        '
        'lblLV
        '
        Me.lblLV.AutoSize = True
        Me.lblLV.Location = New System.Drawing.Point(413, 425)
        Me.lblLV.Name = "lblLV"
        Me.lblLV.Size = New System.Drawing.Size(96, 13)
        Me.lblLV.TabIndex = 37
        Me.lblLV.Text = "LV aus Aufmaß-Nr:"
        '
        'cbxNrRL
        '
        Me.cbxNrRL.FormattingEnabled = True
        Me.cbxNrRL.Location = New System.Drawing.Point(515, 453)
        Me.cbxNrRL.Name = "cbxNrRL"
        Me.cbxNrRL.Size = New System.Drawing.Size(90, 21)
        Me.cbxNrRL.TabIndex = 40
        '
        'lblRL
        '
        Me.lblRL.AutoSize = True
        Me.lblRL.Location = New System.Drawing.Point(413, 456)
        Me.lblRL.Name = "lblRL"
        Me.lblRL.Size = New System.Drawing.Size(97, 13)
        Me.lblRL.TabIndex = 39
        Me.lblRL.Text = "RL aus Aufmaß-Nr:"
        '
        'txtOrdner
        '
        Me.txtOrdner.Location = New System.Drawing.Point(515, 482)
        Me.txtOrdner.Name = "txtOrdner"
        Me.txtOrdner.ReadOnly = True
        Me.txtOrdner.Size = New System.Drawing.Size(285, 20)
        Me.txtOrdner.TabIndex = 42
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(445, 485)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 13)
        Me.Label5.TabIndex = 43
        Me.Label5.Text = "Speicherort:"
        '
        'btnOrdner
        '
        Me.btnOrdner.Location = New System.Drawing.Point(806, 482)
        Me.btnOrdner.Name = "btnOrdner"
        Me.btnOrdner.Size = New System.Drawing.Size(100, 23)
        Me.btnOrdner.TabIndex = 41
        Me.btnOrdner.Text = "Ordner ändern"
        Me.btnOrdner.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(139, 13)
        Me.Label3.TabIndex = 44
        Me.Label3.Text = "Aufmaßdateien des Projekts"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(512, 510)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(394, 38)
        Me.Label4.TabIndex = 45
        Me.Label4.Text = "Hinweis: Beim Import wird im angegebenen Ordner ein neues Verzeichnis mit dem Pro" & _
            "jektnamen erstellt."
        '
        'btnFormat
        '
        Me.btnFormat.Location = New System.Drawing.Point(806, 420)
        Me.btnFormat.Name = "btnFormat"
        Me.btnFormat.Size = New System.Drawing.Size(100, 23)
        Me.btnFormat.TabIndex = 46
        Me.btnFormat.Text = "Format ändern"
        Me.btnFormat.UseVisualStyleBackColor = True
        '
        'txtFormat
        '
        Me.txtFormat.Location = New System.Drawing.Point(611, 423)
        Me.txtFormat.Name = "txtFormat"
        Me.txtFormat.ReadOnly = True
        Me.txtFormat.Size = New System.Drawing.Size(189, 20)
        Me.txtFormat.TabIndex = 47
        '
        'cbxStromkreis
        '
        Me.cbxStromkreis.AutoSize = True
        Me.cbxStromkreis.Location = New System.Drawing.Point(612, 456)
        Me.cbxStromkreis.Name = "cbxStromkreis"
        Me.cbxStromkreis.Size = New System.Drawing.Size(153, 17)
        Me.cbxStromkreis.TabIndex = 48
        Me.cbxStromkreis.Text = "Import in Stromkreisvorlage"
        Me.cbxStromkreis.UseVisualStyleBackColor = True
        '
        'frmImport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(930, 587)
        Me.Controls.Add(Me.cbxStromkreis)
        Me.Controls.Add(Me.txtFormat)
        Me.Controls.Add(Me.btnFormat)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtOrdner)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnOrdner)
        Me.Controls.Add(Me.cbxNrRL)
        Me.Controls.Add(Me.lblRL)
        Me.Controls.Add(Me.cbxNrLV)
        Me.Controls.Add(Me.lblLV)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnLoeschen)
        Me.Controls.Add(Me.dgvTabelle)
        Me.Controls.Add(Me.btnAbbr)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnLeeren)
        Me.Controls.Add(Me.btnAutomFuellen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmImport"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Import von Projekten aus EPIC Aufmaßmodul Version 1.2"
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOrdner As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents fbdSpeicherort As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents AufmaßNr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Übereinstimmung As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtAN2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBV2 As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnFormat As System.Windows.Forms.Button
    Friend WithEvents txtFormat As System.Windows.Forms.TextBox
    Friend WithEvents cbxStromkreis As System.Windows.Forms.CheckBox
End Class
