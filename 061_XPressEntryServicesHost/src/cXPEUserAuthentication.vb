Imports System.Collections.Concurrent
Imports System.IdentityModel.Selectors
Imports System.IdentityModel.Tokens
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Checks service logins (username/password) against the logins table; a login that passed is
''' trusted again for the cache time without a new lookup.
''' </summary>
Public Class cXPEUserAuthentication
    Inherits UserNamePasswordValidator

    Private m_tsCache As TimeSpan
    Private m_wld As WriteLogDelegate
    Private m_Cache As New ConcurrentDictionary(Of String, Tuple(Of String, Date, LoggedInUserRoleData))

    Public Sub New(tsCache As TimeSpan, wld As WriteLogDelegate, sConn As String, iConnType As Integer)
        m_tsCache = tsCache
        m_wld = wld
    End Sub

    ''' <summary>The database changed: logins passed before are checked again.</summary>
    Public Sub UpdateDBInfo(sConn As String, iConnType As Integer)
        m_Cache.Clear()
    End Sub

    Public Overrides Sub Validate(userName As String, password As String)
        Dim entry As Tuple(Of String, Date, LoggedInUserRoleData) = Nothing
        If userName IsNot Nothing AndAlso m_Cache.TryGetValue(userName.ToLower, entry) AndAlso entry.Item1 = password AndAlso Date.UtcNow - entry.Item2 < m_tsCache Then Return
        Dim role As LoggedInUserRoleData = modDatabaseXPE.GetXpressEntryLoginInfo(userName, password)
        If role Is Nothing OrElse role.IsRevoked() Then
            If m_wld IsNot Nothing Then m_wld("Login refused for '" & userName & "'", LOG_TYPE.WARNING, LOG_SOURCE.API)
            Throw New SecurityTokenException("Invalid username or password")
        End If
        m_Cache(userName.ToLower) = Tuple.Create(password, Date.UtcNow, role)
    End Sub

    ''' <summary>
    ''' Where the binding carries no message credentials (Mono's net.tcp serves SecurityMode.None only), 008's
    ''' client sends the login in a header of each call (XPELogin: user name, password): it is checked here as the
    ''' binding checks it elsewhere. Returns the header's user name.
    ''' </summary>
    Public Function ValidateCallHeader() As String
        Dim headers = ServiceModel.OperationContext.Current.IncomingMessageHeaders
        Dim i As Integer = headers.FindHeader("XPELogin", "urn:xpressentry:login")
        Dim login As String() = If(i < 0, {"", ""}, headers.GetHeader(Of String())(i))
        Validate(login(0), login(1))
        Return login(0)
    End Function

    ''' <summary>The role of a login that passed Validate, or Nothing.</summary>
    Public Function GetLoginInfo(userName As String) As LoggedInUserRoleData
        Dim entry As Tuple(Of String, Date, LoggedInUserRoleData) = Nothing
        If userName IsNot Nothing AndAlso m_Cache.TryGetValue(userName.ToLower, entry) Then Return entry.Item3
        Return Nothing
    End Function

End Class
