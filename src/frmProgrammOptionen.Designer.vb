<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgrammOptionen
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnVorlagenOrdnerÄndern As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtVorlagenOrdner As System.Windows.Forms.TextBox
    Friend WithEvents chbFormelnDrucken As System.Windows.Forms.CheckBox
    Friend WithEvents chbTestzeitraumHinweis As System.Windows.Forms.CheckBox
    Friend WithEvents nudNachkommastellenMengen As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtStandardordner As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents fbdStandardordner As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudNachkommastellenPreise As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbxEuroPreise As System.Windows.Forms.CheckBox
    Friend WithEvents cbxUebertraegeAusblenden As System.Windows.Forms.CheckBox
    Friend WithEvents cbxKommentare As System.Windows.Forms.CheckBox
    Friend WithEvents cbxTausender As System.Windows.Forms.CheckBox
    Friend WithEvents Button2 As System.Windows.Forms.Button

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.btnVorlagenOrdnerÄndern = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtVorlagenOrdner = New System.Windows.Forms.TextBox()
        Me.chbFormelnDrucken = New System.Windows.Forms.CheckBox()
        Me.chbTestzeitraumHinweis = New System.Windows.Forms.CheckBox()
        Me.nudNachkommastellenMengen = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtStandardordner = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.fbdStandardordner = New System.Windows.Forms.FolderBrowserDialog()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudNachkommastellenPreise = New System.Windows.Forms.NumericUpDown()
        Me.cbxEuroPreise = New System.Windows.Forms.CheckBox()
        Me.cbxUebertraegeAusblenden = New System.Windows.Forms.CheckBox()
        Me.cbxKommentare = New System.Windows.Forms.CheckBox()
        Me.cbxTausender = New System.Windows.Forms.CheckBox()
        CType(Me.nudNachkommastellenMengen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNachkommastellenPreise, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(419, 203)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(90, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Speichern"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(15, 203)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Abbrechen"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'btnVorlagenOrdnerÄndern
        '
        Me.btnVorlagenOrdnerÄndern.Location = New System.Drawing.Point(436, 0)
        Me.btnVorlagenOrdnerÄndern.Name = "btnVorlagenOrdnerÄndern"
        Me.btnVorlagenOrdnerÄndern.Size = New System.Drawing.Size(75, 23)
        Me.btnVorlagenOrdnerÄndern.TabIndex = 6
        Me.btnVorlagenOrdnerÄndern.Text = "Ändern"
        Me.btnVorlagenOrdnerÄndern.UseVisualStyleBackColor = True
        Me.btnVorlagenOrdnerÄndern.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(79, 13)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Vorlagenordner"
        Me.Label7.Visible = False
        '
        'txtVorlagenOrdner
        '
        Me.txtVorlagenOrdner.Location = New System.Drawing.Point(93, 3)
        Me.txtVorlagenOrdner.Name = "txtVorlagenOrdner"
        Me.txtVorlagenOrdner.ReadOnly = True
        Me.txtVorlagenOrdner.Size = New System.Drawing.Size(337, 20)
        Me.txtVorlagenOrdner.TabIndex = 5
        Me.txtVorlagenOrdner.Visible = False
        '
        'chbFormelnDrucken
        '
        Me.chbFormelnDrucken.AutoSize = True
        Me.chbFormelnDrucken.Location = New System.Drawing.Point(15, 25)
        Me.chbFormelnDrucken.Name = "chbFormelnDrucken"
        Me.chbFormelnDrucken.Size = New System.Drawing.Size(172, 17)
        Me.chbFormelnDrucken.TabIndex = 7
        Me.chbFormelnDrucken.Text = "Formeln im Ausdruck darstellen"
        Me.chbFormelnDrucken.UseVisualStyleBackColor = True
        '
        'chbTestzeitraumHinweis
        '
        Me.chbTestzeitraumHinweis.AutoSize = True
        Me.chbTestzeitraumHinweis.Checked = True
        Me.chbTestzeitraumHinweis.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbTestzeitraumHinweis.Location = New System.Drawing.Point(15, 178)
        Me.chbTestzeitraumHinweis.Name = "chbTestzeitraumHinweis"
        Me.chbTestzeitraumHinweis.Size = New System.Drawing.Size(235, 17)
        Me.chbTestzeitraumHinweis.TabIndex = 9
        Me.chbTestzeitraumHinweis.Text = "Hinweis bei Ablauf des Testzeitraums zeigen"
        Me.chbTestzeitraumHinweis.UseVisualStyleBackColor = True
        '
        'nudNachkommastellenMengen
        '
        Me.nudNachkommastellenMengen.Location = New System.Drawing.Point(15, 49)
        Me.nudNachkommastellenMengen.Maximum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.nudNachkommastellenMengen.Name = "nudNachkommastellenMengen"
        Me.nudNachkommastellenMengen.Size = New System.Drawing.Size(34, 20)
        Me.nudNachkommastellenMengen.TabIndex = 10
        Me.nudNachkommastellenMengen.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(55, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(189, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Anzahl Nachkommastellen für Mengen"
        '
        'txtStandardordner
        '
        Me.txtStandardordner.Location = New System.Drawing.Point(15, 120)
        Me.txtStandardordner.Name = "txtStandardordner"
        Me.txtStandardordner.ReadOnly = True
        Me.txtStandardordner.Size = New System.Drawing.Size(436, 20)
        Me.txtStandardordner.TabIndex = 13
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(455, 117)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(54, 23)
        Me.btnBrowse.TabIndex = 14
        Me.btnBrowse.Text = "Ändern"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 102)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(164, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Standardordner für neue Projekte"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(55, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(179, 13)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Anzahl Nachkommastellen für Preise"
        '
        'nudNachkommastellenPreise
        '
        Me.nudNachkommastellenPreise.Location = New System.Drawing.Point(15, 75)
        Me.nudNachkommastellenPreise.Maximum = New Decimal(New Integer() {4, 0, 0, 0})
        Me.nudNachkommastellenPreise.Name = "nudNachkommastellenPreise"
        Me.nudNachkommastellenPreise.Size = New System.Drawing.Size(34, 20)
        Me.nudNachkommastellenPreise.TabIndex = 16
        Me.nudNachkommastellenPreise.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'cbxEuroPreise
        '
        Me.cbxEuroPreise.AutoSize = True
        Me.cbxEuroPreise.Location = New System.Drawing.Point(263, 77)
        Me.cbxEuroPreise.Name = "cbxEuroPreise"
        Me.cbxEuroPreise.Size = New System.Drawing.Size(112, 17)
        Me.cbxEuroPreise.TabIndex = 18
        Me.cbxEuroPreise.Text = "Preise im €-Format"
        Me.cbxEuroPreise.UseVisualStyleBackColor = True
        '
        'cbxUebertraegeAusblenden
        '
        Me.cbxUebertraegeAusblenden.AutoSize = True
        Me.cbxUebertraegeAusblenden.Location = New System.Drawing.Point(263, 25)
        Me.cbxUebertraegeAusblenden.Name = "cbxUebertraegeAusblenden"
        Me.cbxUebertraegeAusblenden.Size = New System.Drawing.Size(185, 17)
        Me.cbxUebertraegeAusblenden.TabIndex = 19
        Me.cbxUebertraegeAusblenden.Text = "Überträge im Ausdruck verbergen"
        Me.cbxUebertraegeAusblenden.UseVisualStyleBackColor = True
        '
        'cbxKommentare
        '
        Me.cbxKommentare.AutoSize = True
        Me.cbxKommentare.Location = New System.Drawing.Point(263, 25)
        Me.cbxKommentare.Name = "cbxKommentare"
        Me.cbxKommentare.Size = New System.Drawing.Size(192, 17)
        Me.cbxKommentare.TabIndex = 20
        Me.cbxKommentare.Text = "Kommentare im Ausdruck anzeigen"
        Me.cbxKommentare.UseVisualStyleBackColor = True
        '
        'cbxTausender
        '
        Me.cbxTausender.AutoSize = True
        Me.cbxTausender.Location = New System.Drawing.Point(263, 52)
        Me.cbxTausender.Name = "cbxTausender"
        Me.cbxTausender.Size = New System.Drawing.Size(190, 17)
        Me.cbxTausender.TabIndex = 21
        Me.cbxTausender.Text = "Zahlen mit Tausendertrennzeichen"
        Me.cbxTausender.UseVisualStyleBackColor = True
        '
        'frmProgrammOptionen
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(521, 237)
        Me.Controls.Add(Me.cbxTausender)
        Me.Controls.Add(Me.cbxKommentare)
        Me.Controls.Add(Me.cbxUebertraegeAusblenden)
        Me.Controls.Add(Me.cbxEuroPreise)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.nudNachkommastellenPreise)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtStandardordner)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.nudNachkommastellenMengen)
        Me.Controls.Add(Me.chbTestzeitraumHinweis)
        Me.Controls.Add(Me.btnVorlagenOrdnerÄndern)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtVorlagenOrdner)
        Me.Controls.Add(Me.chbFormelnDrucken)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgrammOptionen"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "EPIC 64Bit Aufmaßmodul 2.0 Einstellungen"
        CType(Me.nudNachkommastellenMengen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNachkommastellenPreise, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
