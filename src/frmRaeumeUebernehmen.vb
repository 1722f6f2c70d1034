''' <summary>
''' Dialog that lists the given sheet names and preselects the first one. Ticking the duplicate
''' checkbox switches the list to extended multi-selection; unticking it returns to single
''' selection. BlattListe returns the selected indices, which are positions in the list passed in,
''' not the names. PositionenDuplizieren reports the checkbox state.
''' </summary>
Public Class frmRäumeÜbernehmen

    Public Sub New()
        InitializeComponent()
    End Sub

	Public Sub New(ByRef i_liste As List(Of String))
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		For Each s As String In i_liste
			lbxBlätter.Items.Add(s)
		Next

		lbxBlätter.SelectedIndex = 0
	End Sub

    Public Function PositionenDuplizieren() As Boolean
        Return Me.cbxDuplizieren.Checked
    End Function

    Public Function BlattListe() As List(Of Integer)
        Dim r As New List(Of Integer)
        Dim i As Integer

        For Each i In Me.lbxBlätter.SelectedIndices
            r.Add(i)
        Next

        Return r
    End Function

    Private Sub cbxDuplizieren_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxDuplizieren.CheckedChanged
        If cbxDuplizieren.Checked Then
            lbxBlätter.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
        Else
            lbxBlätter.SelectionMode = Windows.Forms.SelectionMode.One
        End If
    End Sub
End Class
