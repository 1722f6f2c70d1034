<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblPromptStand As System.Windows.Forms.Label
    Friend WithEvents lblInfoText As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPromptStand = New System.Windows.Forms.Label
        Me.lblInfoText = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblPromptStand
        '
        Me.lblPromptStand.Location = New System.Drawing.Point(10, 8)
        Me.lblPromptStand.Name = "lblPromptStand"
        Me.lblPromptStand.Size = New System.Drawing.Size(272, 23)
        Me.lblPromptStand.TabIndex = 0
        Me.lblPromptStand.Text = "Aktueller Stand der Berechnung:"
        '
        'lblInfoText
        '
        Me.lblInfoText.Location = New System.Drawing.Point(10, 32)
        Me.lblInfoText.Name = "lblInfoText"
        Me.lblInfoText.Size = New System.Drawing.Size(305, 33)
        Me.lblInfoText.TabIndex = 1
        Me.lblInfoText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmInfo
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(327, 74)
        Me.Controls.Add(Me.lblInfoText)
        Me.Controls.Add(Me.lblPromptStand)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmInfo"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Bitte haben Sie etwas Geduld..."
        Me.ResumeLayout(False)

    End Sub
End Class
