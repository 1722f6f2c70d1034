<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cbxNorm = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblNormInfo = New System.Windows.Forms.Label()
        Me.cbxNum1 = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbxNum2 = New System.Windows.Forms.ComboBox()
        Me.cbxNum3 = New System.Windows.Forms.ComboBox()
        Me.cbxNum4 = New System.Windows.Forms.ComboBox()
        Me.cbxNum5 = New System.Windows.Forms.ComboBox()
        Me.cbxNumP = New System.Windows.Forms.ComboBox()
        Me.cbxNumI = New System.Windows.Forms.ComboBox()
        Me.cbxAlignI = New System.Windows.Forms.ComboBox()
        Me.cbxAlignP = New System.Windows.Forms.ComboBox()
        Me.cbxAlign5 = New System.Windows.Forms.ComboBox()
        Me.cbxAlign4 = New System.Windows.Forms.ComboBox()
        Me.cbxAlign3 = New System.Windows.Forms.ComboBox()
        Me.cbxAlign2 = New System.Windows.Forms.ComboBox()
        Me.cbxAlign1 = New System.Windows.Forms.ComboBox()
        Me.nud1 = New System.Windows.Forms.NumericUpDown()
        Me.nud2 = New System.Windows.Forms.NumericUpDown()
        Me.nud3 = New System.Windows.Forms.NumericUpDown()
        Me.nud4 = New System.Windows.Forms.NumericUpDown()
        Me.nud5 = New System.Windows.Forms.NumericUpDown()
        Me.nudP = New System.Windows.Forms.NumericUpDown()
        Me.nudI = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.lblMaske = New System.Windows.Forms.Label()
        Me.lblHierarchieWarnung = New System.Windows.Forms.Label()
        CType(Me.nud1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudP, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudI, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(304, 360)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(205, 360)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Abbrechen"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 365)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "OZ-Maske:"
        '
        'cbxNorm
        '
        Me.cbxNorm.FormattingEnabled = True
        Me.cbxNorm.Items.AddRange(New Object() {"GAEB DA 1990", "GAEB DA 2000", "GAEB DA 2000 XML"})
        Me.cbxNorm.Location = New System.Drawing.Point(12, 25)
        Me.cbxNorm.Name = "cbxNorm"
        Me.cbxNorm.Size = New System.Drawing.Size(146, 21)
        Me.cbxNorm.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "GAEB DA Norm"
        '
        'lblNormInfo
        '
        Me.lblNormInfo.Location = New System.Drawing.Point(18, 245)
        Me.lblNormInfo.Name = "lblNormInfo"
        Me.lblNormInfo.Size = New System.Drawing.Size(361, 75)
        Me.lblNormInfo.TabIndex = 6
        Me.lblNormInfo.Text = "Erklärung zur ausgewählten GAEB-Norm"
        '
        'cbxNum1
        '
        Me.cbxNum1.FormattingEnabled = True
        Me.cbxNum1.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNum1.Location = New System.Drawing.Point(164, 81)
        Me.cbxNum1.Name = "cbxNum1"
        Me.cbxNum1.Size = New System.Drawing.Size(116, 21)
        Me.cbxNum1.TabIndex = 7
        Me.cbxNum1.Tag = "2000XML"
        Me.cbxNum1.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(18, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Tag = ""
        Me.Label3.Text = "1. Hierarchieebene"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 106)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Tag = ""
        Me.Label4.Text = "2. Hierarchieebene"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(18, 128)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(97, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Tag = ""
        Me.Label5.Text = "3. Hierarchieebene"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(18, 150)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(97, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Tag = ""
        Me.Label6.Text = "4. Hierarchieebene"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(18, 172)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(97, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Tag = "2000"
        Me.Label7.Text = "5. Hierarchieebene"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(36, 194)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(79, 13)
        Me.Label8.TabIndex = 13
        Me.Label8.Tag = ""
        Me.Label8.Text = "Positionsebene"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(52, 216)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(63, 13)
        Me.Label9.TabIndex = 14
        Me.Label9.Tag = ""
        Me.Label9.Text = "Indexebene"
        '
        'cbxNum2
        '
        Me.cbxNum2.FormattingEnabled = True
        Me.cbxNum2.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNum2.Location = New System.Drawing.Point(164, 103)
        Me.cbxNum2.Name = "cbxNum2"
        Me.cbxNum2.Size = New System.Drawing.Size(116, 21)
        Me.cbxNum2.TabIndex = 15
        Me.cbxNum2.Tag = "2000XML"
        Me.cbxNum2.Visible = False
        '
        'cbxNum3
        '
        Me.cbxNum3.FormattingEnabled = True
        Me.cbxNum3.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNum3.Location = New System.Drawing.Point(164, 125)
        Me.cbxNum3.Name = "cbxNum3"
        Me.cbxNum3.Size = New System.Drawing.Size(116, 21)
        Me.cbxNum3.TabIndex = 16
        Me.cbxNum3.Tag = "2000XML"
        Me.cbxNum3.Visible = False
        '
        'cbxNum4
        '
        Me.cbxNum4.FormattingEnabled = True
        Me.cbxNum4.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNum4.Location = New System.Drawing.Point(164, 147)
        Me.cbxNum4.Name = "cbxNum4"
        Me.cbxNum4.Size = New System.Drawing.Size(116, 21)
        Me.cbxNum4.TabIndex = 17
        Me.cbxNum4.Tag = "2000XML"
        Me.cbxNum4.Visible = False
        '
        'cbxNum5
        '
        Me.cbxNum5.FormattingEnabled = True
        Me.cbxNum5.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNum5.Location = New System.Drawing.Point(164, 169)
        Me.cbxNum5.Name = "cbxNum5"
        Me.cbxNum5.Size = New System.Drawing.Size(116, 21)
        Me.cbxNum5.TabIndex = 18
        Me.cbxNum5.Tag = "2000XML"
        Me.cbxNum5.Visible = False
        '
        'cbxNumP
        '
        Me.cbxNumP.FormattingEnabled = True
        Me.cbxNumP.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNumP.Location = New System.Drawing.Point(164, 191)
        Me.cbxNumP.Name = "cbxNumP"
        Me.cbxNumP.Size = New System.Drawing.Size(116, 21)
        Me.cbxNumP.TabIndex = 19
        Me.cbxNumP.Tag = "2000XML"
        Me.cbxNumP.Visible = False
        '
        'cbxNumI
        '
        Me.cbxNumI.FormattingEnabled = True
        Me.cbxNumI.Items.AddRange(New Object() {"alphanumerisch", "numerisch"})
        Me.cbxNumI.Location = New System.Drawing.Point(164, 213)
        Me.cbxNumI.Name = "cbxNumI"
        Me.cbxNumI.Size = New System.Drawing.Size(116, 21)
        Me.cbxNumI.TabIndex = 20
        Me.cbxNumI.Tag = "2000XML"
        Me.cbxNumI.Visible = False
        '
        'cbxAlignI
        '
        Me.cbxAlignI.FormattingEnabled = True
        Me.cbxAlignI.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlignI.Location = New System.Drawing.Point(286, 213)
        Me.cbxAlignI.Name = "cbxAlignI"
        Me.cbxAlignI.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlignI.TabIndex = 27
        Me.cbxAlignI.Tag = "2000XML"
        Me.cbxAlignI.Visible = False
        '
        'cbxAlignP
        '
        Me.cbxAlignP.FormattingEnabled = True
        Me.cbxAlignP.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlignP.Location = New System.Drawing.Point(286, 191)
        Me.cbxAlignP.Name = "cbxAlignP"
        Me.cbxAlignP.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlignP.TabIndex = 26
        Me.cbxAlignP.Tag = "2000XML"
        Me.cbxAlignP.Visible = False
        '
        'cbxAlign5
        '
        Me.cbxAlign5.FormattingEnabled = True
        Me.cbxAlign5.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlign5.Location = New System.Drawing.Point(286, 169)
        Me.cbxAlign5.Name = "cbxAlign5"
        Me.cbxAlign5.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlign5.TabIndex = 25
        Me.cbxAlign5.Tag = "2000XML"
        Me.cbxAlign5.Visible = False
        '
        'cbxAlign4
        '
        Me.cbxAlign4.FormattingEnabled = True
        Me.cbxAlign4.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlign4.Location = New System.Drawing.Point(286, 147)
        Me.cbxAlign4.Name = "cbxAlign4"
        Me.cbxAlign4.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlign4.TabIndex = 24
        Me.cbxAlign4.Tag = "2000XML"
        Me.cbxAlign4.Visible = False
        '
        'cbxAlign3
        '
        Me.cbxAlign3.FormattingEnabled = True
        Me.cbxAlign3.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlign3.Location = New System.Drawing.Point(286, 125)
        Me.cbxAlign3.Name = "cbxAlign3"
        Me.cbxAlign3.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlign3.TabIndex = 23
        Me.cbxAlign3.Tag = "2000XML"
        Me.cbxAlign3.Visible = False
        '
        'cbxAlign2
        '
        Me.cbxAlign2.FormattingEnabled = True
        Me.cbxAlign2.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlign2.Location = New System.Drawing.Point(286, 103)
        Me.cbxAlign2.Name = "cbxAlign2"
        Me.cbxAlign2.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlign2.TabIndex = 22
        Me.cbxAlign2.Tag = "2000XML"
        Me.cbxAlign2.Visible = False
        '
        'cbxAlign1
        '
        Me.cbxAlign1.FormattingEnabled = True
        Me.cbxAlign1.Items.AddRange(New Object() {"linksbündig", "rechtsbündig"})
        Me.cbxAlign1.Location = New System.Drawing.Point(286, 81)
        Me.cbxAlign1.Name = "cbxAlign1"
        Me.cbxAlign1.Size = New System.Drawing.Size(93, 21)
        Me.cbxAlign1.TabIndex = 21
        Me.cbxAlign1.Tag = "2000XML"
        Me.cbxAlign1.Visible = False
        '
        'nud1
        '
        Me.nud1.Cursor = System.Windows.Forms.Cursors.Default
        Me.nud1.Location = New System.Drawing.Point(121, 82)
        Me.nud1.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nud1.Name = "nud1"
        Me.nud1.ReadOnly = True
        Me.nud1.Size = New System.Drawing.Size(37, 20)
        Me.nud1.TabIndex = 28
        Me.nud1.Tag = ""
        '
        'nud2
        '
        Me.nud2.Cursor = System.Windows.Forms.Cursors.Default
        Me.nud2.Location = New System.Drawing.Point(121, 104)
        Me.nud2.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nud2.Name = "nud2"
        Me.nud2.ReadOnly = True
        Me.nud2.Size = New System.Drawing.Size(37, 20)
        Me.nud2.TabIndex = 29
        Me.nud2.Tag = ""
        '
        'nud3
        '
        Me.nud3.Cursor = System.Windows.Forms.Cursors.Default
        Me.nud3.Location = New System.Drawing.Point(121, 126)
        Me.nud3.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nud3.Name = "nud3"
        Me.nud3.ReadOnly = True
        Me.nud3.Size = New System.Drawing.Size(37, 20)
        Me.nud3.TabIndex = 30
        Me.nud3.Tag = ""
        '
        'nud4
        '
        Me.nud4.Cursor = System.Windows.Forms.Cursors.Default
        Me.nud4.Location = New System.Drawing.Point(121, 148)
        Me.nud4.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nud4.Name = "nud4"
        Me.nud4.ReadOnly = True
        Me.nud4.Size = New System.Drawing.Size(37, 20)
        Me.nud4.TabIndex = 31
        Me.nud4.Tag = ""
        '
        'nud5
        '
        Me.nud5.Cursor = System.Windows.Forms.Cursors.Default
        Me.nud5.Location = New System.Drawing.Point(121, 170)
        Me.nud5.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nud5.Name = "nud5"
        Me.nud5.ReadOnly = True
        Me.nud5.Size = New System.Drawing.Size(37, 20)
        Me.nud5.TabIndex = 32
        Me.nud5.Tag = "2000"
        '
        'nudP
        '
        Me.nudP.Cursor = System.Windows.Forms.Cursors.Default
        Me.nudP.Location = New System.Drawing.Point(121, 192)
        Me.nudP.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nudP.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudP.Name = "nudP"
        Me.nudP.ReadOnly = True
        Me.nudP.Size = New System.Drawing.Size(37, 20)
        Me.nudP.TabIndex = 33
        Me.nudP.Tag = ""
        Me.nudP.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudI
        '
        Me.nudI.Cursor = System.Windows.Forms.Cursors.Default
        Me.nudI.Location = New System.Drawing.Point(121, 214)
        Me.nudI.Maximum = New Decimal(New Integer() {14, 0, 0, 0})
        Me.nudI.Name = "nudI"
        Me.nudI.ReadOnly = True
        Me.nudI.Size = New System.Drawing.Size(37, 20)
        Me.nudI.TabIndex = 34
        Me.nudI.Tag = ""
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(161, 64)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(50, 13)
        Me.Label10.TabIndex = 35
        Me.Label10.Tag = "2000XML"
        Me.Label10.Text = "Datentyp"
        Me.Label10.Visible = False
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(283, 64)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 36
        Me.Label11.Tag = "2000XML"
        Me.Label11.Text = "Ausrichtung"
        Me.Label11.Visible = False
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(118, 65)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(39, 13)
        Me.Label12.TabIndex = 37
        Me.Label12.Tag = ""
        Me.Label12.Text = "Stellen"
        '
        'lblWarning
        '
        Me.lblWarning.ForeColor = System.Drawing.Color.Red
        Me.lblWarning.Location = New System.Drawing.Point(18, 320)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(361, 37)
        Me.lblWarning.TabIndex = 38
        Me.lblWarning.Text = "Das Maskenformat ist für die ausgewählte Norm nicht zulässig! Bitte ändern Sie di" & _
            "e Maske entsprechend!"
        Me.lblWarning.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblWarning.Visible = False
        '
        'lblMaske
        '
        Me.lblMaske.AutoSize = True
        Me.lblMaske.Location = New System.Drawing.Point(72, 365)
        Me.lblMaske.Name = "lblMaske"
        Me.lblMaske.Size = New System.Drawing.Size(62, 13)
        Me.lblMaske.TabIndex = 39
        Me.lblMaske.Tag = ""
        Me.lblMaske.Text = "1122PPPPI"
        '
        'lblHierarchieWarnung
        '
        Me.lblHierarchieWarnung.ForeColor = System.Drawing.Color.Red
        Me.lblHierarchieWarnung.Location = New System.Drawing.Point(18, 320)
        Me.lblHierarchieWarnung.Name = "lblHierarchieWarnung"
        Me.lblHierarchieWarnung.Size = New System.Drawing.Size(361, 37)
        Me.lblHierarchieWarnung.TabIndex = 40
        Me.lblHierarchieWarnung.Text = "Höhere Hierarchieebenen dürfen nicht unbelegt bleiben. Füllen Sie die Hierarchiee" & _
            "benen beginnend bei der höchsten Ebene aus!"
        Me.lblHierarchieWarnung.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblHierarchieWarnung.Visible = False
        '
        'frmOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(398, 393)
        Me.Controls.Add(Me.lblHierarchieWarnung)
        Me.Controls.Add(Me.lblMaske)
        Me.Controls.Add(Me.lblWarning)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.nudI)
        Me.Controls.Add(Me.nudP)
        Me.Controls.Add(Me.nud5)
        Me.Controls.Add(Me.nud4)
        Me.Controls.Add(Me.nud3)
        Me.Controls.Add(Me.nud2)
        Me.Controls.Add(Me.nud1)
        Me.Controls.Add(Me.cbxAlignI)
        Me.Controls.Add(Me.cbxAlignP)
        Me.Controls.Add(Me.cbxAlign5)
        Me.Controls.Add(Me.cbxAlign4)
        Me.Controls.Add(Me.cbxAlign3)
        Me.Controls.Add(Me.cbxAlign2)
        Me.Controls.Add(Me.cbxAlign1)
        Me.Controls.Add(Me.cbxNumI)
        Me.Controls.Add(Me.cbxNumP)
        Me.Controls.Add(Me.cbxNum5)
        Me.Controls.Add(Me.cbxNum4)
        Me.Controls.Add(Me.cbxNum3)
        Me.Controls.Add(Me.cbxNum2)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cbxNum1)
        Me.Controls.Add(Me.lblNormInfo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbxNorm)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmOptions"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OZ-Format Einstellungen"
        CType(Me.nud1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudP, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudI, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbxNorm As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblNormInfo As System.Windows.Forms.Label
    Friend WithEvents cbxNum1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cbxNum2 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxNum3 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxNum4 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxNum5 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxNumP As System.Windows.Forms.ComboBox
    Friend WithEvents cbxNumI As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlignI As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlignP As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlign5 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlign4 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlign3 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlign2 As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAlign1 As System.Windows.Forms.ComboBox
    Friend WithEvents nud1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents nud2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents nud3 As System.Windows.Forms.NumericUpDown
    Friend WithEvents nud4 As System.Windows.Forms.NumericUpDown
    Friend WithEvents nud5 As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudP As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudI As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents lblWarning As System.Windows.Forms.Label
    Friend WithEvents lblMaske As System.Windows.Forms.Label
    Friend WithEvents lblHierarchieWarnung As System.Windows.Forms.Label

End Class
