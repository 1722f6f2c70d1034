<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Me.lblInfo = New System.Windows.Forms.Label
        Me.lblLink = New System.Windows.Forms.LinkLabel
        Me.lblKeinUpdate = New System.Windows.Forms.Label
        Me.lblUpdate = New System.Windows.Forms.Label
        Me.btnSchließen = New System.Windows.Forms.Button
        Me.txtInfos = New System.Windows.Forms.TextBox
        Me.lblÄnderungen = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblInfo.Location = New System.Drawing.Point(47, 295)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(334, 54)
        Me.lblInfo.TabIndex = 2
        Me.lblInfo.Text = "Bittte laden Sie das Update herunter und installieren Sie es im selben Ordner wie" & _
            " auch das Contoso 64Bit Aufmaßmodul. Excel muss dabei geschlossen sein."
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLink
        '
        Me.lblLink.BackColor = System.Drawing.Color.Transparent
        Me.lblLink.Location = New System.Drawing.Point(48, 172)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(334, 26)
        Me.lblLink.TabIndex = 3
        Me.lblLink.TabStop = True
        Me.lblLink.Text = "http://www.contoso-software.example"
        Me.lblLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblKeinUpdate
        '
        Me.lblKeinUpdate.BackColor = System.Drawing.Color.Transparent
        Me.lblKeinUpdate.Location = New System.Drawing.Point(48, 161)
        Me.lblKeinUpdate.Name = "lblKeinUpdate"
        Me.lblKeinUpdate.Size = New System.Drawing.Size(334, 37)
        Me.lblKeinUpdate.TabIndex = 4
        Me.lblKeinUpdate.Text = "Das Aufmaßmodul ist auf dem aktuellsten Stand. Es ist kein neues Update verfügbar." & _
            ""
        Me.lblKeinUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblUpdate
        '
        Me.lblUpdate.BackColor = System.Drawing.Color.Transparent
        Me.lblUpdate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpdate.ForeColor = System.Drawing.Color.Black
        Me.lblUpdate.Location = New System.Drawing.Point(47, 149)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(334, 23)
        Me.lblUpdate.TabIndex = 6
        Me.lblUpdate.Text = "Eine neue Version ist verfügbar unter:"
        Me.lblUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnSchließen
        '
        Me.btnSchließen.BackColor = System.Drawing.SystemColors.Control
        Me.btnSchließen.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSchließen.Location = New System.Drawing.Point(173, 352)
        Me.btnSchließen.Name = "btnSchließen"
        Me.btnSchließen.Size = New System.Drawing.Size(75, 23)
        Me.btnSchließen.TabIndex = 7
        Me.btnSchließen.Text = "Schließen"
        Me.btnSchließen.UseVisualStyleBackColor = False
        '
        'txtInfos
        '
        Me.txtInfos.Location = New System.Drawing.Point(50, 228)
        Me.txtInfos.Multiline = True
        Me.txtInfos.Name = "txtInfos"
        Me.txtInfos.Size = New System.Drawing.Size(322, 64)
        Me.txtInfos.TabIndex = 8
        '
        'lblÄnderungen
        '
        Me.lblÄnderungen.AutoSize = True
        Me.lblÄnderungen.Location = New System.Drawing.Point(50, 209)
        Me.lblÄnderungen.Name = "lblÄnderungen"
        Me.lblÄnderungen.Size = New System.Drawing.Size(207, 13)
        Me.lblÄnderungen.TabIndex = 9
        Me.lblÄnderungen.Text = "Das Update enthält folgende Änderungen:"
        '
        'frmUpdate
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(419, 386)
        Me.Controls.Add(Me.lblÄnderungen)
        Me.Controls.Add(Me.txtInfos)
        Me.Controls.Add(Me.btnSchließen)
        Me.Controls.Add(Me.lblUpdate)
        Me.Controls.Add(Me.lblLink)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.lblKeinUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Contoso 64Bit Aufmaßmodul 2.0 Updates"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lblLink As System.Windows.Forms.LinkLabel
    Friend WithEvents lblKeinUpdate As System.Windows.Forms.Label
    Friend WithEvents lblUpdate As System.Windows.Forms.Label
    Friend WithEvents btnSchließen As System.Windows.Forms.Button
    Friend WithEvents txtInfos As System.Windows.Forms.TextBox
    Friend WithEvents lblÄnderungen As System.Windows.Forms.Label
End Class
