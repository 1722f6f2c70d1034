''' <summary>
''' Base for file importers: it keeps the file name, and subclasses implement Importiere to fill a
''' Datensammlung.
''' </summary>
Public MustInherit Class DAImporteur

    Protected m_dateiname As String

    Public MustOverride Function Importiere(ByRef i_daten As Datensammlung, ByRef i_fehlerliste As List(Of String)) As Integer

    Public Sub New(ByVal i_dateiname As String)
        m_dateiname = i_dateiname
    End Sub
End Class
