Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Description of Nachrichtensteuerung.
''' </summary>
Public Class Nachrichtensteuerung
    Private Shared Instance As Nachrichtensteuerung
    Private Const m_programmname As String = "EPIC 64Bit - Aufmaßmodul 2.0"
    Private m_logDatei As System.IO.StreamWriter
    ''' <summary>
    ''' Debug output goes through this strategy object, by default the console one.
    ''' SendeDebugNachricht and SendeDebugException only forward to it.
    ''' </summary>
    Private m_strategie As DebugNachrichtStrategie = New KonsoleDebugNachrichtStrategie
    ''' <summary>
    ''' The status window is created once, together with the single instance.
    ''' SchließeBerechnungsStatus only hides it, so every later status update reuses the same
    ''' window.
    ''' </summary>
    Private m_infoForm As frmInfo = New frmInfo

    ''' <summary>
    ''' CTOR der Nachrichtensteuerung ist privat, da es keine Instanz von Aussen geben darf
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Diese Methode sichert, dass es nur maximal eine Instanz der Klasse Nachrichtensteuerung gibt und
    ''' gibt eine Referenz auf die einzige Instanz zurück.
    ''' </summary>
    ''' <returns>Referenz auf die einzige Instanz der Nachrichtensteuerung</returns>
    ''' <remarks></remarks>
    Public Shared Function GetInstance() As Nachrichtensteuerung
        ' Locking on the Type object serialises first access from all threads, so at most one
        ' instance is ever created; later calls only return it.
        SyncLock (GetType(Nachrichtensteuerung))
            If Instance Is Nothing Then
                Instance = New Nachrichtensteuerung
            End If
        End SyncLock
        Return Instance
    End Function

    ''' <summary>
    ''' Gibt einen Fehlertext zurück, der besagt, dass die eingegebene Ordnungszahl das Format i_formatter.GetMaskStringFormat nicht besitzt
    ''' Der Text enthält Informationen, wenn das Flag welche zu enthalten haben
    ''' </summary>
    ''' <param name="i_strOZ">eingegebene Ordnungszahl</param>
    ''' <returns></returns>
    Public Shared Function FehlertextFalschesOZFormat(ByVal i_strOZ As String, ByRef i_formatter As OZFormatter) As String
        ' Example: for "1.2" and mask "11.22.PPPP.I" the text reads "Die Ordnungszahl 1.2
        ' entspricht nicht dem Format 11.22.PPPP.I.". The formatter is only read here.
        Return "Die Ordnungszahl " & i_strOZ & " entspricht nicht dem Format " & i_formatter.GetMaskStringFormat & "."
    End Function


    ''' <summary>
    ''' Gibt einen Fehlertext zurück, der besagt, dass die eingegebene Ordnungszahl nicht im LV des aktuellen Projekts enthalten ist
    ''' </summary>
    ''' <param name="i_strOz">eingegebene Ordnungszahl</param>
    ''' <returns></returns>
    Public Shared Function FehlertextOZNichtInLV(ByVal i_strOZ As String) As String
        Return "Die Ordnungszahl " & i_strOZ & " ist unzulässig, da sie nicht im LV enthalten ist."
    End Function

    ''' <summary>
    ''' Gibt einen Hinweistext zurück, dass die geöffnete Datei keine EPIC-Funktionalität enthält
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function WarnungKeineFunktionalität() As String
        Return "In diesem Ordner gibt es ein EPIC-Aufmaßmodul-Projekt, die geöffnete Datei ist jedoch nicht Teil des Projekts und verfügt über keine EPIC-Funktionalität!"
    End Function


    ''' <summary>
    ''' Gibt eine eindeutige Antwort zurück, z.B. wird die Existenz eines Objektes abgefragt
    ''' </summary>
    Public Enum Antwort
        Ja
        Nein
        Abbrechen
    End Enum

    ''' <summary>
    ''' Gibt an, in welcher Art eine Frage behandelt werden soll.
    ''' JaNeinAbbrechen: es gibt 3 Antwortmöglichkeiten
    ''' JaNein: nur die Ja- und Nein Antwort
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum AntwortArt
        JaNeinAbbrechen
        JaNein
    End Enum

    ''' <summary>
    ''' Gibt die Art einer Nachricht wieder, wird im Nachrichtenfenster durch ein Symbol gekennzeichnet
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum NachrichtenStil
        Fehler  'Zeigt kritischen Fehler an
        Warnung 'Zeigt Warnung mit möglichen schwerwiegenden Folgen an
        Hinweis  'Zeigt eine einfache Nachricht an
    End Enum


    Public Sub SendeNutzerNachricht(ByVal Titel As String, ByVal Text As String, ByVal Stil As NachrichtenStil)
        ' Excel screen updating is switched on while the box is open so the sheet behind it is
        ' redrawn. The caller's setting is saved here and restored afterwards, whether it was on
        ' or off.
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        ' The title is the program name with Titel appended directly, with no separator in
        ' between, so Titel has to bring its own leading space or dash.
        MessageBox.Show(Text, m_programmname & Titel, MessageBoxButtons.OK, NachrichtenStil2Icon(Stil))
        ' Pending window messages, such as repainting the area the box covered, are handled while
        ' updating is still on, before the caller's setting comes back.
        Application.DoEvents()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating

    End Sub

    ''' <summary>
    ''' Sendet eine Nachricht im Nachrichtenfenster und wartet auf den OK-Button
    ''' </summary>
    ''' <param name="Text">Nachrichtentext</param>
    ''' <param name="Stil">Enum-Wert der zu sendenden Nachrichtenart</param>
    ''' <remarks></remarks>
    Public Sub SendeNutzerNachricht(ByVal Text As String, ByVal Stil As NachrichtenStil)
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        MessageBox.Show(Text, m_programmname, MessageBoxButtons.OK, NachrichtenStil2Icon(Stil))
        Application.DoEvents()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
    End Sub

    ''' <summary>
    ''' Sendet eine Nachricht im Nachrichtenfenster ohne Icon und wartet auf den OK-Button
    ''' </summary>
    ''' <param name="Text">Nachrichtentext</param>
    ''' <remarks></remarks>
    Public Sub SendeNutzerNachricht(ByVal Text As String)

        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        ' Works like the other overloads, but the box carries no icon.
        MessageBox.Show(Text, m_programmname, MessageBoxButtons.OK, MessageBoxIcon.None)
        Application.DoEvents()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
    End Sub


    ''' <summary>
    ''' Zeigt ein Dialog an, der den Nutzer auffordert, eine Eingabe zu machen
    ''' </summary>
    ''' <param name="i_windowTitle">Titel zusatz des Dialogfensters</param>
    ''' <param name="i_text">Aufforderungstext für die Eingabe</param>
    ''' <param name="i_default">Der Eingabetext, der default mäßig vorgeschlagen wird</param>
    ''' <returns>Den Text, den der Nutzer eingegeben hat. Wird abgebbrochen, wird i_default zurückgegeben</returns>
    ''' <remarks></remarks>
    Public Function ErhalteNutzerEingabe(ByRef i_windowTitle As String, ByRef i_text As String, ByRef i_default As String) As String

        Dim l_form As New frmNutzerEingabe(i_text)

        ' Zwischenspeichern eines Bildschirmobjektes um zu kontrollieren ob für den Nutzer eine Ausgabe erfolgen soll
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        Try
            l_form.Text = i_windowTitle
            l_form.TextBox1.Text = i_default
            ' Cancel and any exception both hand back i_default, so the caller cannot tell an
            ' aborted dialog from one confirmed without changes.
            If l_form.ShowDialog() = DialogResult.OK Then
                Return l_form.GetEingabetext
            Else
                Return i_default
            End If
        Catch
            Return i_default
        Finally
            l_form.Dispose()
            Application.DoEvents()
            ' Runs on every path, including the early returns above, so the caller's screen
            ' updating state is always restored.
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
        End Try

    End Function

    ''' <summary>
    ''' Zeigt ein Dialog an, der eine Eingabe vom Nutzer abfragt, die aus einer Auswahlliste getroffen wird
    ''' </summary>
    ''' <param name="i_text">Aufforderungstext für die Eingabe</param>
    ''' <param name="i_auswahl">Eine Liste von Eingabemöglichkeiten</param>
    ''' <param name="i_default">Die Eingabemöglchkeit, die default mäßig ausgewählt ist</param>
    ''' <returns>Index der ausgewählten Eingabemöglchkeit in der Liste i_auswahl. Wird abgebbrochen, wird -1 zurückgegeben</returns>
    ''' <remarks></remarks>
    Public Function ErhalteNutzerAuswahl(ByRef i_text As String, ByRef i_auswahl As List(Of String), Optional ByRef i_default As Integer = 0) As Integer

        ' Zwischenspeichern eines Bildschirmobjektes um zu kontrollieren ob für den Nutzer eine Ausgabe erfolgen soll
        Dim l_form As New frmNutzerAuswahl(m_programmname, i_text, i_auswahl, i_default)
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True
        Try
            ' SelectedIndex is an index into i_auswahl, and the -1 for cancel can never be
            ' confused with a valid entry.
            If l_form.ShowDialog() = DialogResult.OK Then
                Return l_form.cbxAuswahl.SelectedIndex
            Else
                Return -1
            End If
        Catch
        Finally
            l_form.Dispose()
            Application.DoEvents()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
        End Try
    End Function

    ''' <summary>
    ''' Zeigt ein Dialog an, der eine Eingabe vom Nutzer abfragt, die aus einer Auswahlliste getroffen wird. 
    ''' Auswählbar kann hier mehr als eine Option sein. Auschließen tut sich die Auswahl in dem Sinne, dass immer zumindest eine
    ''' Option ausgewählt sein muss.
    ''' </summary>
    ''' <param name="i_text">Aufforderungstext für die Eingabe</param>
    ''' <param name="i_auswahl">Eine Liste von Eingabemöglichkeiten</param>
    ''' <param name="i_alleMarkieren">Gibt an, ob alle Eingabemöglichkeiten vorausgewählt sind</param>
    ''' <returns>Liste von Indizes der ausgewählten Eingabemöglchkeiten in der Liste i_auswahl. Wird abgbrochen, wird null zurückgegeben</returns>
    ''' <remarks></remarks>
    Public Function ErhalteNutzerMehrfachAuswahl(ByRef i_text As String, ByRef i_auswahl As List(Of String), Optional ByVal i_alleMarkieren As Boolean = False) As List(Of Integer)

        Dim l_form As New frmNutzerMehrfachAuswahl(m_programmname, i_text, i_auswahl, i_alleMarkieren)
        ' Zwischenspeichern eines Bildschirmobjektes um zu kontrollieren ob für den Nutzer eine Ausgabe erfolgen soll
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        Try
            ' Nothing is returned both on cancel and on any exception, so callers must test for
            ' Nothing before reading the list.
            If l_form.ShowDialog() = DialogResult.OK Then
                Return l_form.GetAuswahl
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            l_form.Dispose()
            Application.DoEvents()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
        End Try

    End Function

    Public Sub ZeigeBerechnungsStatus()
        m_infoForm.Show()
        m_infoForm.Refresh()
    End Sub

    ''' <summary>
    ''' Aktualisiert den Berechnungsstatus
    ''' </summary>
    ''' <param name="i_strText">Infotext, der über einen anzuzeigenden Text zur Ausgabe informiert, z.b. "Anlegen eines Positionsblattes"</param>
    ''' <remarks></remarks>
    Public Sub AktualisiereBerechnungsStatus(ByRef i_strText As String)
        ' The window is modeless. Setting Visible on every update brings it back after
        ' SchließeBerechnungsStatus has hidden it.
        m_infoForm.Visible = True
        ' Example: "Anlegen eines Positionsblattes" is shown as "Anlegen eines
        ' Positionsblattes...".
        m_infoForm.lblInfoText.Text = i_strText & "..."
        ' Refresh paints at once, so the new text shows even while the calling code keeps the
        ' thread busy and no message loop runs.
        m_infoForm.Refresh()
        m_infoForm.BringToFront()
    End Sub

    Public Sub SchließeBerechnungsStatus()
        m_infoForm.Hide()
    End Sub

    ''' <summary>
    ''' Sendet eine nicht vorhersehbare Nachricht zum Nutzer
    ''' </summary>
    ''' <param name="i_text">Nachrichtenanlass</param>
    ''' <param name="i_fehlerliste">Information zur Nachricht</param>
    ''' <param name="i_bitmap">Optionaler Parmeter, der auf ein Bitmap zeigt, welches im Nachrichtenformular angzeigt wird</param>
    ''' <remarks></remarks>
    Public Sub SendeNutzerFehlerlisteNachricht(ByVal i_text As String, ByRef i_fehlerliste As List(Of String), Optional ByVal i_bitmap As Bitmap = Nothing)
        Dim form As New frmFehlerliste(m_programmname, i_text, i_fehlerliste, i_bitmap)

        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        ' The list window is modal; the method returns only after the user has closed it.
        form.ShowDialog()
        form.Dispose()

        Application.DoEvents()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating


    End Sub

    ''' <summary>
    ''' Erwartet nutzerantwort einer Art...
    ''' </summary>
    Public Function ErwarteNutzerAntwort(ByVal titel As String, ByVal text As String, ByVal antwort As AntwortArt) As Antwort
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        Try
            'Auswahl der zu verwendenden buttons
            Select Case MessageBox.Show(text, m_programmname & titel, AntwortArt2Button(antwort), MessageBoxIcon.Question)
                ' With JaNein the box has no Cancel button, so only Nein or Ja can come back.
                ' Closing a YesNoCancel box counts as Cancel and maps to Abbrechen.
                Case DialogResult.Cancel
                    Return Nachrichtensteuerung.Antwort.Abbrechen
                Case DialogResult.No
                    Return Nachrichtensteuerung.Antwort.Nein
                Case DialogResult.Yes
                    Return Nachrichtensteuerung.Antwort.Ja
            End Select
        Catch
        Finally
            Application.DoEvents()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
        End Try

    End Function

    Public Function ErwarteNutzerAntwort(ByVal text As String, ByVal antwort As AntwortArt) As Antwort
        Dim origScreenUpdating As Boolean = GlobaleVariablen.g_ExcelApplication.ScreenUpdating()
        GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = True

        Try
            'Auswahl der zu verwendenden buttons
            Select Case MessageBox.Show(text, m_programmname, AntwortArt2Button(antwort), MessageBoxIcon.Question)
                Case DialogResult.Cancel
                    Return Nachrichtensteuerung.Antwort.Abbrechen
                Case DialogResult.No
                    Return Nachrichtensteuerung.Antwort.Nein
                Case DialogResult.Yes
                    Return Nachrichtensteuerung.Antwort.Ja
            End Select
        Catch
        Finally
            Application.DoEvents()
            GlobaleVariablen.g_ExcelApplication.ScreenUpdating() = origScreenUpdating
        End Try

    End Function

    ''' <summary>
    ''' Gibt das passende MessageBoxButtons Objekt für das angegebene MessageBoxIcon zurück
    ''' </summary>
    ''' <param name="art">Objekt vom Typr AntwortArt</param>
    ''' <returns>Das Objekt welches der MessageBox übergeben wird</returns>
    ''' <remarks></remarks>
    Private Function AntwortArt2Button(ByVal art As AntwortArt) As MessageBoxButtons
        Select Case art
            Case AntwortArt.JaNeinAbbrechen
                Return MessageBoxButtons.YesNoCancel
            Case AntwortArt.JaNein
                Return MessageBoxButtons.YesNo
        End Select
    End Function

    ''' <summary>
    ''' Gibt das passende MessageBoxIcon objekt für das angegebene NachrichtenStil Objekt zurück
    ''' </summary>
    ''' <param name="stil">Objekt von Typ NachrichtenStil</param>
    ''' <returns>Das Objekt, welches der MessageBox übergeben wird</returns>
    ''' <remarks></remarks>
    Private Function NachrichtenStil2Icon(ByVal stil As NachrichtenStil) As MessageBoxIcon
        Select Case stil
            Case NachrichtenStil.Fehler
                Return MessageBoxIcon.Error
            Case NachrichtenStil.Hinweis
                Return MessageBoxIcon.Information
            Case NachrichtenStil.Warnung
                Return MessageBoxIcon.Warning
            ' Values outside the enum, for example from a cast integer, show the box with no icon.
            Case Else
                Return MessageBoxIcon.None
        End Select
    End Function

    ''' <summary>
    ''' Sendet eine Nachricht an die Debug-Konsole
    ''' </summary>
    ''' <param name="Titel">Name des Bereichs, in dem eine Nachricht zu senden ist</param>
    ''' <param name="Text">Nachricht</param>
    ''' <remarks></remarks>
    Public Sub SendeDebugNachricht(ByVal Titel As String, ByVal Text As String, ByVal Stil As NachrichtenStil)
        ' Example: Titel "Import", Text "Datei fehlt" and Stil Warnung give "[Warnung] Import:
        ' Datei fehlt".
        m_strategie.SendeDebugNachricht("[" & Stil.ToString & "] " & Titel & ": " & Text)
    End Sub

    ''' <summary>
    ''' Sendet eine Nachricht bei einer Exception
    ''' </summary>
    ''' <param name="ex">Exception</param>
    ''' <remarks></remarks>
    Public Sub SendeDebugException(ByRef ex As System.Exception)
        m_strategie.SendeDebugException(ex)
    End Sub
End Class
