''' <summary>
''' Dialog for choosing rooms and positions: the constructor fills both list boxes from the given RL
''' and LV, radio buttons enable each list box, and the caller then reads the choice through
''' RäumeUndPositionen, GetRäume and GetPositionen.
''' </summary>
Public Class frmBaustellenaufmaß
    Sub New(ByRef i_lv As LV, ByRef i_formatter As OZFormatter, ByRef i_rl As RL)
        InitializeComponent()
        m_lv = i_lv
        m_RL = i_rl
        m_formatter = i_formatter

        FormularFunktionen.FülleRaumListBox(i_rl, lbxRäume)
        FormularFunktionen.FüllePositionsListBox(i_lv, i_formatter, lbxPositionen)
    End Sub

    ''' <summary>
    ''' False only when the no-rooms option is checked, which is also the case where GetRäume
    ''' returns Nothing.
    ''' </summary>
    Public Function RäumeUndPositionen() As Boolean
        Return (Not rbnKeineRäume.Checked)
    End Function

    ''' <summary>
    ''' The room list box accepts input only while the selected-rooms option is checked.
    ''' </summary>
    Private Sub rbnAusgewRäume_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnAusgewRäume.CheckedChanged
        If rbnAusgewRäume.Checked Then
            lbxRäume.Enabled = True
        Else
            lbxRäume.Enabled = False
        End If
    End Sub

    Private Sub rbnAusgewPos_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbnAusgewPos.CheckedChanged
        If rbnAusgewPos.Checked Then
            lbxPositionen.Enabled = True
        Else
            lbxPositionen.Enabled = False
        End If
    End Sub

    Public Function GetRäume() As List(Of Raum)
        If rbnAlleRäume.Checked Then
            Return m_RL.GetRäume()
        ElseIf rbnKeineRäume.Checked Then
            ' Nothing rather than an empty list marks the no-rooms choice, so callers must test
            ' for it before iterating.
            Return Nothing
        Else
            Return FormularFunktionen.GetMarkierteRäumeFromListBox(m_RL, lbxRäume)
        End If
    End Function

    Public Function GetPositionen() As List(Of LVPosition)
        If rbnAllePos.Checked Then
            Return m_lv.GetPositionen
        Else
            ' Any choice other than all positions reads the marked entries, using the LV and
            ' formatter that filled the list box.
            Return FormularFunktionen.GetMarkiertePositionenFromListBox(m_lv, m_formatter, lbxPositionen)
        End If
    End Function

    Private m_lv As LV
    Private m_RL As RL
    Private m_formatter As OZFormatter
End Class
