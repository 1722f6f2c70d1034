<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNeuesProjekt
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnFormat = New System.Windows.Forms.Button()
        Me.btnOrdner = New System.Windows.Forms.Button()
        Me.txtOrdner = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.fbdSpeicherort = New System.Windows.Forms.FolderBrowserDialog()
        Me.ofdLV = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblRabatt = New System.Windows.Forms.Label()
        Me.txtRabatt = New System.Windows.Forms.TextBox()
        Me.lblAN2 = New System.Windows.Forms.Label()
        Me.lblBV2 = New System.Windows.Forms.Label()
        Me.nudStartblatt = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtBV2 = New System.Windows.Forms.TextBox()
        Me.lblAN1 = New System.Windows.Forms.Label()
        Me.txtAN2 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtProjektname = New System.Windows.Forms.TextBox()
        Me.lblBV1 = New System.Windows.Forms.Label()
        Me.txtAN1 = New System.Windows.Forms.TextBox()
        Me.txtBV1 = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblLV = New System.Windows.Forms.Label()
        Me.txtLV = New System.Windows.Forms.TextBox()
        Me.txtFormat = New System.Windows.Forms.TextBox()
        Me.btnLV = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cbxFormatArt = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbxStandardordner = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cbxÜberschriften = New System.Windows.Forms.CheckBox()
        Me.lblRL = New System.Windows.Forms.Label()
        Me.txtRL = New System.Windows.Forms.TextBox()
        Me.btnRL = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.cbxLayout = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudStartblatt, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.None
        Me.btnOK.Location = New System.Drawing.Point(276, 617)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(118, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "Projekt erstellen"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(16, 617)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(118, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnFormat
        '
        Me.btnFormat.Location = New System.Drawing.Point(266, 105)
        Me.btnFormat.Name = "btnFormat"
        Me.btnFormat.Size = New System.Drawing.Size(100, 23)
        Me.btnFormat.TabIndex = 14
        Me.btnFormat.Text = "Format ändern"
        Me.btnFormat.UseVisualStyleBackColor = True
        '
        'btnOrdner
        '
        Me.btnOrdner.Location = New System.Drawing.Point(272, 65)
        Me.btnOrdner.Name = "btnOrdner"
        Me.btnOrdner.Size = New System.Drawing.Size(100, 23)
        Me.btnOrdner.TabIndex = 0
        Me.btnOrdner.Text = "Ordner ändern"
        Me.btnOrdner.UseVisualStyleBackColor = True
        '
        'txtOrdner
        '
        Me.txtOrdner.Location = New System.Drawing.Point(91, 19)
        Me.txtOrdner.Multiline = True
        Me.txtOrdner.Name = "txtOrdner"
        Me.txtOrdner.ReadOnly = True
        Me.txtOrdner.Size = New System.Drawing.Size(281, 38)
        Me.txtOrdner.TabIndex = 21
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(21, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 13)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "Speicherort:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblRabatt)
        Me.GroupBox1.Controls.Add(Me.txtRabatt)
        Me.GroupBox1.Controls.Add(Me.lblAN2)
        Me.GroupBox1.Controls.Add(Me.lblBV2)
        Me.GroupBox1.Controls.Add(Me.nudStartblatt)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtBV2)
        Me.GroupBox1.Controls.Add(Me.lblAN1)
        Me.GroupBox1.Controls.Add(Me.txtAN2)
        Me.GroupBox1.Controls.Add(Me.Label21)
        Me.GroupBox1.Controls.Add(Me.txtProjektname)
        Me.GroupBox1.Controls.Add(Me.lblBV1)
        Me.GroupBox1.Controls.Add(Me.txtAN1)
        Me.GroupBox1.Controls.Add(Me.txtBV1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(378, 201)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Projektdetails"
        '
        'lblRabatt
        '
        Me.lblRabatt.AutoSize = True
        Me.lblRabatt.Location = New System.Drawing.Point(190, 172)
        Me.lblRabatt.Name = "lblRabatt"
        Me.lblRabatt.Size = New System.Drawing.Size(120, 13)
        Me.lblRabatt.TabIndex = 28
        Me.lblRabatt.Text = "Projektrabatt in Prozent:"
        Me.lblRabatt.Visible = False
        '
        'txtRabatt
        '
        Me.txtRabatt.Location = New System.Drawing.Point(316, 169)
        Me.txtRabatt.Name = "txtRabatt"
        Me.txtRabatt.Size = New System.Drawing.Size(50, 20)
        Me.txtRabatt.TabIndex = 27
        Me.txtRabatt.Text = "0,00"
        Me.txtRabatt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtRabatt.Visible = False
        '
        'lblAN2
        '
        Me.lblAN2.Location = New System.Drawing.Point(5, 105)
        Me.lblAN2.Name = "lblAN2"
        Me.lblAN2.Size = New System.Drawing.Size(80, 13)
        Me.lblAN2.TabIndex = 26
        Me.lblAN2.Text = "Nr. Siemens:"
        Me.lblAN2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAN2.Visible = False
        '
        'lblBV2
        '
        Me.lblBV2.Location = New System.Drawing.Point(5, 46)
        Me.lblBV2.Name = "lblBV2"
        Me.lblBV2.Size = New System.Drawing.Size(80, 13)
        Me.lblBV2.TabIndex = 25
        Me.lblBV2.Text = "Bearbeiter:"
        Me.lblBV2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblBV2.Visible = False
        '
        'nudStartblatt
        '
        Me.nudStartblatt.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudStartblatt.Location = New System.Drawing.Point(91, 169)
        Me.nudStartblatt.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.nudStartblatt.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudStartblatt.Name = "nudStartblatt"
        Me.nudStartblatt.Size = New System.Drawing.Size(78, 20)
        Me.nudStartblatt.TabIndex = 24
        Me.nudStartblatt.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(33, 172)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(52, 13)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Startblatt:"
        '
        'txtBV2
        '
        Me.txtBV2.Location = New System.Drawing.Point(91, 43)
        Me.txtBV2.Name = "txtBV2"
        Me.txtBV2.Size = New System.Drawing.Size(275, 20)
        Me.txtBV2.TabIndex = 1
        '
        'lblAN1
        '
        Me.lblAN1.Location = New System.Drawing.Point(5, 79)
        Me.lblAN1.Name = "lblAN1"
        Me.lblAN1.Size = New System.Drawing.Size(80, 13)
        Me.lblAN1.TabIndex = 21
        Me.lblAN1.Text = "Auftragnehmer:"
        Me.lblAN1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAN2
        '
        Me.txtAN2.Location = New System.Drawing.Point(91, 102)
        Me.txtAN2.Name = "txtAN2"
        Me.txtAN2.Size = New System.Drawing.Size(275, 20)
        Me.txtAN2.TabIndex = 3
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(16, 139)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(69, 13)
        Me.Label21.TabIndex = 19
        Me.Label21.Text = "Projektname:"
        '
        'txtProjektname
        '
        Me.txtProjektname.Location = New System.Drawing.Point(91, 136)
        Me.txtProjektname.Name = "txtProjektname"
        Me.txtProjektname.Size = New System.Drawing.Size(275, 20)
        Me.txtProjektname.TabIndex = 4
        '
        'lblBV1
        '
        Me.lblBV1.Location = New System.Drawing.Point(5, 20)
        Me.lblBV1.Name = "lblBV1"
        Me.lblBV1.Size = New System.Drawing.Size(80, 13)
        Me.lblBV1.TabIndex = 16
        Me.lblBV1.Text = "Bauvorhaben:"
        Me.lblBV1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAN1
        '
        Me.txtAN1.Location = New System.Drawing.Point(91, 76)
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
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblLV)
        Me.GroupBox2.Controls.Add(Me.txtLV)
        Me.GroupBox2.Controls.Add(Me.txtFormat)
        Me.GroupBox2.Controls.Add(Me.btnLV)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.btnFormat)
        Me.GroupBox2.Controls.Add(Me.cbxFormatArt)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 219)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(378, 138)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "OZ-Format oder LV wählen"
        '
        'lblLV
        '
        Me.lblLV.AutoSize = True
        Me.lblLV.Location = New System.Drawing.Point(62, 81)
        Me.lblLV.Name = "lblLV"
        Me.lblLV.Size = New System.Drawing.Size(23, 13)
        Me.lblLV.TabIndex = 30
        Me.lblLV.Text = "LV:"
        '
        'txtLV
        '
        Me.txtLV.Location = New System.Drawing.Point(91, 78)
        Me.txtLV.Name = "txtLV"
        Me.txtLV.ReadOnly = True
        Me.txtLV.Size = New System.Drawing.Size(275, 20)
        Me.txtLV.TabIndex = 29
        '
        'txtFormat
        '
        Me.txtFormat.Location = New System.Drawing.Point(91, 48)
        Me.txtFormat.Name = "txtFormat"
        Me.txtFormat.ReadOnly = True
        Me.txtFormat.Size = New System.Drawing.Size(275, 20)
        Me.txtFormat.TabIndex = 28
        '
        'btnLV
        '
        Me.btnLV.Location = New System.Drawing.Point(266, 104)
        Me.btnLV.Name = "btnLV"
        Me.btnLV.Size = New System.Drawing.Size(100, 23)
        Me.btnLV.TabIndex = 1
        Me.btnLV.Text = "LV auswählen"
        Me.btnLV.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(25, 51)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 13)
        Me.Label4.TabIndex = 26
        Me.Label4.Text = "OZ-Format:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(25, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(60, 13)
        Me.Label6.TabIndex = 25
        Me.Label6.Text = "OZ-Format:"
        '
        'cbxFormatArt
        '
        Me.cbxFormatArt.FormattingEnabled = True
        Me.cbxFormatArt.Items.AddRange(New Object() {"aus LV importieren", "manuell festlegen"})
        Me.cbxFormatArt.Location = New System.Drawing.Point(91, 18)
        Me.cbxFormatArt.Name = "cbxFormatArt"
        Me.cbxFormatArt.Size = New System.Drawing.Size(275, 21)
        Me.cbxFormatArt.TabIndex = 0
        Me.cbxFormatArt.Text = "aus LV importieren"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cbxStandardordner)
        Me.GroupBox3.Controls.Add(Me.txtOrdner)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.btnOrdner)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 506)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(378, 97)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Speicherort auswählen"
        '
        'cbxStandardordner
        '
        Me.cbxStandardordner.AutoSize = True
        Me.cbxStandardordner.Checked = True
        Me.cbxStandardordner.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxStandardordner.Location = New System.Drawing.Point(91, 69)
        Me.cbxStandardordner.Name = "cbxStandardordner"
        Me.cbxStandardordner.Size = New System.Drawing.Size(161, 17)
        Me.cbxStandardordner.TabIndex = 23
        Me.cbxStandardordner.Text = "als Standardordner festlegen"
        Me.cbxStandardordner.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.cbxÜberschriften)
        Me.GroupBox4.Controls.Add(Me.lblRL)
        Me.GroupBox4.Controls.Add(Me.txtRL)
        Me.GroupBox4.Controls.Add(Me.btnRL)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 363)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(378, 78)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Raumliste wählen"
        '
        'cbxÜberschriften
        '
        Me.cbxÜberschriften.AutoSize = True
        Me.cbxÜberschriften.Location = New System.Drawing.Point(91, 49)
        Me.cbxÜberschriften.Name = "cbxÜberschriften"
        Me.cbxÜberschriften.Size = New System.Drawing.Size(158, 17)
        Me.cbxÜberschriften.TabIndex = 31
        Me.cbxÜberschriften.Text = "enthält Spaltenüberschriften"
        Me.cbxÜberschriften.UseVisualStyleBackColor = True
        '
        'lblRL
        '
        Me.lblRL.AutoSize = True
        Me.lblRL.Location = New System.Drawing.Point(29, 22)
        Me.lblRL.Name = "lblRL"
        Me.lblRL.Size = New System.Drawing.Size(56, 13)
        Me.lblRL.TabIndex = 30
        Me.lblRL.Text = "Raumliste:"
        '
        'txtRL
        '
        Me.txtRL.Location = New System.Drawing.Point(91, 19)
        Me.txtRL.Name = "txtRL"
        Me.txtRL.ReadOnly = True
        Me.txtRL.Size = New System.Drawing.Size(275, 20)
        Me.txtRL.TabIndex = 29
        '
        'btnRL
        '
        Me.btnRL.Location = New System.Drawing.Point(266, 45)
        Me.btnRL.Name = "btnRL"
        Me.btnRL.Size = New System.Drawing.Size(100, 23)
        Me.btnRL.TabIndex = 0
        Me.btnRL.Text = "RL auswählen"
        Me.btnRL.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cbxLayout)
        Me.GroupBox5.Controls.Add(Me.Label2)
        Me.GroupBox5.Location = New System.Drawing.Point(12, 447)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(378, 53)
        Me.GroupBox5.TabIndex = 6
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Layout wählen"
        '
        'cbxLayout
        '
        Me.cbxLayout.FormattingEnabled = True
        Me.cbxLayout.Location = New System.Drawing.Point(91, 19)
        Me.cbxLayout.Name = "cbxLayout"
        Me.cbxLayout.Size = New System.Drawing.Size(275, 21)
        Me.cbxLayout.TabIndex = 31
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 13)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Layout:"
        '
        'frmNeuesProjekt
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(406, 647)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmNeuesProjekt"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Neues 64Bit Projekt erstellen"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudStartblatt, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnFormat As System.Windows.Forms.Button
    Friend WithEvents btnOrdner As System.Windows.Forms.Button
    Friend WithEvents txtOrdner As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents fbdSpeicherort As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ofdLV As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents txtProjektname As System.Windows.Forms.TextBox
    Friend WithEvents lblBV1 As System.Windows.Forms.Label
    Friend WithEvents txtAN1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBV1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblLV As System.Windows.Forms.Label
    Friend WithEvents txtLV As System.Windows.Forms.TextBox
    Friend WithEvents txtFormat As System.Windows.Forms.TextBox
    Friend WithEvents btnLV As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cbxFormatArt As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents lblRL As System.Windows.Forms.Label
    Friend WithEvents txtRL As System.Windows.Forms.TextBox
    Friend WithEvents btnRL As System.Windows.Forms.Button
    Friend WithEvents cbxÜberschriften As System.Windows.Forms.CheckBox
    Friend WithEvents txtAN2 As System.Windows.Forms.TextBox
    Friend WithEvents lblAN1 As System.Windows.Forms.Label
    Friend WithEvents txtBV2 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cbxLayout As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbxStandardordner As System.Windows.Forms.CheckBox
    Friend WithEvents nudStartblatt As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblAN2 As System.Windows.Forms.Label
    Friend WithEvents lblBV2 As System.Windows.Forms.Label
    Friend WithEvents lblRabatt As System.Windows.Forms.Label
    Friend WithEvents txtRabatt As System.Windows.Forms.TextBox
End Class
