''' <summary>
''' Public-field record grouping OZ, Raum, Menge, Aufmaß number and sheet number, with no logic.
''' </summary>
Public Class AufmaßPosition

    Public m_OZ As String
    Public m_Raum As String
    Public m_Menge As Double
    Public m_AufmaßNr As Integer
    Public m_BlattNr As Integer

End Class
