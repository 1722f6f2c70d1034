<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProjektEigenschaften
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
        Me.components = New System.ComponentModel.Container()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnFormat = New System.Windows.Forms.Button()
        Me.fbdSpeicherort = New System.Windows.Forms.FolderBrowserDialog()
        Me.ofdLV = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblRabatt = New System.Windows.Forms.Label()
        Me.lblAN2 = New System.Windows.Forms.Label()
        Me.txtRabatt = New System.Windows.Forms.TextBox()
        Me.lblBV2 = New System.Windows.Forms.Label()
        Me.nudStartBlatt = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtAN2 = New System.Windows.Forms.TextBox()
        Me.txtBV2 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtProjektname = New System.Windows.Forms.TextBox()
        Me.lblAN1 = New System.Windows.Forms.Label()
        Me.lblBV1 = New System.Windows.Forms.Label()
        Me.txtAN1 = New System.Windows.Forms.TextBox()
        Me.txtBV1 = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtFormat = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.Allgemein = New System.Windows.Forms.TabPage()
        Me.Dateien = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtSpeicherort = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnRLÄndern = New System.Windows.Forms.Button()
        Me.btnLVÄndern = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblLVDatei = New System.Windows.Forms.Label()
        Me.txtRLDatei = New System.Windows.Forms.TextBox()
        Me.txtLVDatei = New System.Windows.Forms.TextBox()
        Me.dgvTabelle = New System.Windows.Forms.DataGridView()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctmÄndern = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.itemUmbenennen = New System.Windows.Forms.ToolStripMenuItem()
        Me.itemErsetzen = New System.Windows.Forms.ToolStripMenuItem()
        Me.itemEinfügenVorher = New System.Windows.Forms.ToolStripMenuItem()
        Me.itemEinfügenDanach = New System.Windows.Forms.ToolStripMenuItem()
        Me.itemZusammenführen = New System.Windows.Forms.ToolStripMenuItem()
        Me.itemLöschen = New System.Windows.Forms.ToolStripMenuItem()
        Me.colNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDateiname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDatum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colGesperrt = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudStartBlatt, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.Allgemein.SuspendLayout()
        Me.Dateien.SuspendLayout()
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ctmÄndern.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(539, 385)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(118, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Übernehmen"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(12, 385)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(118, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnFormat
        '
        Me.btnFormat.Location = New System.Drawing.Point(266, 45)
        Me.btnFormat.Name = "btnFormat"
        Me.btnFormat.Size = New System.Drawing.Size(100, 23)
        Me.btnFormat.TabIndex = 2
        Me.btnFormat.Text = "Format ändern"
        Me.btnFormat.UseVisualStyleBackColor = True
        '
        'ofdLV
        '
        Me.ofdLV.FileName = "OpenFileDialog1"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblRabatt)
        Me.GroupBox1.Controls.Add(Me.lblAN2)
        Me.GroupBox1.Controls.Add(Me.txtRabatt)
        Me.GroupBox1.Controls.Add(Me.lblBV2)
        Me.GroupBox1.Controls.Add(Me.nudStartBlatt)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtAN2)
        Me.GroupBox1.Controls.Add(Me.txtBV2)
        Me.GroupBox1.Controls.Add(Me.Label21)
        Me.GroupBox1.Controls.Add(Me.txtProjektname)
        Me.GroupBox1.Controls.Add(Me.lblAN1)
        Me.GroupBox1.Controls.Add(Me.lblBV1)
        Me.GroupBox1.Controls.Add(Me.txtAN1)
        Me.GroupBox1.Controls.Add(Me.txtBV1)
        Me.GroupBox1.Location = New System.Drawing.Point(27, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(378, 225)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Projektdetails"
        '
        'lblRabatt
        '
        Me.lblRabatt.AutoSize = True
        Me.lblRabatt.Location = New System.Drawing.Point(190, 189)
        Me.lblRabatt.Name = "lblRabatt"
        Me.lblRabatt.Size = New System.Drawing.Size(120, 13)
        Me.lblRabatt.TabIndex = 31
        Me.lblRabatt.Text = "Projektrabatt in Prozent:"
        Me.lblRabatt.Visible = False
        '
        'lblAN2
        '
        Me.lblAN2.Location = New System.Drawing.Point(5, 111)
        Me.lblAN2.Name = "lblAN2"
        Me.lblAN2.Size = New System.Drawing.Size(80, 13)
        Me.lblAN2.TabIndex = 12
        Me.lblAN2.Text = "Nr. Siemens:"
        Me.lblAN2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAN2.Visible = False
        '
        'txtRabatt
        '
        Me.txtRabatt.Location = New System.Drawing.Point(316, 186)
        Me.txtRabatt.Name = "txtRabatt"
        Me.txtRabatt.Size = New System.Drawing.Size(50, 20)
        Me.txtRabatt.TabIndex = 30
        Me.txtRabatt.Text = "0,00"
        Me.txtRabatt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtRabatt.Visible = False
        '
        'lblBV2
        '
        Me.lblBV2.Location = New System.Drawing.Point(5, 46)
        Me.lblBV2.Name = "lblBV2"
        Me.lblBV2.Size = New System.Drawing.Size(80, 13)
        Me.lblBV2.TabIndex = 11
        Me.lblBV2.Text = "Bearbeiter:"
        Me.lblBV2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblBV2.Visible = False
        '
        'nudStartBlatt
        '
        Me.nudStartBlatt.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudStartBlatt.Location = New System.Drawing.Point(91, 186)
        Me.nudStartBlatt.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.nudStartBlatt.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudStartBlatt.Name = "nudStartBlatt"
        Me.nudStartBlatt.Size = New System.Drawing.Size(68, 20)
        Me.nudStartBlatt.TabIndex = 10
        Me.nudStartBlatt.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(33, 188)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(52, 13)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Startblatt:"
        '
        'txtAN2
        '
        Me.txtAN2.Location = New System.Drawing.Point(91, 108)
        Me.txtAN2.Name = "txtAN2"
        Me.txtAN2.Size = New System.Drawing.Size(275, 20)
        Me.txtAN2.TabIndex = 5
        '
        'txtBV2
        '
        Me.txtBV2.Location = New System.Drawing.Point(91, 43)
        Me.txtBV2.Name = "txtBV2"
        Me.txtBV2.Size = New System.Drawing.Size(275, 20)
        Me.txtBV2.TabIndex = 2
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(16, 151)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(69, 13)
        Me.Label21.TabIndex = 6
        Me.Label21.Text = "Projektname:"
        '
        'txtProjektname
        '
        Me.txtProjektname.Location = New System.Drawing.Point(91, 148)
        Me.txtProjektname.Name = "txtProjektname"
        Me.txtProjektname.ReadOnly = True
        Me.txtProjektname.Size = New System.Drawing.Size(275, 20)
        Me.txtProjektname.TabIndex = 7
        '
        'lblAN1
        '
        Me.lblAN1.Location = New System.Drawing.Point(5, 85)
        Me.lblAN1.Name = "lblAN1"
        Me.lblAN1.Size = New System.Drawing.Size(80, 13)
        Me.lblAN1.TabIndex = 3
        Me.lblAN1.Text = "Auftragnehmer:"
        Me.lblAN1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblBV1
        '
        Me.lblBV1.Location = New System.Drawing.Point(5, 20)
        Me.lblBV1.Name = "lblBV1"
        Me.lblBV1.Size = New System.Drawing.Size(80, 13)
        Me.lblBV1.TabIndex = 0
        Me.lblBV1.Text = "Bauvorhaben:"
        Me.lblBV1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAN1
        '
        Me.txtAN1.Location = New System.Drawing.Point(91, 82)
        Me.txtAN1.Name = "txtAN1"
        Me.txtAN1.Size = New System.Drawing.Size(275, 20)
        Me.txtAN1.TabIndex = 4
        '
        'txtBV1
        '
        Me.txtBV1.Location = New System.Drawing.Point(91, 17)
        Me.txtBV1.Name = "txtBV1"
        Me.txtBV1.Size = New System.Drawing.Size(275, 20)
        Me.txtBV1.TabIndex = 1
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtFormat)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.btnFormat)
        Me.GroupBox2.Location = New System.Drawing.Point(27, 247)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(378, 82)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "OZ-Format"
        '
        'txtFormat
        '
        Me.txtFormat.Location = New System.Drawing.Point(91, 19)
        Me.txtFormat.Name = "txtFormat"
        Me.txtFormat.ReadOnly = True
        Me.txtFormat.Size = New System.Drawing.Size(275, 20)
        Me.txtFormat.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(25, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "OZ-Format:"
        '
        'TabControl1
        '
        Me.TabControl1.Alignment = System.Windows.Forms.TabAlignment.Left
        Me.TabControl1.Controls.Add(Me.Allgemein)
        Me.TabControl1.Controls.Add(Me.Dateien)
        Me.TabControl1.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed
        Me.TabControl1.ItemSize = New System.Drawing.Size(30, 120)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(649, 348)
        Me.TabControl1.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.TabControl1.TabIndex = 29
        '
        'Allgemein
        '
        Me.Allgemein.Controls.Add(Me.GroupBox1)
        Me.Allgemein.Controls.Add(Me.GroupBox2)
        Me.Allgemein.Location = New System.Drawing.Point(124, 4)
        Me.Allgemein.Name = "Allgemein"
        Me.Allgemein.Padding = New System.Windows.Forms.Padding(3)
        Me.Allgemein.Size = New System.Drawing.Size(521, 340)
        Me.Allgemein.TabIndex = 0
        Me.Allgemein.Text = "Allgemein"
        Me.Allgemein.UseVisualStyleBackColor = True
        '
        'Dateien
        '
        Me.Dateien.Controls.Add(Me.Label6)
        Me.Dateien.Controls.Add(Me.txtSpeicherort)
        Me.Dateien.Controls.Add(Me.Label5)
        Me.Dateien.Controls.Add(Me.btnRLÄndern)
        Me.Dateien.Controls.Add(Me.btnLVÄndern)
        Me.Dateien.Controls.Add(Me.Label3)
        Me.Dateien.Controls.Add(Me.lblLVDatei)
        Me.Dateien.Controls.Add(Me.txtRLDatei)
        Me.Dateien.Controls.Add(Me.txtLVDatei)
        Me.Dateien.Controls.Add(Me.dgvTabelle)
        Me.Dateien.Location = New System.Drawing.Point(124, 4)
        Me.Dateien.Name = "Dateien"
        Me.Dateien.Padding = New System.Windows.Forms.Padding(3)
        Me.Dateien.Size = New System.Drawing.Size(521, 340)
        Me.Dateien.TabIndex = 1
        Me.Dateien.Text = "Dateien"
        Me.Dateien.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 13)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Speicherort:"
        '
        'txtSpeicherort
        '
        Me.txtSpeicherort.Location = New System.Drawing.Point(9, 31)
        Me.txtSpeicherort.Name = "txtSpeicherort"
        Me.txtSpeicherort.ReadOnly = True
        Me.txtSpeicherort.Size = New System.Drawing.Size(504, 20)
        Me.txtSpeicherort.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 58)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(81, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Aufmaßdateien:"
        '
        'btnRLÄndern
        '
        Me.btnRLÄndern.Location = New System.Drawing.Point(444, 305)
        Me.btnRLÄndern.Name = "btnRLÄndern"
        Me.btnRLÄndern.Size = New System.Drawing.Size(69, 23)
        Me.btnRLÄndern.TabIndex = 6
        Me.btnRLÄndern.Text = "Ändern"
        Me.btnRLÄndern.UseVisualStyleBackColor = True
        '
        'btnLVÄndern
        '
        Me.btnLVÄndern.Location = New System.Drawing.Point(444, 279)
        Me.btnLVÄndern.Name = "btnLVÄndern"
        Me.btnLVÄndern.Size = New System.Drawing.Size(69, 23)
        Me.btnLVÄndern.TabIndex = 5
        Me.btnLVÄndern.Text = "Ändern"
        Me.btnLVÄndern.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 310)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "RL-Datei:"
        '
        'lblLVDatei
        '
        Me.lblLVDatei.AutoSize = True
        Me.lblLVDatei.Location = New System.Drawing.Point(6, 284)
        Me.lblLVDatei.Name = "lblLVDatei"
        Me.lblLVDatei.Size = New System.Drawing.Size(51, 13)
        Me.lblLVDatei.TabIndex = 3
        Me.lblLVDatei.Text = "LV-Datei:"
        '
        'txtRLDatei
        '
        Me.txtRLDatei.Location = New System.Drawing.Point(63, 307)
        Me.txtRLDatei.Name = "txtRLDatei"
        Me.txtRLDatei.ReadOnly = True
        Me.txtRLDatei.Size = New System.Drawing.Size(375, 20)
        Me.txtRLDatei.TabIndex = 2
        '
        'txtLVDatei
        '
        Me.txtLVDatei.Location = New System.Drawing.Point(63, 281)
        Me.txtLVDatei.Name = "txtLVDatei"
        Me.txtLVDatei.ReadOnly = True
        Me.txtLVDatei.Size = New System.Drawing.Size(375, 20)
        Me.txtLVDatei.TabIndex = 1
        '
        'dgvTabelle
        '
        Me.dgvTabelle.AllowUserToAddRows = False
        Me.dgvTabelle.AllowUserToDeleteRows = False
        Me.dgvTabelle.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvTabelle.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.dgvTabelle.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvTabelle.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colNr, Me.colDateiname, Me.colDatum, Me.colGesperrt})
        Me.dgvTabelle.Location = New System.Drawing.Point(9, 76)
        Me.dgvTabelle.MultiSelect = False
        Me.dgvTabelle.Name = "dgvTabelle"
        Me.dgvTabelle.ReadOnly = True
        Me.dgvTabelle.RowHeadersVisible = False
        Me.dgvTabelle.RowTemplate.Height = 24
        Me.dgvTabelle.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvTabelle.Size = New System.Drawing.Size(504, 190)
        Me.dgvTabelle.TabIndex = 0
        '
        'ctmÄndern
        '
        Me.ctmÄndern.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.itemUmbenennen, Me.itemErsetzen, Me.itemEinfügenVorher, Me.itemEinfügenDanach, Me.itemZusammenführen, Me.itemLöschen})
        Me.ctmÄndern.Name = "ctmÄndern"
        Me.ctmÄndern.Size = New System.Drawing.Size(225, 136)
        '
        'itemUmbenennen
        '
        Me.itemUmbenennen.Name = "itemUmbenennen"
        Me.itemUmbenennen.Size = New System.Drawing.Size(224, 22)
        Me.itemUmbenennen.Text = "Datei umbenennen"
        '
        'itemErsetzen
        '
        Me.itemErsetzen.Name = "itemErsetzen"
        Me.itemErsetzen.Size = New System.Drawing.Size(224, 22)
        Me.itemErsetzen.Text = "ersetzen durch Datei"
        Me.itemErsetzen.Visible = False
        '
        'itemEinfügenVorher
        '
        Me.itemEinfügenVorher.Name = "itemEinfügenVorher"
        Me.itemEinfügenVorher.Size = New System.Drawing.Size(224, 22)
        Me.itemEinfügenVorher.Text = "Aufmaß davor einfügen "
        '
        'itemEinfügenDanach
        '
        Me.itemEinfügenDanach.Name = "itemEinfügenDanach"
        Me.itemEinfügenDanach.Size = New System.Drawing.Size(224, 22)
        Me.itemEinfügenDanach.Text = "Aufmaß danach einfügen"
        '
        'itemZusammenführen
        '
        Me.itemZusammenführen.Name = "itemZusammenführen"
        Me.itemZusammenführen.Size = New System.Drawing.Size(224, 22)
        Me.itemZusammenführen.Text = "zusammenführen mit Aufmaß"
        Me.itemZusammenführen.Visible = False
        '
        'itemLöschen
        '
        Me.itemLöschen.Name = "itemLöschen"
        Me.itemLöschen.Size = New System.Drawing.Size(224, 22)
        Me.itemLöschen.Text = "aus Projekt löschen"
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
        Me.colDateiname.FillWeight = 167.033!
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
        'colGesperrt
        '
        Me.colGesperrt.FillWeight = 32.96704!
        Me.colGesperrt.HeaderText = "Gesperrt"
        Me.colGesperrt.Name = "colGesperrt"
        Me.colGesperrt.ReadOnly = True
        Me.colGesperrt.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'frmProjektEigenschaften
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(673, 420)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmProjektEigenschaften"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Projekteinstellungen"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudStartBlatt, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.Allgemein.ResumeLayout(False)
        Me.Dateien.ResumeLayout(False)
        Me.Dateien.PerformLayout()
        CType(Me.dgvTabelle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ctmÄndern.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnFormat As System.Windows.Forms.Button
    Friend WithEvents fbdSpeicherort As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ofdLV As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents txtProjektname As System.Windows.Forms.TextBox
    Friend WithEvents lblAN1 As System.Windows.Forms.Label
    Friend WithEvents lblBV1 As System.Windows.Forms.Label
    Friend WithEvents txtAN1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBV1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtFormat As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Allgemein As System.Windows.Forms.TabPage
    Friend WithEvents Dateien As System.Windows.Forms.TabPage
    Friend WithEvents dgvTabelle As System.Windows.Forms.DataGridView
    Friend WithEvents txtAN2 As System.Windows.Forms.TextBox
    Friend WithEvents txtBV2 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblLVDatei As System.Windows.Forms.Label
    Friend WithEvents txtRLDatei As System.Windows.Forms.TextBox
    Friend WithEvents txtLVDatei As System.Windows.Forms.TextBox
    Friend WithEvents btnRLÄndern As System.Windows.Forms.Button
    Friend WithEvents btnLVÄndern As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtSpeicherort As System.Windows.Forms.TextBox
    Friend WithEvents ctmÄndern As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents itemErsetzen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itemEinfügenVorher As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itemEinfügenDanach As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itemZusammenführen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itemLöschen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents itemUmbenennen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudStartBlatt As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblAN2 As System.Windows.Forms.Label
    Friend WithEvents lblBV2 As System.Windows.Forms.Label
    Friend WithEvents lblRabatt As System.Windows.Forms.Label
    Friend WithEvents txtRabatt As System.Windows.Forms.TextBox
    Friend WithEvents colNr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDateiname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDatum As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colGesperrt As System.Windows.Forms.DataGridViewCheckBoxColumn
End Class
