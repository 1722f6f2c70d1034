<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBaustellenaufmaß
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
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lbxPositionen As System.Windows.Forms.ListBox
    Friend WithEvents lbxRäume As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnAusgewRäume As System.Windows.Forms.RadioButton
    Friend WithEvents rbnAlleRäume As System.Windows.Forms.RadioButton
    Friend WithEvents rbnKeineRäume As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnAusgewPos As System.Windows.Forms.RadioButton
    Friend WithEvents rbnAllePos As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Button2 As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.lbxPositionen = New System.Windows.Forms.ListBox()
        Me.lbxRäume = New System.Windows.Forms.ListBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbnAusgewRäume = New System.Windows.Forms.RadioButton()
        Me.rbnAlleRäume = New System.Windows.Forms.RadioButton()
        Me.rbnKeineRäume = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rbnAusgewPos = New System.Windows.Forms.RadioButton()
        Me.rbnAllePos = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(519, 456)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Location = New System.Drawing.Point(23, 456)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Abbrechen"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'lbxPositionen
        '
        Me.lbxPositionen.Enabled = False
        Me.lbxPositionen.FormattingEnabled = True
        Me.lbxPositionen.Location = New System.Drawing.Point(15, 103)
        Me.lbxPositionen.Name = "lbxPositionen"
        Me.lbxPositionen.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbxPositionen.Size = New System.Drawing.Size(294, 264)
        Me.lbxPositionen.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.lbxPositionen, "Positionen durch Klicken mit gehaltener Shift- oder Strg-Taste markieren")
        '
        'lbxRäume
        '
        Me.lbxRäume.Enabled = False
        Me.lbxRäume.FormattingEnabled = True
        Me.lbxRäume.Location = New System.Drawing.Point(15, 103)
        Me.lbxRäume.Name = "lbxRäume"
        Me.lbxRäume.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbxRäume.Size = New System.Drawing.Size(202, 264)
        Me.lbxRäume.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.lbxRäume, "Räume durch Klicken mit gehaltener Shift- oder Strg-Taste markieren")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbnAusgewRäume)
        Me.GroupBox1.Controls.Add(Me.rbnAlleRäume)
        Me.GroupBox1.Controls.Add(Me.rbnKeineRäume)
        Me.GroupBox1.Controls.Add(Me.lbxRäume)
        Me.GroupBox1.Location = New System.Drawing.Point(363, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(231, 420)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Räume"
        '
        'rbnAusgewRäume
        '
        Me.rbnAusgewRäume.AutoSize = True
        Me.rbnAusgewRäume.Location = New System.Drawing.Point(15, 67)
        Me.rbnAusgewRäume.Name = "rbnAusgewRäume"
        Me.rbnAusgewRäume.Size = New System.Drawing.Size(184, 17)
        Me.rbnAusgewRäume.TabIndex = 10
        Me.rbnAusgewRäume.Text = "ausgewählte Räume übernehmen"
        Me.rbnAusgewRäume.UseVisualStyleBackColor = True
        '
        'rbnAlleRäume
        '
        Me.rbnAlleRäume.AutoSize = True
        Me.rbnAlleRäume.Location = New System.Drawing.Point(15, 43)
        Me.rbnAlleRäume.Name = "rbnAlleRäume"
        Me.rbnAlleRäume.Size = New System.Drawing.Size(140, 17)
        Me.rbnAlleRäume.TabIndex = 9
        Me.rbnAlleRäume.Text = "alle Räume übernehmen"
        Me.rbnAlleRäume.UseVisualStyleBackColor = True
        '
        'rbnKeineRäume
        '
        Me.rbnKeineRäume.AutoSize = True
        Me.rbnKeineRäume.Checked = True
        Me.rbnKeineRäume.Location = New System.Drawing.Point(15, 19)
        Me.rbnKeineRäume.Name = "rbnKeineRäume"
        Me.rbnKeineRäume.Size = New System.Drawing.Size(150, 17)
        Me.rbnKeineRäume.TabIndex = 8
        Me.rbnKeineRäume.TabStop = True
        Me.rbnKeineRäume.Text = "keine Räume übernehmen"
        Me.rbnKeineRäume.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rbnAusgewPos)
        Me.GroupBox2.Controls.Add(Me.rbnAllePos)
        Me.GroupBox2.Controls.Add(Me.lbxPositionen)
        Me.GroupBox2.Location = New System.Drawing.Point(23, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(325, 420)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Positionen"
        '
        'rbnAusgewPos
        '
        Me.rbnAusgewPos.AutoSize = True
        Me.rbnAusgewPos.Location = New System.Drawing.Point(15, 55)
        Me.rbnAusgewPos.Name = "rbnAusgewPos"
        Me.rbnAusgewPos.Size = New System.Drawing.Size(199, 17)
        Me.rbnAusgewPos.TabIndex = 8
        Me.rbnAusgewPos.Text = "ausgewählte Positionen übernehmen"
        Me.rbnAusgewPos.UseVisualStyleBackColor = True
        '
        'rbnAllePos
        '
        Me.rbnAllePos.AutoSize = True
        Me.rbnAllePos.Checked = True
        Me.rbnAllePos.Location = New System.Drawing.Point(15, 31)
        Me.rbnAllePos.Name = "rbnAllePos"
        Me.rbnAllePos.Size = New System.Drawing.Size(155, 17)
        Me.rbnAllePos.TabIndex = 7
        Me.rbnAllePos.TabStop = True
        Me.rbnAllePos.Text = "alle Positionen übernehmen"
        Me.rbnAllePos.UseVisualStyleBackColor = True
        '
        'frmBaustellenaufmaß
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(614, 498)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBaustellenaufmaß"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Baustellenaufmaß erstellen"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
