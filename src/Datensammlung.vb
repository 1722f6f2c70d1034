''' <summary>
''' Holds the evaluation positions of one collection together with the LV, RL, layout and formatter
''' objects it was created with. Positions are added through Hinzufügen. GetDaten hands out the live
''' list, so a caller such as an exporter that sorts it changes this collection's order. GetCopy
''' clones each position but shares the four references. Nothing in the class adds to the
''' intermediate-results list, and Zwischensumme reports False.
''' </summary>
Public Class Datensammlung
    Inherits AbstrakteDatensammlung

    Private m_daten As List(Of AuswertePosition)
    Private m_zwischenErgebnisse As List(Of AuswertePosition)

    Private m_lv As LV
    Private m_rl As RL
    Private m_layout As AufmaßLayout
    Private m_formatter As OZFormatter

    Public Sub New(ByRef i_lv As LV, ByRef i_rl As RL, ByRef i_layout As AufmaßLayout, ByRef i_formatter As OZFormatter)
        Me.m_lv = i_lv
        Me.m_rl = i_rl
        Me.m_layout = i_layout
        Me.m_formatter = i_formatter

        m_daten = New List(Of AuswertePosition)
        m_zwischenErgebnisse = New List(Of AuswertePosition)
    End Sub

    Public Overrides Function GetDaten() As List(Of AuswertePosition)
        ' Returns the internal list itself, not a copy, so any sorting or adding by the caller is
        ' seen by this collection.
        Return Me.m_daten
    End Function
    Public Overrides Function GetZwischenergebnisse() As List(Of AuswertePosition)
        Return Me.m_zwischenErgebnisse
    End Function

    Public Overrides Function GetLV() As LV
        Return Me.m_lv
    End Function
    Public Overrides Function GetLayout() As AufmaßLayout
        Return Me.m_layout
    End Function
    Public Overrides Function GetRL() As RL
        Return Me.m_rl
    End Function
    Public Overrides Function GetFormatter() As OZFormatter
        Return Me.m_formatter
    End Function

    Public Sub Hinzufügen(ByRef i_position As AuswertePosition)
        Me.m_daten.Add(i_position)
    End Sub

    Public Overrides Sub Print()
        Dim pos As AuswertePosition
        For Each pos In Me.m_daten
            ' Each position's GetString output is sent as a debug message in the Hinweis style, in
            ' list order.
            Nachrichtensteuerung.GetInstance().SendeDebugNachricht(pos.GetString(), "", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Next
    End Sub

    Protected Overrides Sub AendereAttribute(ByRef i_pos As AuswertePosition)

    End Sub

    Public Overrides Function GetCopy() As AbstrakteDatensammlung
        ' The copy receives the same LV, RL, layout and formatter objects; only the positions are
        ' cloned, and its intermediate-results list starts empty.
        Dim kopie As New Datensammlung(Me.m_lv, Me.m_rl, Me.m_layout, Me.m_formatter)
        For Each pos As AuswertePosition In Me.GetDaten
            kopie.GetDaten.Add(pos.Clone)
        Next
        Return kopie
    End Function

    Protected Sub SetDaten(ByVal i_daten As List(Of AuswertePosition))
        ' GetRange(0, Count) builds a new list holding the same position objects. Adding to or
        ' removing from the argument later does not affect m_daten, but changes made to the
        ' positions themselves do.
        Me.m_daten = i_daten.GetRange(0, i_daten.Count)
    End Sub

    '''<summary>
    '''NIE! IMMER FALSE ZURÜCKGEBEN!
    '''</summary>
    Protected Overrides Function Zwischensumme() As Boolean
        Return False
    End Function
End Class
