' Stands in for the Windows Installer's managed custom-action API (Microsoft.Deployment.WindowsInstaller: Session,
' CustomActionData, CustomActionAttribute, ActionResult), which only a running msiexec hands to an action. Here the
' caller makes the session: its properties are a table of names and values, its log goes to the console.
Namespace Global.Microsoft.Deployment.WindowsInstaller

    Public Enum ActionResult
        Success = 0
        Failure = 3
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CustomActionAttribute
        Inherits Attribute
    End Class

    ' A deferred action's data: the "CustomActionData" property, written as key=value pairs split by ";".
    Public Class CustomActionData
        Private ReadOnly m_dic As New Dictionary(Of String, String)

        Public Sub New(sData As String)
            For Each sPair In If(sData, "").Split(";"c)
                Dim i = sPair.IndexOf("="c)
                If i > 0 Then m_dic(sPair.Substring(0, i)) = sPair.Substring(i + 1)
            Next
        End Sub

        Default Public ReadOnly Property Item(sKey As String) As String
            Get
                Return m_dic(sKey)
            End Get
        End Property
    End Class

    Public Class Session
        Public ReadOnly Properties As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public ReadOnly LogLines As New List(Of String)

        Public Sub New(Optional dicProperties As IDictionary(Of String, String) = Nothing)
            If dicProperties IsNot Nothing Then
                For Each kv In dicProperties
                    Properties(kv.Key) = kv.Value
                Next
            End If
        End Sub

        ' An unset property reads as the empty string; setting Nothing or "" removes it, as in the installer.
        Default Public Property Item(sName As String) As String
            Get
                Dim sValue As String = Nothing
                Return If(Properties.TryGetValue(sName, sValue), sValue, "")
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then Properties.Remove(sName) Else Properties(sName) = value
            End Set
        End Property

        Public ReadOnly Property CustomActionData As CustomActionData
            Get
                Return New CustomActionData(Me("CustomActionData"))
            End Get
        End Property

        Public Sub Log(sMsg As String)
            LogLines.Add(sMsg)
            Console.WriteLine(sMsg)
        End Sub
    End Class

End Namespace
