<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmÜber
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmÜber))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblZeitlichBegrenzt = New System.Windows.Forms.Label()
        Me.lblLink = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblAblaufdatum = New System.Windows.Forms.Label()
        Me.lblLizenziert = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(306, 262)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Schließen"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'lblVersion
        '
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(47, 126)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(334, 23)
        Me.lblVersion.TabIndex = 1
        Me.lblVersion.Text = "64Bit Version "
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblZeitlichBegrenzt
        '
        Me.lblZeitlichBegrenzt.BackColor = System.Drawing.Color.Transparent
        Me.lblZeitlichBegrenzt.Location = New System.Drawing.Point(47, 161)
        Me.lblZeitlichBegrenzt.Name = "lblZeitlichBegrenzt"
        Me.lblZeitlichBegrenzt.Size = New System.Drawing.Size(334, 16)
        Me.lblZeitlichBegrenzt.TabIndex = 2
        Me.lblZeitlichBegrenzt.Text = "Zeitlich begrenzte Testversion"
        Me.lblZeitlichBegrenzt.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLink
        '
        Me.lblLink.BackColor = System.Drawing.Color.Transparent
        Me.lblLink.Location = New System.Drawing.Point(47, 226)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(334, 19)
        Me.lblLink.TabIndex = 3
        Me.lblLink.TabStop = True
        Me.lblLink.Text = "http://www.vantor-software.example"
        Me.lblLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(47, 210)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(334, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Weitere Infos und Software-Updates unter"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAblaufdatum
        '
        Me.lblAblaufdatum.BackColor = System.Drawing.Color.Transparent
        Me.lblAblaufdatum.Location = New System.Drawing.Point(44, 177)
        Me.lblAblaufdatum.Name = "lblAblaufdatum"
        Me.lblAblaufdatum.Size = New System.Drawing.Size(337, 22)
        Me.lblAblaufdatum.TabIndex = 5
        Me.lblAblaufdatum.Text = "30.06.2011"
        Me.lblAblaufdatum.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLizenziert
        '
        Me.lblLizenziert.BackColor = System.Drawing.Color.Transparent
        Me.lblLizenziert.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLizenziert.Location = New System.Drawing.Point(44, 153)
        Me.lblLizenziert.Name = "lblLizenziert"
        Me.lblLizenziert.Size = New System.Drawing.Size(337, 57)
        Me.lblLizenziert.TabIndex = 10
        Me.lblLizenziert.Text = "freigeschaltet für"
        Me.lblLizenziert.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblLizenziert.Visible = False
        '
        'frmÜber
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ClientSize = New System.Drawing.Size(419, 307)
        Me.Controls.Add(Me.lblLizenziert)
        Me.Controls.Add(Me.lblAblaufdatum)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblLink)
        Me.Controls.Add(Me.lblZeitlichBegrenzt)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmÜber"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Vantor 64Bit Aufmaßmodul 2.0"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblZeitlichBegrenzt As System.Windows.Forms.Label
    Friend WithEvents lblLink As System.Windows.Forms.LinkLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblAblaufdatum As System.Windows.Forms.Label
    Friend WithEvents lblLizenziert As System.Windows.Forms.Label
End Class
