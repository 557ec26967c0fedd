''' <summary>The JSON body of the ExosAuth login request.</summary>
Public Class ExosAuthLoginObj
    Public Property UserName As String
    Public Property Password As String

    Public Sub New(sUserName As String, sPassword As String)
        UserName = sUserName
        Password = sPassword
    End Sub
End Class
