''' <summary>
''' Subclasses AufmaßLayout; the shared GetVorlage returns the fixed text "Layout klassisch" on
''' every call.
''' </summary>
Public Class AltesAufmaßLayout

    Inherits AufmaßLayout

    Public Shared Function GetVorlage() As String
        Return "Layout klassisch"
    End Function

End Class
