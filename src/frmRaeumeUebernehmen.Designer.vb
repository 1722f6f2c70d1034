<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRäumeÜbernehmen
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents lbxBlätter As System.Windows.Forms.ListBox
    Friend WithEvents cbxDuplizieren As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPrompt = New System.Windows.Forms.Label
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.lbxBlätter = New System.Windows.Forms.ListBox
        Me.cbxDuplizieren = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.Location = New System.Drawing.Point(10, 9)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(272, 16)
        Me.lblPrompt.TabIndex = 0
        Me.lblPrompt.Text = "Räume übernehmen in Blätter:"
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(122, 235)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(12, 235)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Abbrechen"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'lbxBlätter
        '
        Me.lbxBlätter.FormattingEnabled = True
        Me.lbxBlätter.Location = New System.Drawing.Point(13, 28)
        Me.lbxBlätter.Name = "lbxBlätter"
        Me.lbxBlätter.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbxBlätter.Size = New System.Drawing.Size(148, 147)
        Me.lbxBlätter.TabIndex = 4
        '
        'cbxDuplizieren
        '
        Me.cbxDuplizieren.AutoSize = True
        Me.cbxDuplizieren.Checked = True
        Me.cbxDuplizieren.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxDuplizieren.Location = New System.Drawing.Point(13, 194)
        Me.cbxDuplizieren.Name = "cbxDuplizieren"
        Me.cbxDuplizieren.Size = New System.Drawing.Size(188, 17)
        Me.cbxDuplizieren.TabIndex = 5
        Me.cbxDuplizieren.Text = "vorhandene Positionen duplizieren"
        Me.cbxDuplizieren.UseVisualStyleBackColor = True
        '
        'frmRäumeÜbernehmen
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(209, 271)
        Me.Controls.Add(Me.cbxDuplizieren)
        Me.Controls.Add(Me.lbxBlätter)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblPrompt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRäumeÜbernehmen"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Räume übernehmen"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
