' COM interop declaration of the Windows Installer Record interface, which exposes a row's field
' count and string access to its fields by index.
Imports XPressEntryServer
Imports System.Runtime.InteropServices

Namespace Global.WindowsInstaller
<System.Runtime.InteropServices.ComImport>
<System.Runtime.InteropServices.Guid("000C1093-0000-0000-C000-000000000046")>
<System.Runtime.InteropServices.TypeIdentifier>
<System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface Record

    ''' <summary>
    ''' Being the default property, a record can be indexed directly, as rec(1), to read or write a
    ''' field as text.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(1)>
    Default Property StringData(<System.Runtime.InteropServices.In> ByVal Field As Integer) As String

    <System.Runtime.InteropServices.DispId(0)>
    ReadOnly Property FieldCount() As Integer
End Interface
End Namespace
