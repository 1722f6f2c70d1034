''' <summary>
''' Form showing a caption, a prompt and a dropdown filled from a string list, preselecting the
''' requested entry when its index exists.
''' </summary>
Public Class frmNutzerAuswahl

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByRef i_überschrift As String, ByRef i_auswahltext As String, ByRef i_liste As List(Of String), Optional ByRef i_selected As Integer = 0)

        InitializeComponent()
        Me.Text = i_überschrift
        lblPrompt.Text = i_auswahltext
        For Each i As String In i_liste
            cbxAuswahl.Items.Add(i)
        Next
        ' With three entries, only 0 to 2 select; 3 or -2 leave no entry selected.
        If i_selected >= 0 AndAlso i_selected < cbxAuswahl.Items.Count Then
            cbxAuswahl.SelectedIndex = i_selected
        Else
            cbxAuswahl.SelectedIndex = -1
        End If
    End Sub
End Class
