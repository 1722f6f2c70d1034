Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports AufmassAddIn.OfficeCom
Imports Excel = Microsoft.Office.Interop.Excel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of every test: German culture, the Excel stand-in with the add-in connected as the Excel
''' window connects it (once per run, in a new user's trial), one thread for all forms, and the
''' answers a user gives to the add-in's dialogs and message boxes.
''' </summary>
Public MustInherit Class Umgebung

    Protected Shared ReadOnly Ordner As String = Path.GetDirectoryName(GetType(Umgebung).Assembly.Location)
    Protected Shared App As Excel.Application
    Protected Shared AddIn As Connect
    ''' <summary>Texts of the message boxes shown since the last Im call.</summary>
    Protected Shared ReadOnly Meldungen As New List(Of String)

    Private Shared ReadOnly Aufträge As New BlockingCollection(Of Action)
    Private Shared ReadOnly Antworten As New List(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))
    Private Shared UIThread As Thread

    Protected Shared Function Datei(ByVal name As String) As String
        Return Path.Combine(Ordner, "Daten", name)
    End Function

    ''' <summary>A new empty folder for a test's files.</summary>
    Protected Shared Function NeuerOrdner() As String
        Dim pfad As String = Path.Combine(Path.GetTempPath(), "aufmass-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(pfad)
        Return pfad
    End Function

    ''' <summary>
    ''' Runs a test body on the one thread that owns the add-in's forms, after the add-in has been
    ''' connected there. Answers not used by the body fail the test.
    ''' </summary>
    Protected Shared Sub Im(ByVal aktion As Action)
        SyncLock Aufträge
            If UIThread Is Nothing Then
                UIThread = New Thread(Sub()
                                          For Each auftrag As Action In Aufträge.GetConsumingEnumerable()
                                              auftrag()
                                          Next
                                      End Sub)
                UIThread.SetApartmentState(ApartmentState.STA)
                UIThread.IsBackground = True
                UIThread.Start()
                Ausführen(AddressOf Starten)
            End If
        End SyncLock
        Ausführen(Sub()
                      Meldungen.Clear()
                      Antworten.Clear()
                      aktion()
                      If Antworten.Count > 0 Then Throw New Exception(Antworten.Count & " Antwort(en) nicht gebraucht")
                  End Sub)
    End Sub

    Private Shared Sub Ausführen(ByVal aktion As Action)
        Dim fehler As Exception = Nothing
        Dim fertig As New ManualResetEventSlim
        Aufträge.Add(Sub()
                         Try
                             aktion()
                         Catch ex As Exception
                             fehler = ex
                         End Try
                         fertig.Set()
                     End Sub)
        If Not fertig.Wait(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("Ein Dialog blieb offen")
        If fehler IsNot Nothing Then Throw New Exception(fehler.GetType.Name & ": " & fehler.Message, fehler)
    End Sub

    Private Shared Sub Starten()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
        Dim zeitgeber As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler zeitgeber.Tick, AddressOf Antworten_Tick
        zeitgeber.Start()
        App = New Excel.Application("16.0")
        AddIn = New Connect
        Dim custom As Array = New Object() {}
        AddIn.OnConnection(App, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        AddIn.OnStartupComplete(custom)
        AddIn.RibbonOnLoad(New Band)
    End Sub

    ''' <summary>
    ''' The next form that fits gets this answer, in the order the answers were given.
    ''' </summary>
    Protected Shared Sub Antworte(Of T As Form)(ByVal antwort As Action(Of T))
        Antworten.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(Function(f) TypeOf f Is T, Sub(f) antwort(CType(f, T))))
    End Sub

    Private Shared Sub Antworten_Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible Then Continue For
            If f.GetType.Name = "MessageBoxForm" Then
                Dim text As String = CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                If Not Meldungen.Contains(text) Then Meldungen.Add(text)
            End If
            If Antworten.Count > 0 AndAlso Antworten(0).Key(f) Then
                Dim antwort = Antworten(0).Value
                Antworten.RemoveAt(0)
                ' Posted, so this tick ends first and the timer goes on inside the dialogs it opens.
                f.BeginInvoke(antwort, f)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>A click on a ribbon control, as Office makes it.</summary>
    Protected Shared Sub Klick(ByVal id As String)
        AddIn.RibbonHandler(New Steuerelement(id))
    End Sub

    Protected Class Steuerelement
        Implements ComImport.IRibbonControl
        Private ReadOnly m_id As String
        Public Sub New(ByVal id As String)
            m_id = id
        End Sub
        Public ReadOnly Property Id As String Implements ComImport.IRibbonControl.Id
            Get
                Return m_id
            End Get
        End Property
        Public ReadOnly Property Context As Object Implements ComImport.IRibbonControl.Context
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property Tag As String Implements ComImport.IRibbonControl.Tag
            Get
                Return ""
            End Get
        End Property
    End Class

    Private Class Band
        Implements ComImport.IRibbonUI
        Public Sub Invalidate() Implements ComImport.IRibbonUI.Invalidate
        End Sub
        Public Sub InvalidateControl(ControlID As String) Implements ComImport.IRibbonUI.InvalidateControl
        End Sub
        Public Sub InvalidateControlMso(ControlID As String) Implements ComImport.IRibbonUI.InvalidateControlMso
        End Sub
        Public Sub ActivateTab(ControlID As String) Implements ComImport.IRibbonUI.ActivateTab
        End Sub
        Public Sub ActivateTabMso(ControlID As String) Implements ComImport.IRibbonUI.ActivateTabMso
        End Sub
        Public Sub ActivateTabQ(ControlID As String, Namespc As String) Implements ComImport.IRibbonUI.ActivateTabQ
        End Sub
    End Class

    ''' <summary>
    ''' A room list workbook as a user keeps one: room number and designation, one room a row.
    ''' </summary>
    Protected Shared Function Raumliste(ByVal ordner As String, ByVal ParamArray räume As String()) As String
        Dim wb As Excel.Workbook = App.Workbooks.Add()
        Dim ws As Excel.Worksheet = wb.Sheets(1)
        For i As Integer = 0 To räume.Length - 1 Step 2
            ws.Cells(i \ 2 + 1, 1).Value = räume(i)
            ws.Cells(i \ 2 + 1, 2).Value = räume(i + 1)
        Next
        Dim datei As String = Path.Combine(ordner, "Räume.xls")
        wb.SaveAs(datei)
        wb.Close()
        Return datei
    End Function

    ''' <summary>
    ''' The new project dialog with this LV file and no room list, into the LV's folder.
    ''' </summary>
    Protected Shared Sub NeuesProjektOhneRL(ByVal lv As String, ByVal name As String)
        Benutzereinstellungen.GetInstance().StandardOrdner = Path.GetDirectoryName(lv)
        Antworte(Of frmNeuesProjekt)(Sub(f)
                                         Antworte(lv)
                                         f.btnLV.PerformClick()
                                         f.txtAN2.Text = name
                                         f.ValidateChildren()
                                         f.btnOK.PerformClick()
                                     End Sub)
        Klick("neuesprojekt")
    End Sub

    ''' <summary>
    ''' J02 as a user does it: the new project dialog with the sample GAEB 90 LV, two rooms and a new
    ''' folder (the saved default folder); the project number is its name. Returns the project folder; the first Aufmaß is open.
    ''' </summary>
    Protected Shared Function NeuesProjekt(ByVal name As String) As String
        Dim ordner As String = NeuerOrdner()
        Dim räume As String = Raumliste(ordner, "1.01", "Flur", "1.02", "Büro")
        Benutzereinstellungen.GetInstance().StandardOrdner = ordner
        Antworte(Of frmNeuesProjekt)(Sub(f)
                                         Antworte(Datei("lv90.d81"))
                                         f.btnLV.PerformClick()
                                         Antworte(räume)
                                         f.btnRL.PerformClick()
                                         f.txtBV1.Text = "Haus A"
                                         f.txtBV2.Text = "Meier"
                                         f.txtAN1.Text = "B-4711"
                                         f.txtAN2.Text = name
                                         f.ValidateChildren()
                                         f.btnOK.PerformClick()
                                     End Sub)
        Klick("neuesprojekt")
        Return Path.Combine(ordner, name)
    End Function

    ''' <summary>The next error list is confirmed; the list returned then holds its heading and lines.</summary>
    Protected Shared Function Fehlerliste() As List(Of String)
        Dim text As New List(Of String)
        Antworte(Of frmFehlerliste)(Sub(f)
                                        text.Add(f.lblBeschreibung.Text)
                                        text.AddRange(f.txtFehler.Lines.Where(Function(z) z <> ""))
                                        f.btnOK.PerformClick()
                                    End Sub)
        Return text
    End Function

    ''' <summary>
    ''' The next file dialog, also one the add-in makes on the spot, gets this file name and its
    ''' open or save button is pressed.
    ''' </summary>
    Protected Shared Sub Antworte(ByVal datei As String)
        Antworten.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(
            Function(f) f.GetType.Name = "DialogForm",
            Sub(f)
                Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                Dim dialog As Object = f.GetType.GetField("owner", flags).GetValue(f)
                CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dialog), Control).Text = datei
                CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(dialog), Button).PerformClick()
            End Sub))
    End Sub

    ''' <summary>
    ''' The next message box is answered by pressing its button of this result, as Mono's message
    ''' box knows it (its buttons carry no DialogResult); its text is kept in Meldungen.
    ''' </summary>
    Protected Shared Sub Quittiere(ByVal ergebnis As DialogResult)
        Antworten.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(
            Function(f) f.GetType.Name = "MessageBoxForm",
            Sub(f) f.GetType.GetMethod(ergebnis.ToString() & "Click", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase).Invoke(f, {f, EventArgs.Empty})))
    End Sub

    ''' <summary>
    ''' The add-in checks for updates when it starts, once a week (J41). The run counts as checked
    ''' today, so its start shows no update dialog; the update tests start the check themselves.
    ''' </summary>
    Private Shared ReadOnly UpdateHeuteGeprüft As Boolean = UpdatePrüfungHeute()

    Private Shared Function UpdatePrüfungHeute() As Boolean
        SaveSetting("Aufmassmodul2", "Einstellungen", "LetzteUpdatePruefung", Date.Today.ToString("dd.MM.yyyy"))
        Return True
    End Function

    ''' <summary>
    ''' The next input box with this title (the add-in's InputBox, Excel's) gets this text and is
    ''' confirmed with its OK button.
    ''' </summary>
    Protected Shared Sub AntworteEingabe(ByVal titel As String, ByVal eingabe As String)
        Antworten.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(
            Function(f) f.Text = titel,
            Sub(f)
                f.Controls.OfType(Of TextBox)().First().Text = eingabe
                f.Controls.OfType(Of Button)().First(Function(k) k.Text = "OK").PerformClick()
            End Sub))
    End Sub

    ''' <summary>
    ''' Closes every open workbook unsaved, past the add-in: the end of each test of a class that
    ''' leaves its projects open.
    ''' </summary>
    Protected Shared Sub SchließeAlleMappen()
        Im(Sub()
               App.EnableEvents = False
               For Each wb As Excel.Workbook In App.Workbooks.Cast(Of Excel.Workbook).ToList()
                   wb.Close(False)
               Next
               App.EnableEvents = True
           End Sub)
    End Sub
End Class
