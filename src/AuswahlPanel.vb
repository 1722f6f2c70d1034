''' <summary>
''' Base for a two-list selection panel: selected source items are copied into the chosen list, and
''' deselected items are removed from it again while their matching source entries are highlighted.
''' These handlers never change the source list itself. Filtering the source is left to derived
''' classes through btnFiltern_Click, which Enter in the filter box also triggers.
''' </summary>
Public MustInherit Class AuswahlPanel

    Private Sub btnAuswählen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAuswählen.Click

        Me.lbxGewählt.ClearSelected()
        For Each pos In Me.lbxQuelle.SelectedItems
            ' Contains skips duplicates, and each new item is selected, so after the click only
            ' the items just added are highlighted.
            If Not Me.lbxGewählt.Items.Contains(pos) Then
                Me.lbxGewählt.Items.Add(pos)
                Me.lbxGewählt.SetSelected(lbxGewählt.Items.Count() - 1, True)
            End If
        Next
        Me.lbxQuelle.ClearSelected()

    End Sub

    Private Sub btnAbwählen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbwählen.Click

        Dim strPos As String

        Me.lbxQuelle.ClearSelected()
        For Each pos In Me.lbxGewählt.SelectedItems
            strPos = pos
            ' Matches by text, so the source entries the removed items came from become selected.
            For i = 0 To lbxQuelle.Items.Count - 1
                If lbxQuelle.Items(i).ToString = strPos Then
                    lbxQuelle.SetSelected(i, True)
                End If
            Next
        Next

        ' SelectedItem is the first selected item, and removing it also drops its selection, so
        ' the loop ends once all selected items are gone; removing inside the For Each above would
        ' change the collection being enumerated.
        While lbxGewählt.SelectedItems.Count > 0
            lbxGewählt.Items.Remove(lbxGewählt.SelectedItem)
        End While


    End Sub

    Private Sub txtFilter_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFilter.KeyDown
        If e.KeyCode = Keys.Enter Then
            btnFiltern_Click(sender, e)
        End If
    End Sub

    Private Sub AuswahlPanel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Public MustOverride Sub btnFiltern_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFiltern.Click

End Class
