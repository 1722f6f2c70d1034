' Declares managed views of three COM interfaces of the Office ribbon so that an add-in can take
' part in the host's ribbon customisation. The host calls GetCustomUI on the add-in's
' IRibbonExtensibility implementation to fetch the ribbon markup. It passes IRibbonControl objects
' into the add-in's callbacks. It also hands over an IRibbonUI, through which the add-in later
' asks for controls to be refreshed or tabs to be activated.
Namespace OfficeCom

    Public Module ComImport

''' <summary>
''' The fixed GUID ties this declaration to the host's interface and must match it exactly, or
''' casting a host object to this type fails.
''' </summary>
<Global.System.Runtime.InteropServices.ComImportAttribute(), _
 Global.System.Runtime.InteropServices.GuidAttribute("000C0395-0000-0000-C000-000000000046"), _
 Global.System.Runtime.InteropServices.TypeLibTypeAttribute(CShort(4160))> _
        Public Interface IRibbonControl
            ''' <summary>
            ''' Dispatch IDs and member order must stay as declared, because calls are bound to the
            ''' host's members by these IDs and by slot position; BSTR values arrive as ordinary
            ''' Strings.
            ''' </summary>
            <Global.System.Runtime.InteropServices.DispIdAttribute(1)> _
            ReadOnly Property Id() As <Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> String
            <Global.System.Runtime.InteropServices.DispIdAttribute(2)> _
            ReadOnly Property Context() As <Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.IDispatch)> Object
            <Global.System.Runtime.InteropServices.DispIdAttribute(3)> _
            ReadOnly Property Tag() As <Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> String
        End Interface


''' <summary>
''' The add-in implements this interface rather than the host, and the host calls GetCustomUI while
''' loading to obtain the ribbon markup.
''' </summary>
<Global.System.Runtime.InteropServices.ComImportAttribute(), _
 Global.System.Runtime.InteropServices.GuidAttribute("000C0396-0000-0000-C000-000000000046"), _
 Global.System.Runtime.InteropServices.TypeLibTypeAttribute(CShort(4160))> _
        Public Interface IRibbonExtensibility
            ''' <summary>
            ''' InternalCall means no managed body is expected here; RibbonID names the ribbon being
            ''' loaded, and the returned string is the markup for that ribbon.
            ''' </summary>
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(1)> _
            Function GetCustomUI(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal RibbonID As String) As <Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> String
        End Interface


''' <summary>
''' The host provides this object to the add-in, and its methods make the host re-query the add-in's
''' callbacks or switch the visible tab.
''' </summary>
<Global.System.Runtime.InteropServices.ComImportAttribute(), _
 Global.System.Runtime.InteropServices.GuidAttribute("000C03A7-0000-0000-C000-000000000046"), _
 Global.System.Runtime.InteropServices.TypeLibTypeAttribute(CShort(4160))> _
        Public Interface IRibbonUI
            ''' <summary>
            ''' Invalidate re-queries the callbacks of every custom control, whereas
            ''' InvalidateControl refreshes only the control with the given ID.
            ''' </summary>
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(1)> _
            Sub Invalidate()
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(2)> _
            Sub InvalidateControl(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ControlID As String)
            ''' <summary>
            ''' The Mso variants take the IDs of the host's built-in controls instead of the
            ''' add-in's own.
            ''' </summary>
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(3)> _
            Sub InvalidateControlMso(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ControlID As String)
            ''' <summary>
            ''' ActivateTab and ActivateTabMso bring a custom or built-in tab to the front by its
            ''' ID.
            ''' </summary>
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(4)>
            Sub ActivateTab(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ControlID As String)
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(5)>
            Sub ActivateTabMso(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ControlID As String)
            ''' <summary>
            ''' ActivateTabQ selects a tab whose ID is qualified by the given namespace, so it can
            ''' reach tabs declared under another namespace.
            ''' </summary>
            <Global.System.Runtime.CompilerServices.MethodImplAttribute(Global.System.Runtime.CompilerServices.MethodImplOptions.InternalCall), _
             Global.System.Runtime.InteropServices.DispIdAttribute(6)>
            Sub ActivateTabQ(<Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ControlID As String, <Global.System.Runtime.InteropServices.InAttribute(), _
             Global.System.Runtime.InteropServices.MarshalAs(Global.System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Namespc As String)
        End Interface

    End Module
End Namespace
