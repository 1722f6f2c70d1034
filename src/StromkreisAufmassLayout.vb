''' <summary>
''' Subclasses AufmaßLayout; the shared GetVorlage returns the fixed text "Layout Stromkreise" on
''' every call.
''' </summary>
Public Class StromkreisAufmaßLayout

    Inherits AufmaßLayout

    Public Shared Function GetVorlage() As String
        Return "Layout Stromkreise"
    End Function

End Class
