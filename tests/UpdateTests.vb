Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' J41 the update check, against the update server stand-in reached through http_proxy.
''' </summary>
Public Class UpdateTests
    Inherits Umgebung

    ''' <summary>
    ''' Binding to port 0 lets the OS pick an unused loopback port, which is read back and released;
    ''' the port is free only at the moment of the call.
    ''' </summary>
    Private Shared Function FreierPort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>The run's proxy, as http_proxy sets it; Nothing for none.</summary>
    Private Shared Sub Proxy(ByVal port As Integer?)
        Environment.SetEnvironmentVariable("http_proxy", If(port.HasValue, "http://127.0.0.1:" & port.ToString, Nothing))
        ' The default proxy is rebuilt from the system proxy after the variable changes, so later
        ' requests do not keep the setting read before.
        WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
    End Sub

    ''' <summary>
    ''' Runs the body with the stand-in serving the version.txt that the body writes, as the README
    ''' starts it: mono UpdateServer.exe port version.txt.
    ''' </summary>
    Private Shared Sub MitServer(ByVal aktion As Action(Of String))
        ' A new folder for each run keeps one test's version.txt out of another's; the file need
        ' not exist yet, because the body writes it.
        Dim versionTxt As String = Path.Combine(NeuerOrdner(), "version.txt")
        Dim port As Integer = FreierPort()
        ' Both paths are quoted so that a path containing spaces reaches mono as a single
        ' argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Ordner, "UpdateServer.exe") & """ " & port & " """ & versionTxt & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using server As Process = Process.Start(info)
            Try
                ' ReadLine blocks until the server prints its first line, so the proxy is set and
                ' the body runs only once the server listens.
                server.StandardOutput.ReadLine() ' listening
                Proxy(port)
                aktion(versionTxt)
            Finally
                ' Because this runs in Finally, a failing assertion in the body still clears the
                ' proxy and kills the server, and WaitForExit waits until the process is gone.
                Proxy(Nothing)
                server.Kill()
                server.WaitForExit()
            End Try
        End Using
    End Sub

    Private Shared Sub LetztePrüfungVorTagen(ByVal tage As Integer)
        ' The date is stored as culture-formatted text, and the tests read it back with CDate in
        ' the same culture.
        SaveSetting("Aufmassmodul2", "Einstellungen", "LetzteUpdatePruefung", Date.Today.AddDays(-tage).ToString)
    End Sub

    Private Shared Function LetztePrüfung() As String
        Return GetSetting("Aufmassmodul2", "Einstellungen", "LetzteUpdatePruefung", "")
    End Function

    <Fact>
    Public Sub DerStartZeigtEineNeuereVersion()
        Im(Sub()
               MitServer(Sub(versionTxt)
                             ' The file holds the version, the download link, then the note lines,
                             ' each ending in LF.
                             File.WriteAllText(versionTxt, "1.1.0" & vbLf & "http://updates.example/setup.exe" & vbLf & "Neue Version 1.1.0" & vbLf & "- Schnellerer Import" & vbLf)
                             LetztePrüfungVorTagen(7)
                             Dim link As String = Nothing
                             Dim infos As String = Nothing
                             Dim dialog As Form = Nothing
                             ' The handler is registered before startup runs; it records the link
                             ' (empty when lblUpdate is hidden) and the notes, then closes the
                             ' dialog so startup can return.
                             Antworte(Of frmUpdate)(Sub(f)
                                                        dialog = f
                                                        link = If(f.lblUpdate.Visible, f.lblLink.Text, "")
                                                        infos = f.txtInfos.Text
                                                        f.btnSchließen.PerformClick()
                                                    End Sub)
                             AddIn.OnStartupComplete(New Object() {})
                             ' The ?. skips Dispose when no dialog appeared, and the link
                             ' assertion then fails instead.
                             dialog?.Dispose()

                             Assert.Equal("http://updates.example/setup.exe", link)
                             ' The file's LF line ends are expected back as vbNewLine in the text
                             ' box.
                             Assert.Equal("Neue Version 1.1.0" & vbNewLine & "- Schnellerer Import" & vbNewLine, infos)
                             Assert.Equal(Date.Today, CDate(LetztePrüfung()))
                         End Sub)
           End Sub)
    End Sub

    <Fact>
    Public Sub DieVersionWirdMitDerDesAddInsVerglichen()
        Im(Sub()
               MitServer(Sub(versionTxt)
                             ' The add-in is 1.0.0: newer in the last place only, equal, older in the first.
                             For Each fall In {New KeyValuePair(Of String, Boolean)("1.0.1", True),
                                               New KeyValuePair(Of String, Boolean)("1.0.0", False),
                                               New KeyValuePair(Of String, Boolean)("0.9.9", False)}
                                 File.WriteAllText(versionTxt, fall.Key & vbLf & "http://updates.example/setup.exe" & vbLf & "Hinweise" & vbLf)
                                 Dim link As String = "", version As String = "", infos As String = ""
                                 ' With the add-in at 1.0.0, "1.0.1" gives True while "1.0.0" and
                                 ' "0.9.9" give False, and in all three cases version returns the
                                 ' file's value.
                                 Assert.Equal(fall.Value, UpdateChecker.UpdateVorhanden(link, version, infos))
                                 Assert.Equal(fall.Key, version)
                             Next
                             ' None of the three checks may show a message.
                             Assert.Empty(Meldungen)
                         End Sub)
           End Sub)
    End Sub

    <Fact>
    Public Sub OhneServerMeldetDiePrüfungIhrenFehler()
        Im(Sub()
               ' The proxy set, the server not started.
               Proxy(FreierPort())
               Try
                   ' The proxy points at a free port where nothing listens, so the request fails;
                   ' thirty days back makes a check due.
                   LetztePrüfungVorTagen(30)
                   ' OK is queued before the check so that the error box is answered and the call
                   ' returns.
                   Quittiere(DialogResult.OK)
                   UpdateChecker.AutoUpdateCheck()

                   Assert.Single(Meldungen)
                   Assert.StartsWith("Das Prüfen auf Updates ist fehlgeschlagen: ", Meldungen(0))
                   ' Checked for this week all the same.
                   Assert.Equal(Date.Today, CDate(LetztePrüfung()))
               Finally
                   Proxy(Nothing)
               End Try
           End Sub)
    End Sub
End Class
