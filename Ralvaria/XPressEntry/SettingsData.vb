Imports System.Runtime.Serialization

Namespace Global.XPressEntry

    ' The server's settings as the service hands them to a client.
    <DataContract, KnownType("GetKnownTypes")>
    Public Class SettingsData
        <DataMember> Public Settings As cSettingsVariables

        Public Sub New(settings As cSettingsVariables)
            Me.Settings = settings
        End Sub

        ' The data managers' settings (DataManagerSettingsList) hold their DATAMANAGER_TYPE, an enum of
        ' DataManagerBase, which this library cannot name: it is found by name where that part is loaded.
        Public Shared Function GetKnownTypes() As IEnumerable(Of Type)
            Return {Type.GetType("DataManagerBase.modDataManagerEnums+DATAMANAGER_TYPE, DataManagerBase")}.Where(Function(t) t IsNot Nothing)
        End Function
    End Class

End Namespace
