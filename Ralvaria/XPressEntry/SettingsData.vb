Imports System.Runtime.Serialization

Namespace Global.XPressEntry

    ' The server's settings as the service hands them to a client.
    <DataContract>
    Public Class SettingsData
        <DataMember> Public Settings As cSettingsVariables

        Public Sub New(settings As cSettingsVariables)
            Me.Settings = settings
        End Sub
    End Class

End Namespace
