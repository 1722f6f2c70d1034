' Stand-in for the Office ribbon (the Fluent UI of Excel 2007 and later), the host side of the
' add-in's ribbon interfaces: it shows the controls that the add-in's ribbon XML describes as plain
' WinForms controls, calls the callbacks named in the XML by name on the add-in object, and queries
' them again after Invalidate/InvalidateControl, as Office does. Office is a host that cannot be had
' here.

Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports AufmassAddIn.OfficeCom

''' <summary>
''' The control object that Office hands to every callback: the id and tag from the XML, and the
''' active window as context.
''' </summary>
Friend Class RibbonControl
    Implements ComImport.IRibbonControl

    Private m_id As String
    Private m_tag As String
    Private m_app As Object

    Friend Sub New(ByVal i_id As String, ByVal i_tag As String, ByVal i_app As Object)
        m_id = i_id
        m_tag = i_tag
        m_app = i_app
    End Sub

    Public ReadOnly Property Id() As String Implements ComImport.IRibbonControl.Id
        Get
            Return m_id
        End Get
    End Property

    Public ReadOnly Property Context() As Object Implements ComImport.IRibbonControl.Context
        Get
            Try
                Return m_app.ActiveWindow
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Tag() As String Implements ComImport.IRibbonControl.Tag
        Get
            Return m_tag
        End Get
    End Property
End Class

''' <summary>
''' One element of the ribbon XML (tab, group, button, toggleButton, dropDown, editBox, menu) with
''' its control object and the WinForms control (or menu item) that shows it.
''' </summary>
Friend Class RibbonElement
    Friend Xml As XElement
    Friend Control As RibbonControl
    Friend View As Object
    Friend Label As Label
    Friend Children As New List(Of RibbonElement)
    Friend Text As String = ""

    Friend ReadOnly Property Kind() As String
        Get
            Return Xml.Name.LocalName
        End Get
    End Property

    Friend Function Attr(ByVal i_name As String) As String
        Dim a As XAttribute = Xml.Attribute(i_name)
        Return If(a Is Nothing, Nothing, a.Value)
    End Function
End Class

