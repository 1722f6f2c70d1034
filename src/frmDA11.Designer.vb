<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDA11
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
        Me.rbt1979 = New System.Windows.Forms.RadioButton()
        Me.rbt2009 = New System.Windows.Forms.RadioButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.gbxREBNorm = New System.Windows.Forms.GroupBox()
        Me.gbxNullen = New System.Windows.Forms.GroupBox()
        Me.rbnLeerzeichen = New System.Windows.Forms.RadioButton()
        Me.rbnNullen = New System.Windows.Forms.RadioButton()
        Me.cbxKommentare = New System.Windows.Forms.CheckBox()
        Me.cbxFormeln = New System.Windows.Forms.CheckBox()
        Me.gbxREBNorm.SuspendLayout()
        Me.gbxNullen.SuspendLayout()
        Me.SuspendLayout()
        '
        'rbt1979
        '
        Me.rbt1979.AutoSize = True
        Me.rbt1979.Location = New System.Drawing.Point(10, 23)
        Me.rbt1979.Name = "rbt1979"
        Me.rbt1979.Size = New System.Drawing.Size(155, 17)
        Me.rbt1979.TabIndex = 0
        Me.rbt1979.TabStop = True
        Me.rbt1979.Text = "REB 23.003 Ausgabe 1979"
        Me.rbt1979.UseVisualStyleBackColor = True
        '
        'rbt2009
        '
        Me.rbt2009.AutoSize = True
        Me.rbt2009.Checked = True
        Me.rbt2009.Location = New System.Drawing.Point(10, 46)
        Me.rbt2009.Name = "rbt2009"
        Me.rbt2009.Size = New System.Drawing.Size(155, 17)
        Me.rbt2009.TabIndex = 1
        Me.rbt2009.TabStop = True
        Me.rbt2009.Text = "REB 23.003 Ausgabe 2009"
        Me.rbt2009.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button1.Location = New System.Drawing.Point(87, 236)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'gbxREBNorm
        '
        Me.gbxREBNorm.Controls.Add(Me.rbt1979)
        Me.gbxREBNorm.Controls.Add(Me.rbt2009)
        Me.gbxREBNorm.Location = New System.Drawing.Point(12, 12)
        Me.gbxREBNorm.Name = "gbxREBNorm"
        Me.gbxREBNorm.Size = New System.Drawing.Size(242, 76)
        Me.gbxREBNorm.TabIndex = 4
        Me.gbxREBNorm.TabStop = False
        Me.gbxREBNorm.Text = "DA11-Datei erzeugen nach"
        '
        'gbxNullen
        '
        Me.gbxNullen.Controls.Add(Me.rbnLeerzeichen)
        Me.gbxNullen.Controls.Add(Me.rbnNullen)
        Me.gbxNullen.Location = New System.Drawing.Point(12, 106)
        Me.gbxNullen.Name = "gbxNullen"
        Me.gbxNullen.Size = New System.Drawing.Size(242, 76)
        Me.gbxNullen.TabIndex = 5
        Me.gbxNullen.TabStop = False
        Me.gbxNullen.Text = "Unbelegte numerische OZ-Stellen"
        '
        'rbnLeerzeichen
        '
        Me.rbnLeerzeichen.AutoSize = True
        Me.rbnLeerzeichen.Location = New System.Drawing.Point(10, 23)
        Me.rbnLeerzeichen.Name = "rbnLeerzeichen"
        Me.rbnLeerzeichen.Size = New System.Drawing.Size(196, 17)
        Me.rbnLeerzeichen.TabIndex = 0
        Me.rbnLeerzeichen.Text = "füllen mit Leerzeichen (z.B.   1 1  10)"
        Me.rbnLeerzeichen.UseVisualStyleBackColor = True
        '
        'rbnNullen
        '
        Me.rbnNullen.AutoSize = True
        Me.rbnNullen.Checked = True
        Me.rbnNullen.Location = New System.Drawing.Point(10, 46)
        Me.rbnNullen.Name = "rbnNullen"
        Me.rbnNullen.Size = New System.Drawing.Size(177, 17)
        Me.rbnNullen.TabIndex = 1
        Me.rbnNullen.TabStop = True
        Me.rbnNullen.Text = "füllen mit Nullen (z.B. 01010010)"
        Me.rbnNullen.UseVisualStyleBackColor = True
        '
        'cbxKommentare
        '
        Me.cbxKommentare.AutoSize = True
        Me.cbxKommentare.Location = New System.Drawing.Point(22, 211)
        Me.cbxKommentare.Name = "cbxKommentare"
        Me.cbxKommentare.Size = New System.Drawing.Size(140, 17)
        Me.cbxKommentare.TabIndex = 7
        Me.cbxKommentare.Text = "Kommentare exportieren"
        Me.cbxKommentare.UseVisualStyleBackColor = True
        '
        'cbxFormeln
        '
        Me.cbxFormeln.AutoSize = True
        Me.cbxFormeln.Checked = True
        Me.cbxFormeln.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbxFormeln.Location = New System.Drawing.Point(22, 188)
        Me.cbxFormeln.Name = "cbxFormeln"
        Me.cbxFormeln.Size = New System.Drawing.Size(118, 17)
        Me.cbxFormeln.TabIndex = 8
        Me.cbxFormeln.Text = "Formeln exportieren"
        Me.cbxFormeln.UseVisualStyleBackColor = True
        '
        'frmDA11
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(266, 267)
        Me.Controls.Add(Me.cbxFormeln)
        Me.Controls.Add(Me.cbxKommentare)
        Me.Controls.Add(Me.gbxNullen)
        Me.Controls.Add(Me.gbxREBNorm)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDA11"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "DA11 Exporteinstellungen"
        Me.gbxREBNorm.ResumeLayout(false)
        Me.gbxREBNorm.PerformLayout
        Me.gbxNullen.ResumeLayout(false)
        Me.gbxNullen.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents rbt1979 As System.Windows.Forms.RadioButton
    Friend WithEvents rbt2009 As System.Windows.Forms.RadioButton
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents gbxREBNorm As System.Windows.Forms.GroupBox
    Friend WithEvents gbxNullen As System.Windows.Forms.GroupBox
    Friend WithEvents rbnLeerzeichen As System.Windows.Forms.RadioButton
    Friend WithEvents rbnNullen As System.Windows.Forms.RadioButton
    Friend WithEvents cbxKommentare As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFormeln As System.Windows.Forms.CheckBox
End Class
