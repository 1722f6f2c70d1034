' Stand-in for Excel's own window, the host program that starts the add-in: it creates the Excel
' stand-in application, loads the add-in by name and connects it as Excel does, shows its ribbon (or,
' as Excel 11, its menus and toolbars), and shows the active sheet for typing and selecting, the
' sheets, the open workbooks and the file commands. Excel is a host that cannot be had here.

Imports System.Drawing
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Core = Microsoft.Office.Core

''' <summary>
''' Runs the loaded add-in inside a WinForms window. OnShown connects the add-in through
''' IDTExtensibility2, then either builds the ribbon from its custom UI or starts a one-second timer
''' that mirrors the command bars. OnFormClosing closes every workbook and stays open if any
''' remains, otherwise it disconnects the add-in. User actions go through Ausführen, which reports
''' errors in the status line and queues a redraw with Vormerken; that redraw runs after the current
''' event through BeginInvoke, and m_aktualisieren keeps at most one queued. While a redraw or the
''' timer runs, m_busy is set, so the selection and list changes it causes are not passed back to
''' the application as user actions.
''' </summary>
Public Class MainWindow
    Inherits Form

    Private Const m_menüleiste As String = "Worksheet Menu Bar"
    Private m_version As String
    Private WithEvents m_app As Excel.Application
    Private m_addIn As Object
    Private m_ribbon As Ribbon
    Private m_busy As Boolean
    Private m_aktualisieren As Boolean
    Private m_leistenSignatur As String = ""

    Private m_menü As New MenuStrip
    Private m_datei As New ToolStripMenuItem("&Datei")
    Private m_leiste As New ToolStrip With {.Visible = False, .LayoutStyle = ToolStripLayoutStyle.Flow}
    Private WithEvents m_tabelle As New DataGridView
    Private m_blätter As New ToolStrip With {.Dock = DockStyle.Bottom}
    Private m_mappen As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Private m_status As New StatusStrip
    Private m_meldung As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Private WithEvents m_uhr As New System.Windows.Forms.Timer With {.Interval = 1000}

    ''' <summary>
    ''' The option /excel11 starts the window as Excel 2003, which gets menus and toolbars instead
    ''' of the ribbon.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(ByVal args() As String)
        ' The thread's culture is fixed to German whatever the machine's settings are, whereas
        ' Excel takes it from the Windows regional settings.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        System.Windows.Forms.Application.EnableVisualStyles()
        ' Only two versions can be reported, 11.0 with /excel11 and 16.0 otherwise, whereas Excel
        ' reports its own installed version.
        Dim version As String = If(args.Any(Function(a) a.Equals("/excel11", StringComparison.OrdinalIgnoreCase)), "11.0", "16.0")
        System.Windows.Forms.Application.Run(New MainWindow(version))
    End Sub

    Public Sub New(ByVal i_version As String)
        m_version = i_version
        Text = "Excel " & i_version
        Size = New Size(1200, 800)

        m_datei.DropDownItems.Add("&Neu", Nothing, Sub() Ausführen(Sub() m_app.Workbooks.Add()))
        m_datei.DropDownItems.Add("Ö&ffnen...", Nothing, Sub() Ausführen(AddressOf Öffnen))
        m_datei.DropDownItems.Add("&Speichern", Nothing, Sub() Ausführen(AddressOf Speichern))
        m_datei.DropDownItems.Add("Speichern &unter...", Nothing, Sub() Ausführen(AddressOf SpeichernUnter))
        m_datei.DropDownItems.Add("S&chließen", Nothing, Sub() Ausführen(Sub() m_app.ActiveWorkbook?.Close()))
        m_datei.DropDownItems.Add(New ToolStripSeparator)
        m_datei.DropDownItems.Add("&Beenden", Nothing, Sub() Close())
        m_menü.Items.Add(m_datei)

        m_tabelle.Dock = DockStyle.Fill
        m_tabelle.VirtualMode = True
        m_tabelle.AllowUserToAddRows = False
        m_tabelle.AllowUserToDeleteRows = False
        m_tabelle.AllowUserToResizeRows = False
        m_tabelle.SelectionMode = DataGridViewSelectionMode.CellSelect
        m_tabelle.RowHeadersWidth = 50

        m_blätter.Items.Add(New ToolStripLabel("Mappe:"))
        m_blätter.Items.Add(m_mappen)
        m_blätter.Items.Add(New ToolStripSeparator)
        AddHandler m_mappen.SelectedIndexChanged, AddressOf MappeGewählt
        m_status.Items.Add(m_meldung)

        ' Docked controls take their place from the last added inwards.
        Controls.Add(m_tabelle)
        Controls.Add(m_leiste)
        Controls.Add(m_menü)
        Controls.Add(m_blätter)
        Controls.Add(m_status)
        MainMenuStrip = m_menü
    End Sub

    ''' <summary>
    ''' Loads the add-in once the window shows, as Excel does at start-up.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        m_app = New Excel.Application(m_version)
        Dim custom As Array = New Object() {}
        Try
            ' Exactly one add-in is loaded, by a fixed type name, and it is created directly,
            ' whereas Excel finds COM add-ins through their registry entries and creates them
            ' through COM.
            m_addIn = Activator.CreateInstance(Type.GetType("AufmassAddIn.Connect, AufmassAddIn", True))
            Dim addIn As Extensibility.IDTExtensibility2 = CType(m_addIn, Extensibility.IDTExtensibility2)
            addIn.OnConnection(m_app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
            addIn.OnStartupComplete(custom)
            If CInt(Val(m_version)) >= 12 Then
                Dim xml As String = CType(m_addIn, AufmassAddIn.OfficeCom.ComImport.IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook")
                m_ribbon = New Ribbon(m_addIn, m_app, xml, AddressOf Melden)
                AddHandler m_ribbon.NachAktion, AddressOf Vormerken
                Controls.Add(m_ribbon.Ansicht)
                m_ribbon.Ansicht.BringToFront()
                m_tabelle.BringToFront()
                m_ribbon.Laden()
            Else
                ' Command bar changes that the add-in makes outside a user action appear only on
                ' the next tick, up to a second later, whereas Excel shows them as they happen.
                m_uhr.Start()
            End If
            Melden("Add-In geladen")
        Catch ex As Exception
            Melden("Das Add-In konnte nicht geladen werden: " & Ursache(ex).Message)
            m_addIn = Nothing
        End Try
        Aktualisieren()
    End Sub

    ''' <summary>
    ''' Closes the workbooks as Excel does on exit, activating each before closing it (a workbook's
    ''' BeforeClose may cancel), then disconnects the add-in.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If m_app Is Nothing Then Return
        Try
            Dim mappen As New List(Of Excel.Workbook)
            For Each wb As Excel.Workbook In m_app.Workbooks
                mappen.Add(wb)
            Next
            For Each wb As Excel.Workbook In mappen
                wb.Activate()
                wb.Close()
            Next
        Catch ex As Exception
            Melden(Ursache(ex).Message)
        End Try
        If m_app.Workbooks.Count > 0 Then
            e.Cancel = True
            Aktualisieren()
            Return
        End If
        m_uhr.Stop()
        If m_addIn IsNot Nothing Then
            Dim custom As Array = New Object() {}
            Try
                Dim addIn As Extensibility.IDTExtensibility2 = CType(m_addIn, Extensibility.IDTExtensibility2)
                addIn.OnBeginShutdown(custom)
                addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
            Catch ex As Exception
                Console.Error.WriteLine(Ursache(ex).ToString)
            End Try
        End If
    End Sub

