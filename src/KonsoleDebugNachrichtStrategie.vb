''' <summary>
''' Sends debug messages, and exception message plus stack trace, to the Trace listeners without a
''' timestamp.
''' </summary>
Public Class KonsoleDebugNachrichtStrategie
    Inherits DebugNachrichtStrategie

    Public Overrides Sub SendeDebugNachricht(ByVal text As String)
        Trace.WriteLine(text)
    End Sub

    Public Overrides Sub SendeDebugException(ByRef ex As System.Exception)
        Trace.WriteLine(ex.Message & ex.StackTrace)
    End Sub

End Class
