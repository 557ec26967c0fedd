''' <summary>
''' Body of POST /v4/login.
''' </summary>
Public Class cLogin
    Public email As String
    Public password As String
    Public mfa_type As String
    Public sso_code As String
End Class
