' Declares a module-wide Excel application reference with WithEvents, so Handles clauses can bind
' to its events, and defines an exception class derived from ApplicationException.
Imports System.Runtime.Serialization

Module GlobaleVariablen
    Public WithEvents g_ExcelApplication As ExcelApplication

#Region "Fehlerbehandlung"
    Class StopSheetChangeException
        Inherits ApplicationException

        ' Standard-Konstruktor
        '  Erzeugt eine neue Ausnahme
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes the text on as the exception's Message.
        ''' </summary>
        Public Sub New(ByVal messageValue As String)
            MyBase.New(messageValue)
        End Sub


        ' Standard-Serialisierung der Zustandsinformationen
        Private Sub StopSheetChangeException_SerializeObjectState(ByVal sender As Object, ByVal e As System.Runtime.Serialization.SafeSerializationEventArgs) Handles Me.SerializeObjectState
        End Sub
    End Class

#End Region
End Module
