Imports System.Reflection
Imports System.Runtime.Serialization

Public NotInheritable Class VersionDeserializer
    Inherits SerializationBinder        'class to override the binder assembly name loaded - allows for versioning

    ''' <summary>
    ''' The saved assemblyName and its version are ignored; every type name is looked up in the
    ''' currently loaded event types assembly.
    ''' </summary>
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type

        ' Get current Assembly Name
        Dim currentAssembly = Assembly.GetExecutingAssembly().FullName
        ' Get current necessary type
        Dim eventAssembly = GetType(SolleFen.CardHolderEventInfo).Assembly

        ' Get the type using the typeName and the current event types assembly
        Dim eventData = Type.[GetType](String.Format("{0}, {1}", typeName, eventAssembly))

        ' Type.GetType returns Nothing when that assembly has no such type.
        Return eventData

    End Function

End Class
