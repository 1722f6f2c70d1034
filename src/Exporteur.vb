''' <summary>
''' Exports a data collection and gathers error messages in a list.
''' </summary>
Public MustInherit Class Exporteur

    Public MustOverride Sub Exportiere(ByRef i_datensammlung As AbstrakteDatensammlung, ByRef i_fehlerliste As List(Of String))

End Class
