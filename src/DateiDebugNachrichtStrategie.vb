' Appends timestamped debug messages and exception text to log\log.txt beside the running
' assembly. If opening the writer fails, the user is notified and m_fehler disables both send
' methods.
Imports System.IO

Public Class DateiDebugNachrichtStrategie

    Inherits DebugNachrichtStrategie
    Private m_datei As StreamWriter
    Private m_fehler As Boolean = False

    Public Sub New()
        Try
            m_datei = New StreamWriter(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\log\log.txt")
        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Die Log-Datei kann nicht erstellt werden: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            m_fehler = True
        End Try
    End Sub

    Public Overrides Sub SendeDebugNachricht(ByVal text As String)
        If Not m_fehler Then
            m_datei.WriteLine(Now.ToString & " " & text)
            ' Flushing after each line keeps the file current even if the process ends without
            ' closing the writer.
            m_datei.Flush()
        End If
    End Sub

    Public Overrides Sub SendeDebugException(ByRef ex As System.Exception)
        If Not m_fehler Then
            m_datei.WriteLine(Now.ToString & " " & ex.Message & ex.StackTrace)
            m_datei.Flush()
        End If
    End Sub


End Class