#Region "Aktionen"
    ''' <summary>
    ''' Runs a user's action; an error shows in the status line, then the window shows the new state.
    ''' </summary>
    Private Sub Ausführen(ByVal i_aktion As Action)
        Try
            i_aktion()
        Catch ex As Exception
            Melden("Fehler: " & Ursache(ex).Message)
        End Try
        Vormerken()
    End Sub

    Private Sub Öffnen()
        Using dlg As New OpenFileDialog With {.Filter = "Excel-Dateien (*.xls)|*.xls|Alle Dateien (*.*)|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then m_app.Workbooks.Open(dlg.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' A workbook that was never saved goes through Save As, as in Excel.
    ''' </summary>
    Private Sub Speichern()
        Dim wb As Excel.Workbook = m_app.ActiveWorkbook
        If wb Is Nothing Then Return
        If String.IsNullOrEmpty(wb.Path) Then
            SpeichernUnter()
        Else
            wb.Save()
        End If
    End Sub

    Private Sub SpeichernUnter()
        Dim wb As Excel.Workbook = m_app.ActiveWorkbook
        If wb Is Nothing OrElse Not wb.SaveAsByUser() Then Return
        Using dlg As New SaveFileDialog With {.Filter = "Excel-Dateien (*.xls)|*.xls|Alle Dateien (*.*)|*.*", .FileName = wb.Name}
            If dlg.ShowDialog(Me) = DialogResult.OK Then wb.SaveAs(dlg.FileName)
        End Using
    End Sub

    Private Sub MappeGewählt(ByVal sender As Object, ByVal e As EventArgs)
        If m_busy OrElse m_mappen.SelectedIndex < 0 Then Return
        Dim index As Integer = m_mappen.SelectedIndex + 1
        Ausführen(Sub() m_app.Workbooks(index).Activate())
    End Sub

    Private Sub BlattGewählt(ByVal i_name As String)
        Ausführen(Sub() m_app.ActiveWorkbook.Sheets(i_name).Activate())
    End Sub

    ''' <summary>
    ''' Typing into a cell enters the text as Excel takes it (which raises SheetChange).
    ''' </summary>
    Private Sub Eingetragen(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles m_tabelle.CellValuePushed
        Dim text As String = If(e.Value Is Nothing, "", CStr(e.Value))
        Ausführen(Sub() m_app.ActiveSheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1).TypeIn(text))
    End Sub

    ''' <summary>
    ''' A click into the sheet gives it the keys, as in Excel (Mono's grid does not take the focus).
    ''' </summary>
    Private Sub Angeklickt(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_tabelle.MouseDown
        m_tabelle.Focus()
    End Sub

    ''' <summary>
    ''' Selecting cells selects them in the sheet: one range, or a union of the selected runs of each
    ''' row when the selection is not a rectangle.
    ''' </summary>
    Private Sub Ausgewählt(ByVal sender As Object, ByVal e As EventArgs) Handles m_tabelle.SelectionChanged
        If m_busy OrElse m_app Is Nothing OrElse m_tabelle.SelectedCells.Count = 0 Then Return
        Dim zellen As New List(Of Point)
        For Each z As DataGridViewCell In m_tabelle.SelectedCells
            zellen.Add(New Point(z.ColumnIndex + 1, z.RowIndex + 1))
        Next
        Try
            Dim ws As Object = m_app.ActiveSheet
            Dim r1 As Integer = zellen.Min(Function(p) p.Y), r2 As Integer = zellen.Max(Function(p) p.Y)
            Dim c1 As Integer = zellen.Min(Function(p) p.X), c2 As Integer = zellen.Max(Function(p) p.X)
            Dim bereich As Excel.Range = Nothing
            If zellen.Count = (r2 - r1 + 1) * (c2 - c1 + 1) Then
                bereich = ws.Range(ws.Cells(r1, c1), ws.Cells(r2, c2))
            Else
                For Each zeile In zellen.GroupBy(Function(p) p.Y)
                    Dim spalten As List(Of Integer) = zeile.Select(Function(p) p.X).OrderBy(Function(x) x).ToList()
                    Dim anfang As Integer = 0
                    For i As Integer = 1 To spalten.Count
                        If i = spalten.Count OrElse spalten(i) <> spalten(i - 1) + 1 Then
                            Dim teil As Excel.Range = ws.Range(ws.Cells(zeile.Key, spalten(anfang)), ws.Cells(zeile.Key, spalten(i - 1)))
                            bereich = If(bereich Is Nothing, teil, m_app.Union(bereich, teil))
                            anfang = i
                        End If
                    Next
                Next
            End If
            bereich.Select()
        Catch ex As Exception
            Melden("Fehler: " & Ursache(ex).Message)
        End Try
    End Sub

    Private Sub BeiMappenEreignis() Handles m_app.WorkbookOpen, m_app.WorkbookActivate
        Vormerken()
    End Sub
#End Region

#Region "Anzeige"
    ''' <summary>
    ''' Shows the new state once the current event is done (the grid must not change inside its own
    ''' events).
    ''' </summary>
    Private Sub Vormerken()
        If m_aktualisieren OrElse Not IsHandleCreated Then Return
        m_aktualisieren = True
        BeginInvoke(New MethodInvoker(AddressOf Aktualisieren))
    End Sub

    Private Sub Aktualisieren()
        m_aktualisieren = False
        If m_app Is Nothing Then Return
        m_busy = True
        Try
            MappenZeigen()
            BlattZeigen()
            LeistenZeigen()
            If m_ribbon IsNot Nothing Then m_ribbon.Aktualisieren()
        Catch ex As Exception
            Melden("Fehler: " & Ursache(ex).Message)
        Finally
            m_busy = False
        End Try
    End Sub

    ''' <summary>
    ''' The open workbooks in the list, the active one chosen, and its sheets as tabs.
    ''' </summary>
    Private Sub MappenZeigen()
        Dim aktiv As Excel.Workbook = m_app.ActiveWorkbook
        m_mappen.Items.Clear()
        For Each wb As Excel.Workbook In m_app.Workbooks
            m_mappen.Items.Add(wb.Name)
            If wb Is aktiv Then m_mappen.SelectedIndex = m_mappen.Items.Count - 1
        Next
        While m_blätter.Items.Count > 3
            m_blätter.Items.RemoveAt(3)
        End While
        If aktiv Is Nothing Then Return
        Dim aktivesBlatt As String = aktiv.ActiveSheet.Name
        For i As Integer = 1 To aktiv.Sheets.Count
            Dim name As String = aktiv.Sheets(i).Name
            Dim tab As New ToolStripButton(name) With {.Checked = (name = aktivesBlatt)}
            AddHandler tab.Click, Sub() BlattGewählt(name)
            m_blätter.Items.Add(tab)
        Next
    End Sub

    ''' <summary>
    ''' The active sheet from row 1 and column A to the end of the used range, plus spare room.
    ''' </summary>
    Private Sub BlattZeigen()
        Dim wb As Excel.Workbook = m_app.ActiveWorkbook
        If wb Is Nothing Then
            m_tabelle.RowCount = 0
            m_tabelle.ColumnCount = 0
            Text = "Excel " & m_version
            Return
        End If
        Text = wb.Name & " - Excel " & m_version
        Dim ws As Object = wb.ActiveSheet
        Dim benutzt As Excel.Range = ws.UsedRange
        ' Only the used range plus 20 rows and 3 columns is shown, with at least 50 rows and 26
        ' columns, whereas Excel's grid always spans every row and column of the sheet. For
        ' example, a used range ending in row 40 and column E gives 60 rows and 26 columns.
        Dim zeilen As Integer = Math.Max(benutzt.Row + benutzt.Rows.Count - 1 + 20, 50)
        Dim spalten As Integer = Math.Max(benutzt.Column + benutzt.Columns.Count - 1 + 3, 26)
        If m_tabelle.ColumnCount <> spalten Then m_tabelle.ColumnCount = spalten
        For c As Integer = 1 To spalten
            Dim spalte As DataGridViewColumn = m_tabelle.Columns(c - 1)
            spalte.HeaderText = SpaltenName(c)
            spalte.SortMode = DataGridViewColumnSortMode.NotSortable
            spalte.Width = CInt(Math.Max(CDbl(ws.Columns(c).ColumnWidth), 2) * 7 + 5)
        Next
        If m_tabelle.RowCount <> zeilen Then m_tabelle.RowCount = zeilen
        Dim zelle As Excel.Range = m_app.ActiveCell
        If zelle IsNot Nothing AndAlso zelle.Row <= zeilen AndAlso zelle.Column <= spalten Then
            Dim z As Integer = zelle.Row - 1, s As Integer = zelle.Column - 1
            If m_tabelle.CurrentCell Is Nothing OrElse m_tabelle.CurrentCell.RowIndex <> z OrElse m_tabelle.CurrentCell.ColumnIndex <> s Then
                m_tabelle.CurrentCell = m_tabelle(s, z)
            End If
        End If
        m_tabelle.Invalidate()
    End Sub

    ''' <summary>
    ''' A cell shows its text; the cell being edited shows its formula, as in Excel.
    ''' </summary>
    Private Sub ZelleGebraucht(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles m_tabelle.CellValueNeeded
        Try
            Dim zelle As Excel.Range = m_app.ActiveSheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1)
            Dim bearbeitet As Boolean = m_tabelle.IsCurrentCellInEditMode AndAlso m_tabelle.CurrentCellAddress = New Point(e.ColumnIndex, e.RowIndex)
            e.Value = CStr(If(bearbeitet, zelle.FormulaLocal, zelle.Text))
        Catch ex As Exception
            e.Value = "#" & ex.Message
        End Try
    End Sub

    Private Sub ZeilennummerZeichnen(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs) Handles m_tabelle.RowPostPaint
        Dim kopf As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, m_tabelle.RowHeadersWidth, e.RowBounds.Height)
        TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString, m_tabelle.Font, kopf, SystemColors.ControlText)
    End Sub

    Private Shared Function SpaltenName(ByVal i_spalte As Integer) As String
        Dim name As String = ""
        While i_spalte > 0
            name = ChrW(AscW("A"c) + (i_spalte - 1) Mod 26) & name
            i_spalte = (i_spalte - 1) \ 26
        End While
        Return name
    End Function

    ''' <summary>
    ''' The menu bar's popups go into the menu strip after "Datei", the other visible bars into one
    ''' toolbar; rebuilt only when a caption, state or item list changed.
    ''' </summary>
    Private Sub LeistenZeigen()
        If CInt(Val(m_version)) >= 12 OrElse m_addIn Is Nothing Then Return
        Dim stand As New System.Text.StringBuilder
        For Each bar As Core.CommandBar In m_app.CommandBars
            stand.Append(bar.Name).Append(bar.Visible).Append("{")
            Signatur(bar.Controls, stand)
            stand.Append("}")
        Next
        If stand.ToString = m_leistenSignatur Then Return
        m_leistenSignatur = stand.ToString
        m_menü.SuspendLayout()
        m_leiste.SuspendLayout()
        ' Removed items are disposed here: Mono's finalizer of a hosted combo box fails off the UI thread.
        While m_menü.Items.Count > 1
            m_menü.Items(1).Dispose()
        End While
        While m_leiste.Items.Count > 0
            m_leiste.Items(0).Dispose()
        End While
        For Each bar As Core.CommandBar In m_app.CommandBars
            If bar.Name = m_menüleiste Then
                Einfügen(bar.Controls, m_menü.Items, True)
            ElseIf bar.Visible Then
                If m_leiste.Items.Count > 0 Then m_leiste.Items.Add(New ToolStripSeparator)
                Einfügen(bar.Controls, m_leiste.Items, False)
            End If
        Next
        m_leiste.Visible = m_leiste.Items.Count > 0
        m_leiste.ResumeLayout()
        m_menü.ResumeLayout()
    End Sub

    Private Shared Sub Signatur(ByVal i_controls As Core.CommandBarControls, ByVal i_text As System.Text.StringBuilder)
        For Each c As Core.CommandBarControl In i_controls
            i_text.Append(c.Type).Append(c.Caption).Append(c.Visible).Append(c.Enabled).Append(c.BeginGroup).Append("|")
            If TypeOf c Is Core.CommandBarButton Then i_text.Append(CType(c, Core.CommandBarButton).State)
            If TypeOf c Is Core.CommandBarPopup Then
                i_text.Append("{")
                Signatur(CType(c, Core.CommandBarPopup).Controls, i_text)
                i_text.Append("}")
            End If
            If TypeOf c Is Core.CommandBarComboBox Then
                Dim cb As Core.CommandBarComboBox = CType(c, Core.CommandBarComboBox)
                i_text.Append(cb.Text).Append("[")
                For i As Integer = 1 To cb.ListCount
                    i_text.Append(cb.List(i)).Append(ChrW(1))
                Next
                i_text.Append("]")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the bar's visible controls: popups as menus, buttons call Execute (Click), combo boxes set
    ''' the picked or typed text and call Execute (Change).
    ''' </summary>
    Private Sub Einfügen(ByVal i_controls As Core.CommandBarControls, ByVal i_items As ToolStripItemCollection, ByVal i_menü As Boolean)
        For Each c As Core.CommandBarControl In i_controls
            If Not c.Visible Then Continue For
            If c.BeginGroup AndAlso i_items.Count > 0 AndAlso i_items IsNot m_menü.Items Then i_items.Add(New ToolStripSeparator)
            Dim eintrag As ToolStripItem
            If TypeOf c Is Core.CommandBarPopup Then
                Dim menü As ToolStripDropDownItem = If(i_menü, CType(New ToolStripMenuItem(c.Caption), ToolStripDropDownItem), New ToolStripDropDownButton(c.Caption))
                Einfügen(CType(c, Core.CommandBarPopup).Controls, menü.DropDownItems, True)
                eintrag = menü
            ElseIf TypeOf c Is Core.CommandBarComboBox Then
                Dim cb As Core.CommandBarComboBox = CType(c, Core.CommandBarComboBox)
                Dim combo As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .ToolTipText = c.Caption}
                If cb.Width > 0 Then combo.Width = cb.Width
                For i As Integer = 1 To cb.ListCount
                    combo.Items.Add(cb.List(i))
                Next
                combo.Text = cb.Text
                AddHandler combo.SelectedIndexChanged, Sub()
                                                           If m_busy OrElse combo.SelectedIndex < 0 Then Return
                                                           Dim index As Integer = combo.SelectedIndex + 1
                                                           Ausführen(Sub()
                                                                         cb.ListIndex = index
                                                                         cb.Execute()
                                                                     End Sub)
                                                       End Sub
                AddHandler combo.KeyDown, Sub(s, k)
                                              If k.KeyCode <> Keys.Enter Then Return
                                              k.SuppressKeyPress = True
                                              Dim text As String = combo.Text
                                              Ausführen(Sub()
                                                            cb.Text = text
                                                            cb.Execute()
                                                        End Sub)
                                          End Sub
                eintrag = combo
            Else
                Dim b As Core.CommandBarButton = CType(c, Core.CommandBarButton)
                If i_menü Then
                    eintrag = New ToolStripMenuItem(c.Caption) With {.Checked = (b.State = Core.MsoButtonState.msoButtonDown)}
                Else
                    eintrag = New ToolStripButton(c.Caption) With {.Checked = (b.State = Core.MsoButtonState.msoButtonDown)}
                End If
                AddHandler eintrag.Click, Sub() Ausführen(AddressOf b.Execute)
            End If
            eintrag.Enabled = c.Enabled
            If c.TooltipText <> "" Then eintrag.ToolTipText = c.TooltipText
            i_items.Add(eintrag)
        Next
    End Sub

    Private Sub Uhr() Handles m_uhr.Tick
        If m_busy Then Return
        m_busy = True
        Try
            LeistenZeigen()
        Catch ex As Exception
            Melden("Fehler: " & Ursache(ex).Message)
        Finally
            m_busy = False
        End Try
    End Sub
#End Region

    Private Sub Melden(ByVal i_text As String)
        m_meldung.Text = Date.Now.ToString("HH:mm:ss") & "  " & i_text
        Console.Error.WriteLine(m_meldung.Text)
    End Sub

    Private Shared Function Ursache(ByVal ex As Exception) As Exception
        While TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        Return ex
    End Function
End Class
