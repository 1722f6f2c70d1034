' Stand-in for the update server that src/UpdateChecker.vb asks for http://updates.example/version.txt
' (it cannot be had here). Listens on 127.0.0.1 and answers every request with one version.txt:
' line 1 the version "major.minor.build", line 2 the download link, the rest the notes. The run
' reaches it through http_proxy=http://127.0.0.1:<port>, so a request line carries the absolute URL.
' Usage: UpdateServer.exe [port] [version.txt]; defaults 8080 and the version.txt beside the program.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = 8080
        Dim datei As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "version.txt")
        For Each arg As String In args
            If IsNumeric(arg) Then
                port = CInt(arg)
            Else
                datei = arg
            End If
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Update-Server auf 127.0.0.1:" & port.ToString & " mit " & datei)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Beantworte(client.GetStream(), datei)
                Catch ex As IOException
                    Console.WriteLine("Verbindung abgebrochen: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Reads the request up to its blank line and sends the file as it is, in HTTP/1.0.
    ''' </summary>
    Private Sub Beantworte(ByVal i_stream As NetworkStream, ByVal i_datei As String)
        Dim reader As New StreamReader(i_stream, Encoding.ASCII)
        Dim zeile As String = reader.ReadLine()
        Console.WriteLine(zeile)
        Do While zeile IsNot Nothing AndAlso zeile <> ""
            zeile = reader.ReadLine()
        Loop

        Dim inhalt As Byte() = File.ReadAllBytes(i_datei)
        Dim kopf As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & _
                                                     "Content-Type: text/plain" & vbCrLf & _
                                                     "Content-Length: " & inhalt.Length.ToString & vbCrLf & _
                                                     "Connection: close" & vbCrLf & vbCrLf)
        i_stream.Write(kopf, 0, kopf.Length)
        i_stream.Write(inhalt, 0, inhalt.Length)
    End Sub

End Module