''' <summary>
''' The ribbon: built once from the XML, queried on load and again for whatever was invalidated.
''' </summary>
Friend Class Ribbon
    Implements ComImport.IRibbonUI

    Private Const m_zeilenHöhe As Integer = 27
    Private m_addIn As Object
    Private m_app As Object
    Private m_melden As Action(Of String)
    Private m_xml As XElement
    Private m_tabs As New TabControl
    Private m_elemente As New List(Of RibbonElement)
    Private m_ungültig As New HashSet(Of String)
    Private m_alleUngültig As Boolean = True
    Private m_aktualisieren As Boolean
    Private m_busy As Boolean

    ''' <summary>
    ''' Runs after a control's action, so the window can show what the action changed.
    ''' </summary>
    Friend Event NachAktion()

    Friend Sub New(ByVal i_addIn As Object, ByVal i_app As Object, ByVal i_xml As String, ByVal i_melden As Action(Of String))
        m_addIn = i_addIn
        m_app = i_app
        m_melden = i_melden
        m_xml = XElement.Parse(i_xml)
        m_tabs.Dock = DockStyle.Top
        AddHandler m_tabs.SizeChanged, Sub() HöheAnpassen()
        For Each tab As XElement In m_xml.Descendants().Where(Function(x) x.Name.LocalName = "tab")
            Dim e As RibbonElement = Element(tab)
            Dim seite As New TabPage(If(e.Attr("label"), ""))
            Dim fläche As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
            seite.Controls.Add(fläche)
            e.View = seite
            For Each gruppe As XElement In tab.Elements().Where(Function(x) x.Name.LocalName = "group")
                Dim g As RibbonElement = Element(gruppe)
                Dim box As New GroupBox With {.Text = If(g.Attr("label"), ""), .Height = 3 * m_zeilenHöhe + 26}
                g.View = box
                e.Children.Add(g)
                fläche.Controls.Add(box)
                For Each x As XElement In gruppe.Elements()
                    Dim c As RibbonElement = Steuerelement(x, box)
                    If c IsNot Nothing Then g.Children.Add(c)
                Next
            Next
            m_tabs.TabPages.Add(seite)
        Next
    End Sub

    ''' <summary>
    ''' The control that holds the ribbon's tabs.
    ''' </summary>
    Friend ReadOnly Property Ansicht() As Control
        Get
            Return m_tabs
        End Get
    End Property

    ''' <summary>
    ''' Hands this ribbon to the add-in through the customUI's onLoad callback, then queries all.
    ''' </summary>
    Friend Sub Laden()
        Dim onLoad As String = m_xml.Attribute("onLoad")?.Value
        If onLoad IsNot Nothing Then
            Try
                Rufe(onLoad, Me)
            Catch ex As Exception
                Fehler(onLoad, "customUI", ex)
            End Try
        End If
        m_alleUngültig = True
        Aktualisieren()
    End Sub

    Private Function Element(ByVal i_xml As XElement) As RibbonElement
        Dim e As New RibbonElement With {.Xml = i_xml}
        e.Control = New RibbonControl(If(e.Attr("id"), ""), If(e.Attr("tag"), ""), m_app)
        m_elemente.Add(e)
        Return e
    End Function

    ''' <summary>
    ''' Makes the WinForms control for a control element of a group; other elements are left out.
    ''' </summary>
    Private Function Steuerelement(ByVal i_xml As XElement, ByVal i_box As GroupBox) As RibbonElement
        Dim e As RibbonElement
        Select Case i_xml.Name.LocalName
            Case "button"
                e = Element(i_xml)
                Dim b As New Button With {.Height = m_zeilenHöhe - 3}
                AddHandler b.Click, Sub() Aktion(e, Nothing)
                e.View = b
            Case "toggleButton"
                e = Element(i_xml)
                Dim t As New CheckBox With {.Appearance = Appearance.Button, .Height = m_zeilenHöhe - 3, .TextAlign = ContentAlignment.MiddleCenter}
                AddHandler t.CheckedChanged, Sub() If Not m_busy Then Aktion(e, t.Checked)
                e.View = t
            Case "dropDown"
                e = Element(i_xml)
                Dim d As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180}
                AddHandler d.SelectedIndexChanged, Sub() If Not m_busy AndAlso d.SelectedIndex >= 0 Then Aktion(e, d.SelectedIndex)
                e.View = d
            Case "editBox"
                e = Element(i_xml)
                Dim t As New TextBox With {.Width = 120}
                AddHandler t.KeyDown, Sub(s, k)
                                          If k.KeyCode = Keys.Enter Then
                                              k.SuppressKeyPress = True
                                              EditBoxGeändert(e)
                                          End If
                                      End Sub
                AddHandler t.Leave, Sub() EditBoxGeändert(e)
                e.View = t
            Case "menu"
                e = Element(i_xml)
                Dim b As New Button With {.Height = m_zeilenHöhe - 3}
                Dim liste As New ContextMenuStrip
                For Each x As XElement In i_xml.Elements().Where(Function(y) y.Name.LocalName = "button")
                    Dim c As RibbonElement = Element(x)
                    Dim eintrag As New ToolStripMenuItem
                    AddHandler eintrag.Click, Sub() Aktion(c, Nothing)
                    c.View = eintrag
                    liste.Items.Add(eintrag)
                    e.Children.Add(c)
                Next
                AddHandler b.Click, Sub() liste.Show(b, New Point(0, b.Height))
                e.View = b
            Case Else
                Return Nothing
        End Select
        If e.Kind = "dropDown" OrElse e.Kind = "editBox" Then
            e.Label = New Label With {.AutoSize = True}
            i_box.Controls.Add(e.Label)
        End If
        i_box.Controls.Add(CType(e.View, Control))
        Return e
    End Function

    Private Sub EditBoxGeändert(ByVal e As RibbonElement)
        Dim t As TextBox = CType(e.View, TextBox)
        If t.Text <> e.Text Then
            e.Text = t.Text
            Aktion(e, t.Text)
        End If
    End Sub

    ''' <summary>
    ''' The user's click, pick or entry: calls onAction (onChange for an edit box) with the
    ''' arguments Office passes for the control's type.
    ''' </summary>
    Private Sub Aktion(ByVal e As RibbonElement, ByVal i_wert As Object)
        Dim name As String = If(e.Kind = "editBox", e.Attr("onChange"), e.Attr("onAction"))
        If name Is Nothing Then Return
        Try
            Select Case e.Kind
                Case "toggleButton"
                    Rufe(name, e.Control, CBool(i_wert))
                Case "dropDown"
                    Dim d As ComboBox = CType(e.View, ComboBox)
                    Dim index As Integer = CInt(i_wert)
                    Rufe(name, e.Control, CType(d.Tag, List(Of String))(index), index)
                Case "editBox"
                    Rufe(name, e.Control, CStr(i_wert))
                Case Else
                    Rufe(name, e.Control)
            End Select
        Catch ex As Exception
            Fehler(name, e.Control.Id, ex)
        End Try
        ' A toggle button and a drop-down show the state that the add-in reports, not the click.
        If e.Kind = "toggleButton" OrElse e.Kind = "dropDown" Then m_ungültig.Add(e.Control.Id)
        Aktualisieren()
        RaiseEvent NachAktion()
    End Sub

    Public Sub Invalidate() Implements ComImport.IRibbonUI.Invalidate
        m_alleUngültig = True
        Vormerken()
    End Sub

    Public Sub InvalidateControl(ByVal ControlID As String) Implements ComImport.IRibbonUI.InvalidateControl
        m_ungültig.Add(ControlID)
        Vormerken()
    End Sub

    ''' <summary>
    ''' The add-in's ribbon has no built-in controls or further tabs; these change nothing.
    ''' </summary>
    Public Sub InvalidateControlMso(ByVal ControlID As String) Implements ComImport.IRibbonUI.InvalidateControlMso
    End Sub

    Public Sub ActivateTab(ByVal ControlID As String) Implements ComImport.IRibbonUI.ActivateTab
        For Each e As RibbonElement In m_elemente
            If e.Kind = "tab" AndAlso e.Control.Id = ControlID AndAlso m_tabs.TabPages.Contains(CType(e.View, TabPage)) Then m_tabs.SelectedTab = CType(e.View, TabPage)
        Next
    End Sub

    Public Sub ActivateTabMso(ByVal ControlID As String) Implements ComImport.IRibbonUI.ActivateTabMso
    End Sub

    Public Sub ActivateTabQ(ByVal ControlID As String, ByVal Namespc As String) Implements ComImport.IRibbonUI.ActivateTabQ
        ActivateTab(ControlID)
    End Sub

    ''' <summary>
    ''' Like Office, the ribbon queries invalidated controls when it is next drawn, not inside the
    ''' add-in's call.
    ''' </summary>
    Private Sub Vormerken()
        If m_aktualisieren OrElse Not m_tabs.IsHandleCreated Then Return
        m_aktualisieren = True
        m_tabs.BeginInvoke(New MethodInvoker(AddressOf Aktualisieren))
    End Sub

    ''' <summary>
    ''' Queries the callbacks of every invalidated element and shows the answers.
    ''' </summary>
    Friend Sub Aktualisieren()
        m_aktualisieren = False
        If Not m_alleUngültig AndAlso m_ungültig.Count = 0 Then Return
        Dim alle As Boolean = m_alleUngültig
        Dim ids As New HashSet(Of String)(m_ungültig)
        m_alleUngültig = False
        m_ungültig.Clear()
        m_busy = True
        m_tabs.SuspendLayout()
        Try
            For Each e As RibbonElement In m_elemente
                If alle OrElse ids.Contains(e.Control.Id) Then Abfragen(e)
            Next
            For Each e As RibbonElement In m_elemente
                If e.Kind = "group" Then Anordnen(e)
            Next
            Dim index As Integer = 0
            For Each e As RibbonElement In m_elemente.Where(Function(x) x.Kind = "tab")
                Dim seite As TabPage = CType(e.View, TabPage)
                If e.Text = "True" AndAlso Not m_tabs.TabPages.Contains(seite) Then m_tabs.TabPages.Insert(index, seite)
                If e.Text = "False" Then m_tabs.TabPages.Remove(seite)
                If m_tabs.TabPages.Contains(seite) Then index += 1
            Next
            m_tabs.Visible = m_tabs.TabPages.Count > 0
            HöheAnpassen()
        Finally
            m_tabs.ResumeLayout()
            m_busy = False
        End Try
    End Sub

    ''' <summary>
    ''' Asks the element's get-callbacks (visible, enabled, label, pressed, items); a missing callback
    ''' gives the XML attribute or Office's default. A failing callback is reported and skipped.
    ''' </summary>
    Private Sub Abfragen(ByVal e As RibbonElement)
        Dim sichtbar As Boolean = Frage(e, "visible", True)
        Dim aktiv As Boolean = Frage(e, "enabled", True)
        Dim beschriftung As String = CStr(Frage(e, "label", If(e.Attr("label"), "")))
        Select Case e.Kind
            Case "tab"
                e.Text = sichtbar.ToString
                CType(e.View, TabPage).Text = beschriftung
            Case "group"
                CType(e.View, GroupBox).Visible = sichtbar
                CType(e.View, GroupBox).Text = beschriftung
            Case Else
                If TypeOf e.View Is ToolStripItem Then
                    Dim eintrag As ToolStripItem = CType(e.View, ToolStripItem)
                    eintrag.Visible = sichtbar
                    eintrag.Enabled = aktiv
                    eintrag.Text = beschriftung
                Else
                    Dim c As Control = CType(e.View, Control)
                    c.Visible = sichtbar
                    c.Enabled = aktiv
                    If e.Label IsNot Nothing Then
                        e.Label.Text = beschriftung
                        e.Label.Visible = sichtbar
                    ElseIf e.Kind = "menu" Then
                        c.Text = beschriftung & " ▾"
                    Else
                        c.Text = beschriftung
                    End If
                End If
        End Select
        Select Case e.Kind
            Case "toggleButton"
                CType(e.View, CheckBox).Checked = CBool(Frage(e, "pressed", False))
            Case "editBox"
                e.Text = CStr(Frage(e, "text", CType(e.View, TextBox).Text))
                CType(e.View, TextBox).Text = e.Text
            Case "dropDown"
                Einträge(e)
        End Select
    End Sub

    Private Sub Einträge(ByVal e As RibbonElement)
        Dim d As ComboBox = CType(e.View, ComboBox)
        Dim ids As New List(Of String)
        d.BeginUpdate()
        Try
            d.Items.Clear()
            Dim name As String = Nothing
            Try
                name = e.Attr("getItemCount")
                Dim anzahl As Integer = If(name Is Nothing, 0, CInt(Rufe(name, e.Control)))
                For i As Integer = 0 To anzahl - 1
                    name = e.Attr("getItemLabel")
                    Dim text As String = If(name Is Nothing, "", CStr(Rufe(name, e.Control, i)))
                    name = e.Attr("getItemID")
                    ids.Add(If(name Is Nothing, text, CStr(Rufe(name, e.Control, i))))
                    d.Items.Add(text)
                Next
                name = e.Attr("getSelectedItemIndex")
                Dim index As Integer = If(name Is Nothing, -1, CInt(Rufe(name, e.Control)))
                If index >= 0 AndAlso index < d.Items.Count Then d.SelectedIndex = index
            Catch ex As Exception
                Fehler(name, e.Control.Id, ex)
            End Try
        Finally
            d.Tag = ids
            d.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Calls get&lt;Name&gt; if the XML names it; otherwise the attribute &lt;name&gt; or the default.
    ''' </summary>
    Private Function Frage(ByVal e As RibbonElement, ByVal i_name As String, ByVal i_standard As Object) As Object
        Dim name As String = e.Attr("get" & Char.ToUpper(i_name(0)) & i_name.Substring(1))
        If name Is Nothing Then
            Dim wert As String = e.Attr(i_name)
            If wert Is Nothing Then Return i_standard
            If TypeOf i_standard Is Boolean Then Return wert = "true" OrElse wert = "1"
            Return wert
        End If
        Try
            Return Rufe(name, e.Control)
        Catch ex As Exception
            Fehler(name, e.Control.Id, ex)
            Return i_standard
        End Try
    End Function

    ''' <summary>
    ''' Lays the group's visible controls out in columns of three rows, as the ribbon does.
    ''' </summary>
    Private Sub Anordnen(ByVal g As RibbonElement)
        Dim x As Integer = 6
        Dim zeile As Integer = 0
        Dim breite As Integer = 0
        For Each e As RibbonElement In g.Children
            Dim c As Control = CType(e.View, Control)
            If Not c.Visible Then Continue For
            If zeile = 3 Then
                x += breite + 4
                zeile = 0
                breite = 0
            End If
            Dim y As Integer = 18 + zeile * m_zeilenHöhe
            Dim links As Integer = x
            If e.Label IsNot Nothing Then
                e.Label.Location = New Point(x, y + 4)
                links = x + e.Label.PreferredWidth + 2
            Else
                c.Width = Math.Max(TextRenderer.MeasureText(c.Text, c.Font).Width + 16, 60)
            End If
            c.Location = New Point(links, y)
            breite = Math.Max(breite, links + c.Width - x)
            zeile += 1
        Next
        CType(g.View, GroupBox).Width = Math.Max(x + breite + 6, 60)
    End Sub

    ''' <summary>
    ''' The groups wrap onto further rows when the window is too narrow; the ribbon grows to show them.
    ''' </summary>
    Private Sub HöheAnpassen()
        If m_tabs.SelectedTab Is Nothing Then Return
        Dim breite As Integer = m_tabs.SelectedTab.ClientSize.Width
        Dim x As Integer = 0, zeilen As Integer = 1
        For Each box As Control In m_tabs.SelectedTab.Controls(0).Controls
            If Not box.Visible Then Continue For
            Dim w As Integer = box.Width + box.Margin.Horizontal
            If x > 0 AndAlso x + w > breite Then
                zeilen += 1
                x = 0
            End If
            x += w
        Next
        Dim höhe As Integer = zeilen * (3 * m_zeilenHöhe + 32) + m_tabs.Height - m_tabs.SelectedTab.ClientSize.Height
        If m_tabs.Height <> höhe Then m_tabs.Height = höhe
    End Sub

    Private Function Rufe(ByVal i_name As String, ByVal ParamArray i_args() As Object) As Object
        Dim methode As MethodInfo = m_addIn.GetType().GetMethod(i_name)
        If methode Is Nothing Then Throw New MissingMethodException(m_addIn.GetType().FullName, i_name)
        Try
            Return methode.Invoke(m_addIn, i_args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Sub Fehler(ByVal i_callback As String, ByVal i_id As String, ByVal ex As Exception)
        m_melden("Fehler im Rückruf " & i_callback & " (" & i_id & "): " & ex.Message)
    End Sub
End Class
