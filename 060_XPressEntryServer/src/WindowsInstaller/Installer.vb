' Declares an IDispatch-based COM interface so managed code can call OpenDatabase on an installer
' automation object and get back a Database interface.
Imports XPressEntryServer
Namespace Global.WindowsInstaller
''' <summary>
''' ComImport with TypeIdentifier lets this declaration match, by type equivalence, other
''' declarations carrying the same GUID.
''' </summary>
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("000C1090-0000-0000-C000-000000000046")>
<System.Runtime.InteropServices.TypeIdentifier>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface Installer

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig Or System.Runtime.CompilerServices.MethodImplOptions.InternalCall)>
    <System.Runtime.InteropServices.DispId(4)>
    Function OpenDatabase(<System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal DatabasePath As String,
                          <System.Runtime.InteropServices.In> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal OpenMode As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> Database
End Interface
End Namespace
