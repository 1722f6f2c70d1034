<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlattKopieren
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cbxAuswahl As System.Windows.Forms.ComboBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents cbxMengenKopieren As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.cbxAuswahl = New System.Windows.Forms.ComboBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.cbxMengenKopieren = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblPrompt
        '
        Me.lblPrompt.Location = New System.Drawing.Point(10, 8)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(272, 17)
        Me.lblPrompt.TabIndex = 0
        Me.lblPrompt.Text = "Kopie einfügen als Blatt Nr.:"
        '
        'cbxAuswahl
        '
        Me.cbxAuswahl.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxAuswahl.FormattingEnabled = True
        Me.cbxAuswahl.Location = New System.Drawing.Point(11, 28)
        Me.cbxAuswahl.Name = "cbxAuswahl"
        Me.cbxAuswahl.Size = New System.Drawing.Size(269, 21)
        Me.cbxAuswahl.TabIndex = 1
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(207, 93)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(12, 93)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Abbrechen"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'cbxMengenKopieren
        '
        Me.cbxMengenKopieren.AutoSize = True
        Me.cbxMengenKopieren.Location = New System.Drawing.Point(13, 60)
        Me.cbxMengenKopieren.Name = "cbxMengenKopieren"
        Me.cbxMengenKopieren.Size = New System.Drawing.Size(174, 17)
        Me.cbxMengenKopieren.TabIndex = 4
        Me.cbxMengenKopieren.Text = "eingetragene Mengen kopieren"
        Me.cbxMengenKopieren.UseVisualStyleBackColor = True
        '
        'frmBlattKopieren
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 128)
        Me.Controls.Add(Me.cbxMengenKopieren)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cbxAuswahl)
        Me.Controls.Add(Me.lblPrompt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBlattKopieren"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Blatt kopieren"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
