' Declares Excel's query-table collection as a COM interface, so every call goes through IDispatch
' to the running Excel instance. Callers create a query table from a connection and a destination
' range, read existing ones through the default property, and enumerate them through IEnumerable.
Imports AufmassAddIn
Namespace Global.Microsoft.Office.Interop.Excel
 ''' <summary>
 ''' With ComImport, the GUID and TypeIdentifier, the runtime matches this declaration to Excel's
 ''' interface by GUID, so that GUID must stay as it is.
 ''' </summary>
 <System.Runtime.InteropServices.ComImport> _
 <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)> _
 <System.Runtime.InteropServices.Guid("00024429-0000-0000-C000-000000000046")> _
 <System.Runtime.InteropServices.TypeIdentifier> _
Public Interface QueryTables
 Inherits System.Collections.IEnumerable




#Region "- Add"

    ''' <summary>
    ''' The member has no managed body. DispId 181 selects the operation in Excel, and Connection
    ''' and Sql are marshaled as VARIANTs.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig Or System.Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    <System.Runtime.InteropServices.DispId(181)> _
   Function Add(<System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Connection As Object, <System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByVal Destination As Excel.Range, <System.Runtime.InteropServices.In> <System.Runtime.InteropServices.Optional> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Sql As Object) _
       As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Excel.QueryTable


#End Region
#Region "- Item"

   ''' <summary>
   ''' DispId 0 makes this the COM default member, so indexing the collection directly calls it with
   ''' Index passed as a VARIANT.
   ''' </summary>
   <System.Runtime.InteropServices.DispId(0)> _
   Default ReadOnly Property _Default(<System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Excel.QueryTable


#End Region

 End Interface

End Namespace
