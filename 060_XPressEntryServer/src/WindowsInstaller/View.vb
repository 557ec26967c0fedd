' COM interop declaration of the Windows Installer View interface, obtained from
' Database.OpenView. A caller runs Execute once, optionally passing a Record of query parameters,
' and then calls Fetch repeatedly to read result rows as Record objects until Fetch returns
' Nothing.
Imports XPressEntryServer
Imports System.Runtime.InteropServices

Namespace Global.WindowsInstaller
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("000C109C-0000-0000-C000-000000000046")>
<System.Runtime.InteropServices.TypeIdentifier>
<System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface View

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig Or System.Runtime.CompilerServices.MethodImplOptions.InternalCall)>
    <System.Runtime.InteropServices.DispId(1)>
    Sub Execute(<System.Runtime.InteropServices.[In]> <System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> Optional ByVal Params As Record = Nothing)

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig Or System.Runtime.CompilerServices.MethodImplOptions.InternalCall)>
    <System.Runtime.InteropServices.DispId(2)>
    Function Fetch() As <System.Runtime.InteropServices.MarshalAs(UnmanagedType.Interface)> Record
End Interface
End Namespace
