Imports System.Windows.Forms

Public Class FormularFunktionen
  ''' <summary>
  ''' holt die markierten Räume aus der ListBox und stellt sie als Raum bereit
  ''' </summary>
  Public Shared Function GetMarkierteRäumeFromListBox(ByRef i_RL As RL, ByRef i_lbx As ListBox) As List(Of Raum)
    Dim lstraum As New List(Of Raum)
    For Each item As String In i_lbx.SelectedItems
      lstraum.Add(i_RL.StringToRaum(item))
    Next
    Return lstraum
  End Function

  ''' <summary>
  ''' holt alle Räume aus einer ListBox und stellt sie als Raum bereit
  ''' </summary>
  Public Shared Function GetAlleRäumeFromListBox(ByRef i_RL As RL, ByRef i_lbx As ListBox) As List(Of Raum)
    Dim lstraum As New List(Of Raum)
    For Each item As String In i_lbx.Items
      lstraum.Add(i_RL.StringToRaum(item))
    Next
    Return lstraum
  End Function


  ''' <summary>
  ''' holt die markierten Positionen aus der ListBox und stellt sie als LVPosition bereit
  ''' </summary>
  Public Shared Function GetMarkiertePositionenFromListBox(ByRef i_LV As LV, ByRef i_formatter As OZFormatter, ByRef i_lbx As ListBox) As List(Of LVPosition)
    Dim lstlvpos As New List(Of LVPosition)
    For Each item As String In i_lbx.SelectedItems
      lstlvpos.Add(i_LV.StringToPosition(item, i_formatter))
    Next
    Return lstlvpos
  End Function

  ''' <summary>
  ''' holt alle Positionen aus einer ListBox und stellt sie als LVPosition bereit
  ''' </summary>
  Public Shared Function GetAllePositionenFromListBox(ByRef i_LV As LV, ByRef i_formatter As OZFormatter, ByRef i_lbx As ListBox) As List(Of LVPosition)
    Dim lstlvpos As New List(Of LVPosition)
    For Each item As String In i_lbx.Items
      lstlvpos.Add(i_LV.StringToPosition(item, i_formatter))
    Next
    Return lstlvpos
  End Function

  Public Shared Sub FüllePositionsListBox(ByRef i_lv As LV, ByRef i_formatter As OZFormatter, ByRef i_lbx As ListBox)
    For Each str As String In i_lv.ToDropdownStringArray(i_formatter, "")
      i_lbx.Items.Add(str)
    Next
  End Sub

  Public Shared Sub FülleRaumListBox(ByRef i_rl As RL, ByRef i_lbx As ListBox)
    For Each str As String In i_rl.ToDropdownStringArray()
      i_lbx.Items.Add(str)
    Next
  End Sub

  Public Shared Sub FülleRaumCheckedListBox(ByRef i_rl As RL, ByRef i_lbx As CheckedListBox)
    For Each str As String In i_rl.ToDropdownStringArray()
      i_lbx.Items.Add(str)
    Next
  End Sub
  
End Class
