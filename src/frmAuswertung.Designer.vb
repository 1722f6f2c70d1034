<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAuswertung
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvTabelle = New System.Windows.Forms.DataGridView()
        Me.colNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDateiname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDatum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btn2 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lbxArt = New System.Windows.Forms.CheckedListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbxEineArbeitsmappe = New System.Windows.Forms.CheckBox()
        Me.cbxPosAusblenden = New System.Windows.Forms.CheckBox()
        Me.cbxRaumAusblenden = New System.Windows.Forms.CheckBox()
        Me.cbxAlleMarkieren = New System.Windows.Forms.CheckBox()
        Me.cbxRäumeWählen = New System.Windows.Forms.CheckBox()
        Me.cbxPositionenWählen = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbtOR = New System.Windows.Forms.RadioButton()
        Me.rbtAND = New System.Windows.Forms.RadioButton()
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvTabelle
        '
        Me.dgvTabelle.AllowUserToAddRows = False
        Me.dgvTabelle.AllowUserToDeleteRows = False
        Me.dgvTabelle.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvTabelle.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvTabelle.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvTabelle.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTabelle.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colNr, Me.colDateiname, Me.colDatum})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvTabelle.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgvTabelle.Location = New System.Drawing.Point(12, 49)
        Me.dgvTabelle.Name = "dgvTabelle"
        Me.dgvTabelle.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvTabelle.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvTabelle.RowHeadersVisible = False
        Me.dgvTabelle.RowTemplate.Height = 24
        Me.dgvTabelle.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTabelle.Size = New System.Drawing.Size(574, 290)
        Me.dgvTabelle.TabIndex = 1
        '
        'colNr
        '
        Me.colNr.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colNr.HeaderText = "Nr"
        Me.colNr.Name = "colNr"
        Me.colNr.ReadOnly = True
        Me.colNr.Width = 43
        '
        'colDateiname
        '
        Me.colDateiname.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDateiname.HeaderText = "Dateiname"
        Me.colDateiname.Name = "colDateiname"
        Me.colDateiname.ReadOnly = True
        '
        'colDatum
        '
        Me.colDatum.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDatum.HeaderText = "Datum"
        Me.colDatum.Name = "colDatum"
        Me.colDatum.ReadOnly = True
        Me.colDatum.Width = 63
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(511, 510)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "Starten"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btn2
        '
        Me.btn2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn2.Location = New System.Drawing.Point(417, 510)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(75, 23)
        Me.btn2.TabIndex = 3
        Me.btn2.Text = "Abbrechen"
        Me.btn2.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(9, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(398, 32)
        Me.Label1.TabIndex = 4
        '
        'lbxArt
        '
        Me.lbxArt.CheckOnClick = True
        Me.lbxArt.FormattingEnabled = True
        Me.lbxArt.Location = New System.Drawing.Point(12, 373)
        Me.lbxArt.Name = "lbxArt"
        Me.lbxArt.Size = New System.Drawing.Size(300, 139)
        Me.lbxArt.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 355)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Art der Auswertung:"
        '
        'cbxEineArbeitsmappe
        '
        Me.cbxEineArbeitsmappe.AutoSize = True
        Me.cbxEineArbeitsmappe.Checked = True
        Me.cbxEineArbeitsmappe.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxEineArbeitsmappe.Location = New System.Drawing.Point(330, 384)
        Me.cbxEineArbeitsmappe.Name = "cbxEineArbeitsmappe"
        Me.cbxEineArbeitsmappe.Size = New System.Drawing.Size(257, 17)
        Me.cbxEineArbeitsmappe.TabIndex = 7
        Me.cbxEineArbeitsmappe.Text = "Alle Auswertungen in eine Arbeitsmappe drucken"
        Me.cbxEineArbeitsmappe.UseVisualStyleBackColor = True
        '
        'cbxPosAusblenden
        '
        Me.cbxPosAusblenden.AutoSize = True
        Me.cbxPosAusblenden.Checked = True
        Me.cbxPosAusblenden.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxPosAusblenden.Location = New System.Drawing.Point(330, 407)
        Me.cbxPosAusblenden.Name = "cbxPosAusblenden"
        Me.cbxPosAusblenden.Size = New System.Drawing.Size(220, 17)
        Me.cbxPosAusblenden.TabIndex = 8
        Me.cbxPosAusblenden.Text = "Nicht verwendete Positionen ausblenden"
        Me.cbxPosAusblenden.UseVisualStyleBackColor = True
        '
        'cbxRaumAusblenden
        '
        Me.cbxRaumAusblenden.AutoSize = True
        Me.cbxRaumAusblenden.Checked = True
        Me.cbxRaumAusblenden.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxRaumAusblenden.Location = New System.Drawing.Point(330, 430)
        Me.cbxRaumAusblenden.Name = "cbxRaumAusblenden"
        Me.cbxRaumAusblenden.Size = New System.Drawing.Size(205, 17)
        Me.cbxRaumAusblenden.TabIndex = 9
        Me.cbxRaumAusblenden.Text = "Nicht verwendete Räume ausblenden"
        Me.cbxRaumAusblenden.UseVisualStyleBackColor = True
        '
        'cbxAlleMarkieren
        '
        Me.cbxAlleMarkieren.AutoSize = True
        Me.cbxAlleMarkieren.Location = New System.Drawing.Point(495, 26)
        Me.cbxAlleMarkieren.Name = "cbxAlleMarkieren"
        Me.cbxAlleMarkieren.Size = New System.Drawing.Size(91, 17)
        Me.cbxAlleMarkieren.TabIndex = 10
        Me.cbxAlleMarkieren.Text = "alle markieren"
        Me.cbxAlleMarkieren.UseVisualStyleBackColor = True
        '
        'cbxRäumeWählen
        '
        Me.cbxRäumeWählen.AutoSize = True
        Me.cbxRäumeWählen.Location = New System.Drawing.Point(330, 477)
        Me.cbxRäumeWählen.Name = "cbxRäumeWählen"
        Me.cbxRäumeWählen.Size = New System.Drawing.Size(173, 17)
        Me.cbxRäumeWählen.TabIndex = 11
        Me.cbxRäumeWählen.Text = "Auszuwertende Räume wählen"
        Me.cbxRäumeWählen.UseVisualStyleBackColor = True
        '
        'cbxPositionenWählen
        '
        Me.cbxPositionenWählen.AutoSize = True
        Me.cbxPositionenWählen.Location = New System.Drawing.Point(330, 453)
        Me.cbxPositionenWählen.Name = "cbxPositionenWählen"
        Me.cbxPositionenWählen.Size = New System.Drawing.Size(188, 17)
        Me.cbxPositionenWählen.TabIndex = 12
        Me.cbxPositionenWählen.Text = "Auszuwertende Positionen wählen"
        Me.cbxPositionenWählen.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbtOR)
        Me.GroupBox1.Controls.Add(Me.rbtAND)
        Me.GroupBox1.Location = New System.Drawing.Point(600, 240)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox1.Size = New System.Drawing.Size(351, 64)
        Me.GroupBox1.TabIndex = 13
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Verknüpfung"
        Me.GroupBox1.Visible = False
        '
        'rbtOR
        '
        Me.rbtOR.AutoSize = True
        Me.rbtOR.Checked = True
        Me.rbtOR.Location = New System.Drawing.Point(5, 41)
        Me.rbtOR.Margin = New System.Windows.Forms.Padding(2)
        Me.rbtOR.Name = "rbtOR"
        Me.rbtOR.Size = New System.Drawing.Size(310, 17)
        Me.rbtOR.TabIndex = 1
        Me.rbtOR.TabStop = True
        Me.rbtOR.Text = "ODER: Raum- oder Positionswahlkriterien müssen erfüllt sein"
        Me.rbtOR.UseVisualStyleBackColor = True
        '
        'rbtAND
        '
        Me.rbtAND.AutoSize = True
        Me.rbtAND.Location = New System.Drawing.Point(5, 18)
        Me.rbtAND.Margin = New System.Windows.Forms.Padding(2)
        Me.rbtAND.Name = "rbtAND"
        Me.rbtAND.Size = New System.Drawing.Size(300, 17)
        Me.rbtAND.TabIndex = 0
        Me.rbtAND.Text = "UND: Raum- und Positionswahlkriterien müssen erfüllt sein"
        Me.rbtAND.UseVisualStyleBackColor = True
        '
        'frmAuswertung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 544)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cbxPositionenWählen)
        Me.Controls.Add(Me.cbxRäumeWählen)
        Me.Controls.Add(Me.cbxAlleMarkieren)
        Me.Controls.Add(Me.cbxRaumAusblenden)
        Me.Controls.Add(Me.cbxPosAusblenden)
        Me.Controls.Add(Me.cbxEineArbeitsmappe)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbxArt)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn2)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.dgvTabelle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAuswertung"
        Me.Text = "Auswertung"
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgvTabelle As System.Windows.Forms.DataGridView
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btn2 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lbxArt As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbxEineArbeitsmappe As System.Windows.Forms.CheckBox
    Friend WithEvents cbxPosAusblenden As System.Windows.Forms.CheckBox
    Friend WithEvents cbxRaumAusblenden As System.Windows.Forms.CheckBox
    Friend WithEvents cbxAlleMarkieren As System.Windows.Forms.CheckBox
    Friend WithEvents cbxRäumeWählen As System.Windows.Forms.CheckBox
    Friend WithEvents cbxPositionenWählen As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbtOR As System.Windows.Forms.RadioButton
    Friend WithEvents rbtAND As System.Windows.Forms.RadioButton
    Friend WithEvents colNr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDateiname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDatum As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
