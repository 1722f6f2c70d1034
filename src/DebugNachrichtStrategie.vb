''' <summary>
''' Declares two abstract hooks for passing on debug text and exceptions.
''' </summary>
Public MustInherit Class DebugNachrichtStrategie

    Public MustOverride Sub SendeDebugNachricht(ByVal text As String)
    Public MustOverride Sub SendeDebugException(ByRef ex As Exception)

End Class
