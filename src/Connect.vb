' Connects the add-in to the host spreadsheet application over COM and provides the user
' interface. OnConnection wraps the host object in the shared g_ExcelApplication and picks the
' GUI: a ribbon for version 12 or higher, a menu otherwise. Every ribbon callback below forwards
' to that ribbon object and throws when the menu variant is active. So OnConnection must run
' before any callback, because GUI stays Nothing until then. OnBeginShutdown drops the GUI and
' releases the host wrapper between garbage collections.
Imports Office = AufmassAddIn.OfficeCom
Imports System.Windows.Forms

''' <summary>
''' COM visibility lets the host create this class and call the ribbon callbacks by the names given
''' in the ribbon XML.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class Connect
    Implements Office.ComImport.IRibbonExtensibility

    '#Region "COM Implementierung Hulle"
    Implements Extensibility.IDTExtensibility2
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub
    ''' <summary>
    ''' GUI is cleared first so its COM wrappers become unreachable. Each collect/wait pair is run
    ''' twice so finalized wrappers, and objects freed by those finalizers, are actually collected
    ''' before and after the host wrapper is released.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        GUI = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        g_ExcelApplication.Release()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
    End Sub
    ''' <summary>
    ''' The update check runs only after the host reports that startup is finished, not during
    ''' OnConnection.
    ''' </summary>
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        m_logger.SendeDebugNachricht("AddIn", "OnStartupComplete", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        UpdateChecker.AutoUpdateCheck()
    End Sub

    '#End Region

    Private GUI As BenutzerOberflaeche
    ''' <summary>
    ''' This shared message is thrown by every ribbon callback when GUI is the menu variant or not
    ''' yet created.
    ''' </summary>
    Private m_ExcelRibbonException As String = "Excel Ribbon wurde nicht festgelegt"
    Private m_logger As Nachrichtensteuerung = Nachrichtensteuerung.GetInstance()

    '''OnConnection
    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        m_logger.SendeDebugNachricht("AddIn", "OnConnection", Nachrichtensteuerung.NachrichtenStil.Hinweis)

        ' The wrapper is stored in the shared g_ExcelApplication, so other code reaches the host
        ' through it once this has run.
        g_ExcelApplication = New ExcelApplication(Application)
        ' For example, version 14 gets the ribbon UI and version 11 gets the menu UI. Only the
        ' ribbon variant answers the callbacks below.
        If g_ExcelApplication.Version >= 12 Then
            GUI = New BenutzerOberflaecheRibbon
        Else
            GUI = New BenutzerOberflaecheMenue
        End If
        ' This is called after the GUI exists, so dialogs opened later use visual styles. DoEvents
        ' then processes any pending window messages.
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()
        m_logger.SendeDebugNachricht("AddIn", "verbunden", Nachrichtensteuerung.NachrichtenStil.Hinweis)
    End Sub


    ''' <summary>
    ''' The returned resource is the ribbon XML. The callback names it declares must match the
    ''' public method names of this class, or the host cannot bind them.
    ''' </summary>
    Public Function GetCustomUI(ByVal RibbonID As String) As String Implements Office.ComImport.IRibbonExtensibility.GetCustomUI
        m_logger.SendeDebugNachricht("AddIn", "GetCustomUI", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        Return My.Resources.EPICRibbon
    End Function

    ''' <summary>
    ''' Each callback from here on follows the same pattern: it casts GUI to the ribbon variant and
    ''' forwards the call, or throws when another GUI is active.
    ''' </summary>
    Public Function OnGetSelectedItemIndex(ByVal Ctrl As Office.ComImport.IRibbonControl) As Integer
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).OnGetSelectedItemIndex(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function
    Public Sub RibbonHandler(ByVal Ctrl As Office.ComImport.IRibbonControl)
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            CType(GUI, BenutzerOberflaecheRibbon).RibbonHandler(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Sub
    Public Function IsButtonToggled(ByVal control As Office.ComImport.IRibbonControl) As Boolean
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).IsButtonToggled(control)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function

    Public Sub ToggleButtonHandler(ByVal control As Office.ComImport.IRibbonControl, ByVal pressed As Boolean)
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            CType(GUI, BenutzerOberflaecheRibbon).ToggleButtonHandler(control, pressed)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Sub
    Public Sub OnActionDropDown(ByVal Ctrl As Office.ComImport.IRibbonControl, ByVal selectedId As String, ByVal selectedIndex As Integer)
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            CType(GUI, BenutzerOberflaecheRibbon).OnActionDropDown(Ctrl, selectedId, selectedIndex)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Sub
    Public Function OnGetItemCount(ByVal Ctrl As Office.ComImport.IRibbonControl) As Integer
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).OnGetItemCount(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function
    Public Function GetToggleButtonLabel(ByVal Ctrl As Office.ComImport.IRibbonControl) As String
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).GetToggleButtonLabel(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function
    ''' <summary>
    ''' The index is passed on ByRef, so any change the ribbon object makes reaches the caller.
    ''' </summary>
    Public Function OnGetItemLabel(ByVal Ctrl As Office.ComImport.IRibbonControl, ByRef index As Integer) As String
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).OnGetItemLabel(Ctrl, index)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function
    Public Function OnGetItemID(ByVal Ctrl As Office.ComImport.IRibbonControl, ByRef index As Integer) As String
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).OnGetItemID(Ctrl, index)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function

    ''' <summary>
    ''' The IRibbonUI object the host passes in at load time is handed to the ribbon GUI for later
    ''' use.
    ''' </summary>
    Public Sub RibbonOnLoad(ByVal Ctrl As Office.ComImport.IRibbonUI)
        m_logger.SendeDebugNachricht("AddIn", "RibbonOnLoad", Nachrichtensteuerung.NachrichtenStil.Hinweis)
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            CType(GUI, BenutzerOberflaecheRibbon).RibbonOnLoad(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Sub

    Public Function HandleControlsVisible(ByRef Ctrl As Office.ComImport.IRibbonControl) As Boolean
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).HandleControlsVisible(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function

    Public Function HandleControlsEnabled(ByRef Ctrl As Office.ComImport.IRibbonControl) As Boolean
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            Return CType(GUI, BenutzerOberflaecheRibbon).HandleControlsEnabled(Ctrl)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Function
    Public Sub OnChangePositionsFilter(ByRef Ctrl As Office.ComImport.IRibbonControl, ByVal strText As String)
        If TypeOf GUI Is BenutzerOberflaecheRibbon Then
            CType(GUI, BenutzerOberflaecheRibbon).OnChangePositionsFilter(Ctrl, strText)
        Else
            Throw New Exception(m_ExcelRibbonException)
        End If
    End Sub

End Class
