''' <summary>
''' erlaubt die Auswahl der Räume
''' </summary>
Public Class RaumAuswahlPanel
    Inherits AuswahlPanel

    ''' <summary>
    ''' Supplies the list box entries and the lookup that turns an entry's text back into a Raum;
    ''' both the filter and GetAuswahl depend on it.
    ''' </summary>
    Private m_RL As RL

    ''' <summary>
    ''' Relabels the inherited controls for rooms and fills the source list from i_RL, the same list
    ''' later used by StringToRaum, so each displayed entry can be resolved back to its room.
    ''' </summary>
    Public Sub New(ByRef i_RL As RL)
        m_RL = i_RL

        gbx.Text = "Räume auswählen"
        lblGewählt.Text = "Ausgewählte Räume"
        lblQuelle.Text = "Raumliste"
        btnFiltern.Text = "Treffer markieren"
        ToolTip.SetToolTip(btnFiltern, "markiert die dem Suchtext entsprechenden Räume in der Raumliste")
        ToolTip.SetToolTip(btnAbwählen, "entfernt die markierten Räume aus der Auswahlliste")
        ToolTip.SetToolTip(btnAuswählen, "übernimmt die markierten Räume der Raumliste in die Auswahlliste")
        FülleRaumListBox(m_RL, lbxQuelle)
    End Sub


    Public Overrides Sub btnFiltern_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbxQuelle.ClearSelected()
        For i As Integer = 0 To lbxQuelle.Items.Count - 1
            ' Like applies Visual Basic pattern matching to the room number, so a filter "1.*"
            ' selects "1.04" and "1.10". An empty filter matches only an empty number. Earlier
            ' selections are cleared first, so only current matches stay marked.
            If m_RL.StringToRaum(lbxQuelle.Items(i).ToString).RaumNummer Like txtFilter.Text Then
                lbxQuelle.SetSelected(i, True)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Resolves the entries moved into the chosen list back to rooms through the same room list.
    ''' </summary>
    Public Function GetAuswahl() As Collections.Generic.List(Of Raum)
        Return GetAlleRäumeFromListBox(m_RL, lbxGewählt)
    End Function
End Class

''' <summary>
''' erlaubt die Auswahl der Positionen
''' </summary>
Public Class PositionsAuswahlPanel
    Inherits AuswahlPanel

    Private m_LV As LV
    Private m_formatter As OZFormatter

    ''' <summary>
    ''' The formatter is kept because it is used both to fill the list and to convert entries back
    ''' to positions, so the displayed text and the lookup stay in step.
    ''' </summary>
    Public Sub New(ByRef i_LV As LV, ByVal i_formatter As OZFormatter)
        m_LV = i_LV
        m_formatter = i_formatter

        gbx.Text = "Positionen auswählen"
        lblGewählt.Text = "Ausgewählte Positionen"
        lblQuelle.Text = "LV"
        btnFiltern.Text = "Treffer markieren"
        ToolTip.SetToolTip(btnFiltern, "markiert die dem Suchtext entsprechenden Positionen im LV")
        ToolTip.SetToolTip(btnAbwählen, "entfernt die markierten Positionen aus der Auswahlliste")
        ToolTip.SetToolTip(btnAuswählen, "übernimmt die markierten Positionen des LVs in die Auswahlliste")
        FüllePositionsListBox(m_LV, m_formatter, lbxQuelle)
    End Sub


    Public Overrides Sub btnFiltern_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        lbxQuelle.ClearSelected()
        For i As Integer = 0 To lbxQuelle.Items.Count - 1
            ' Matches the pattern against the formatted ordinal number, so "01.*" selects every
            ' entry whose OZFormat starts with "01.".
            If m_LV.StringToPosition(lbxQuelle.Items(i).ToString, m_formatter).OZFormat Like txtFilter.Text Then
                lbxQuelle.SetSelected(i, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves the chosen entries to positions with the same LV and formatter that filled the
    ''' list.
    ''' </summary>
    Public Function GetAuswahl() As Collections.Generic.List(Of LVPosition)
        Return GetAllePositionenFromListBox(m_LV, m_formatter, lbxGewählt)
    End Function
End Class
