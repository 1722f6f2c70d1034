Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.IO

Public Class UpdateChecker

    Private Shared m_updateURL As String = "http://updates.example/version.txt"

    Sub New()
    End Sub


    ''' <summary>
    ''' Prüft ob ein automatischer Update stattfinden soll.
    ''' </summary>
    Public Shared Sub AutoUpdateCheck()
        'Prüfen ob seit einer Woche schon nach Updates gesucht wurde
        Dim letztePruefung As Date = Convert.ToDateTime(GetSetting("Aufmassmodul2", "Einstellungen", "LetzteUpdatePruefung", "01.01.1900"))

        'Falls letzte Abfrage mehr als eine Wochen her ist. Version auf Update prüfen
        If Date.Today >= letztePruefung.AddDays(7) Then
            Dim sender As String = ""
            Dim version As String = ""
            Dim info As String = ""

            If UpdateVorhanden(sender, version, info) Then
                'Falls eine neue Version online ist. Frage ob Update jetzt installiert werden soll.
                Dim updateForm As New frmUpdate(True, sender, info)
                updateForm.ShowDialog()
            End If

            SaveSetting("Aufmassmodul2", "Einstellungen", "LetzteUpdatePruefung", Date.Today.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Prüft ob ein Update vorhanden ist.
    ''' </summary>
    ''' <returns>True: Update vorhanden. False: Kein Update vorhanden.</returns>
    Public Shared Function UpdateVorhanden(ByRef i_link As String, ByRef i_version As String, ByRef i_infos As String) As Boolean
        Dim resStream As Stream = Nothing
        Dim readStream As StreamReader = Nothing

        Try
            Dim wRequest As WebRequest = WebRequest.Create(m_updateURL)
            wRequest.Credentials = CredentialCache.DefaultCredentials

            Dim wResponse As WebResponse = wRequest.GetResponse
            resStream = wResponse.GetResponseStream

            readStream = New StreamReader(resStream, Encoding.Default)

            i_version = readStream.ReadLine
            i_link = readStream.ReadLine
            While (Not readStream.EndOfStream)
                i_infos = i_infos + readStream.ReadLine + vbNewLine
            End While

            Return VersionNeuer(i_version)
        Catch ex As Exception
            Nachrichtensteuerung.GetInstance.SendeNutzerNachricht("Das Prüfen auf Updates ist fehlgeschlagen: " & ex.Message, Nachrichtensteuerung.NachrichtenStil.Fehler)
            'Abbruch bei Fehler
            Return False
        Finally
            Try
                readStream.Close()
            Catch
            End Try
            Try
                resStream.Close()
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Prüft ob es eine neue Version zum aktuellen Stand gibt.
    ''' </summary>
    ''' <returns>True: Es gibt eine neuere Version.</returns>
    Private Shared Function VersionNeuer(ByVal i_version As String) As Boolean

        Dim tokens() As String = i_version.Split("."c)
        Dim asmName As AssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName

        If CInt(tokens(0)) > asmName.Version.Major Then

            Return True
        ElseIf CInt(tokens(0)) < asmName.Version.Major Then

            Return False
        End If

        If CInt(tokens(1)) > asmName.Version.Minor Then

            Return True
        ElseIf CInt(tokens(1)) < asmName.Version.Minor Then

            Return False
        End If

        If CInt(tokens(2)) > asmName.Version.Build Then

            Return True
        ElseIf CInt(tokens(2)) < asmName.Version.Build Then

            Return False
        End If
    End Function

End Class
