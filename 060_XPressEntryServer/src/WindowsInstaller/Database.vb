' COM interop declaration of the Windows Installer Database automation interface, reduced to
' OpenView. OpenView takes an SQL query string and returns a View, whose rows are then read as
' Record objects.
Imports XPressEntryServer
Namespace Global.WindowsInstaller
''' <summary>
''' Because the interface is IDispatch-based, each call is bound by its DispId rather than by its
''' position in a vtable.
''' </summary>
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("000C109D-0000-0000-C000-000000000046")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
<System.Runtime.InteropServices.TypeIdentifier>
Public Interface Database

    ''' <summary>
    ''' DispId 3 selects OpenView on the COM object, and the query text is passed as a BSTR.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig Or System.Runtime.CompilerServices.MethodImplOptions.InternalCall)>
    <System.Runtime.InteropServices.DispId(3)>
    Function OpenView(<System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Sql As String) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> View
End Interface
End Namespace
