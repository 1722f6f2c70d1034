Option Explicit On
Option Strict On
''' <summary>
''' Base for wrappers around another collection. Data, LV, RL, layout, formatter and printing are
''' all taken from the wrapped object.
''' </summary>
Public MustInherit Class Datenauswertung
    Inherits AbstrakteDatensammlung

    Protected m_datensammlung As AbstrakteDatensammlung

    Public Sub New(ByRef i_datensammlung As AbstrakteDatensammlung)
        m_datensammlung = i_datensammlung
    End Sub

    Public Overrides Function GetDaten() As System.Collections.Generic.List(Of AuswertePosition)
        Return m_datensammlung.GetDaten()
    End Function

    Public Overrides Function GetZwischenergebnisse() As System.Collections.Generic.List(Of AuswertePosition)
        Return m_datensammlung.GetZwischenergebnisse()
    End Function

    Public Overrides Function GetLV() As LV
        Return m_datensammlung.GetLV()
    End Function

    Public Overrides Function GetRL() As RL
        Return m_datensammlung.GetRL()
    End Function

    Public Overrides Function GetLayout() As AufmaßLayout
        Return m_datensammlung.GetLayout()
    End Function

    Public Overrides Function GetFormatter() As OZFormatter
        Return m_datensammlung.GetFormatter()
    End Function

    Public Overrides Sub Print()
        m_datensammlung.Print()
    End Sub

    ''' <summary>
    ''' The wrapped collection is evaluated before this layer's own base evaluation, so the inner
    ''' results exist first.
    ''' </summary>
    Public Overrides Sub Auswerten()
        m_datensammlung.Auswerten()
        MyBase.Auswerten()
    End Sub

    ''' <summary>
    ''' Erzeugt eine tiefe Kopie der Daten
    ''' </summary>
    Public Overrides Function GetCopy() As AbstrakteDatensammlung
        ' The copy is a plain Datensammlung, not a wrapper. LV, RL, layout and formatter are
        ' passed on as the same objects, and only the positions go through Clone, added to the
        ' list GetDaten returns.
        Dim lv As LV = Me.GetLV
        Dim rl As RL = Me.GetRL
        Dim layout As AufmaßLayout = Me.GetLayout
        Dim formatter As OZFormatter = Me.GetFormatter

        Dim neusammlung As New Datensammlung(lv, rl, layout, formatter)

        For Each pos As AuswertePosition In Me.GetDaten
            neusammlung.GetDaten.Add(pos.Clone)
        Next

        Return neusammlung
    End Function
End Class
