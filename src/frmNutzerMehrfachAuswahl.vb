Imports System

Public Class frmNutzerMehrfachAuswahl

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Items are added in list order, so checked indices from GetAuswahl match positions in
    ''' i_liste.
    ''' </summary>
    Public Sub New(ByRef i_überschrift As String, ByRef i_auswahltext As String, ByRef i_liste As List(Of String), Optional ByRef i_alleMarkiert As Boolean = False)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Text = i_überschrift
        Me.lblPrompt.Text = i_auswahltext
        For Each l_x As String In i_liste
            cbxAuswahl.Items.Add(l_x)
        Next
        If i_alleMarkiert Then
            For i_index As Integer = 0 To cbxAuswahl.Items.Count - 1 Step 1
                cbxAuswahl.SetItemChecked(i_index, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns zero-based indices of the ticked entries in ascending order, or an empty list when
    ''' none are ticked.
    ''' </summary>
    Public Function GetAuswahl() As List(Of Integer)
        Dim l_liste As New List(Of Integer)
        For Each i_index As Integer In cbxAuswahl.CheckedIndices()
            l_liste.Add(i_index)
        Next
        Return l_liste
    End Function

End Class
