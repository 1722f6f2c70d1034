''' <summary>
''' Dialog whose second constructor fills a combo box with strings and preselects one.
''' </summary>
Public Class frmBlattKopieren

    Sub New()
        InitializeComponent()
    End Sub

    Sub New(ByRef i_liste As List(Of String), Optional ByRef i_selected As Integer = 0)
        InitializeComponent()
        For Each i As String In i_liste
            cbxAuswahl.Items.Add(i)
        Next
        ' An index outside the list, such as 5 for three items, leaves nothing selected.
        If (i_selected >= 0 AndAlso i_selected < cbxAuswahl.Items.Count) Then
            cbxAuswahl.SelectedIndex = i_selected
        Else
            cbxAuswahl.SelectedIndex = -1
        End If

    End Sub

End Class
