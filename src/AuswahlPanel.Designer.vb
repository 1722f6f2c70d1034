<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AuswahlPanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnAbwählen = New System.Windows.Forms.Button()
        Me.btnAuswählen = New System.Windows.Forms.Button()
        Me.btnFiltern = New System.Windows.Forms.Button()
        Me.txtFilter = New System.Windows.Forms.TextBox()
        Me.gbx = New System.Windows.Forms.GroupBox()
        Me.lblQuelle = New System.Windows.Forms.Label()
        Me.lblGewählt = New System.Windows.Forms.Label()
        Me.lbxQuelle = New System.Windows.Forms.ListBox()
        Me.lbxGewählt = New System.Windows.Forms.ListBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.gbx.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAbwählen
        '
        Me.btnAbwählen.Location = New System.Drawing.Point(167, 146)
        Me.btnAbwählen.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAbwählen.Name = "btnAbwählen"
        Me.btnAbwählen.Size = New System.Drawing.Size(20, 20)
        Me.btnAbwählen.TabIndex = 50
        Me.btnAbwählen.Text = "<"
        Me.ToolTip.SetToolTip(Me.btnAbwählen, "markierte Positionen aus der Auswahlliste löschen")
        Me.btnAbwählen.UseVisualStyleBackColor = True
        '
        'btnAuswählen
        '
        Me.btnAuswählen.Location = New System.Drawing.Point(167, 114)
        Me.btnAuswählen.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAuswählen.Name = "btnAuswählen"
        Me.btnAuswählen.Size = New System.Drawing.Size(20, 20)
        Me.btnAuswählen.TabIndex = 49
        Me.btnAuswählen.Text = ">"
        Me.ToolTip.SetToolTip(Me.btnAuswählen, "markierte Positionen in die Auswahlliste übernehmen")
        Me.btnAuswählen.UseVisualStyleBackColor = True
        '
        'btnFiltern
        '
        Me.btnFiltern.Location = New System.Drawing.Point(244, 19)
        Me.btnFiltern.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFiltern.Name = "btnFiltern"
        Me.btnFiltern.Size = New System.Drawing.Size(99, 22)
        Me.btnFiltern.TabIndex = 45
        Me.btnFiltern.Text = "filtern"
        Me.ToolTip.SetToolTip(Me.btnFiltern, "markiert die dem Suchtext entsprechenden Elemente des LVs")
        Me.btnFiltern.UseVisualStyleBackColor = True
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(59, 21)
        Me.txtFilter.Margin = New System.Windows.Forms.Padding(2)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(181, 20)
        Me.txtFilter.TabIndex = 44
        Me.ToolTip.SetToolTip(Me.txtFilter, "Eingabe eines Suchtextes, * für 0 oder beliebig viele Zeichen, ? für ein beliebig" & _
        "es Zeichen, # für eine beliebige Ziffer")
        '
        'gbx
        '
        Me.gbx.Controls.Add(Me.lblQuelle)
        Me.gbx.Controls.Add(Me.btnAbwählen)
        Me.gbx.Controls.Add(Me.btnAuswählen)
        Me.gbx.Controls.Add(Me.lblGewählt)
        Me.gbx.Controls.Add(Me.lbxQuelle)
        Me.gbx.Controls.Add(Me.lbxGewählt)
        Me.gbx.Controls.Add(Me.btnFiltern)
        Me.gbx.Controls.Add(Me.txtFilter)
        Me.gbx.Controls.Add(Me.Label4)
        Me.gbx.Location = New System.Drawing.Point(0, 0)
        Me.gbx.Margin = New System.Windows.Forms.Padding(2)
        Me.gbx.Name = "gbx"
        Me.gbx.Padding = New System.Windows.Forms.Padding(2)
        Me.gbx.Size = New System.Drawing.Size(350, 221)
        Me.gbx.TabIndex = 43
        Me.gbx.TabStop = False
        Me.gbx.Text = "GroupBox1"
        '
        'lblQuelle
        '
        Me.lblQuelle.AutoSize = True
        Me.lblQuelle.Location = New System.Drawing.Point(10, 50)
        Me.lblQuelle.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblQuelle.Name = "lblQuelle"
        Me.lblQuelle.Size = New System.Drawing.Size(0, 13)
        Me.lblQuelle.TabIndex = 51
        '
        'lblGewählt
        '
        Me.lblGewählt.AutoSize = True
        Me.lblGewählt.Location = New System.Drawing.Point(188, 50)
        Me.lblGewählt.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblGewählt.Name = "lblGewählt"
        Me.lblGewählt.Size = New System.Drawing.Size(0, 13)
        Me.lblGewählt.TabIndex = 48
        '
        'lbxQuelle
        '
        Me.lbxQuelle.FormattingEnabled = True
        Me.lbxQuelle.HorizontalScrollbar = True
        Me.lbxQuelle.Location = New System.Drawing.Point(12, 67)
        Me.lbxQuelle.Margin = New System.Windows.Forms.Padding(2)
        Me.lbxQuelle.Name = "lbxQuelle"
        Me.lbxQuelle.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbxQuelle.Size = New System.Drawing.Size(153, 147)
        Me.lbxQuelle.TabIndex = 47
        '
        'lbxGewählt
        '
        Me.lbxGewählt.FormattingEnabled = True
        Me.lbxGewählt.HorizontalScrollbar = True
        Me.lbxGewählt.Location = New System.Drawing.Point(190, 67)
        Me.lbxGewählt.Margin = New System.Windows.Forms.Padding(2)
        Me.lbxGewählt.Name = "lbxGewählt"
        Me.lbxGewählt.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbxGewählt.Size = New System.Drawing.Size(153, 147)
        Me.lbxGewählt.TabIndex = 46
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 23)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(52, 13)
        Me.Label4.TabIndex = 43
        Me.Label4.Text = "Suchtext:"
        '
        'AuswahlPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gbx)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "AuswahlPanel"
        Me.Size = New System.Drawing.Size(352, 223)
        Me.gbx.ResumeLayout(False)
        Me.gbx.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents gbx As System.Windows.Forms.GroupBox
    Friend WithEvents btnAbwählen As System.Windows.Forms.Button
    Friend WithEvents btnAuswählen As System.Windows.Forms.Button
    Friend WithEvents lblGewählt As System.Windows.Forms.Label
    Friend WithEvents lbxQuelle As System.Windows.Forms.ListBox
    Friend WithEvents lbxGewählt As System.Windows.Forms.ListBox
    Friend WithEvents btnFiltern As System.Windows.Forms.Button
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblQuelle As System.Windows.Forms.Label

End Class
