Imports Ralvaria.Models

Namespace Global.XPressEntry

    Public Module modLoggedInUser

        ' The login this program runs under; Nothing logged in until SetLoggedIn.
        Public LoggedInUser As New cLoggedInUser

        ' The columns a LoggedInUserRoleData is read from: the login (logins.*), its role's rights and the
        ' reports of the role's client settings (r_settings). Callers join logins, roles, users and r_settings.
        Public Function SQL_USERS_LOGIN_FIELDS() As String
            Return "logins.*,roles.is_admin,roles.can_edit_records,r_settings.enabled_reports"
        End Function

        ' The login whose Windows account has the SID given as parameter @sid.
        Public Function SQL_USERS_LOGIN_FROM_SID() As String
            Return "SELECT " & SQL_USERS_LOGIN_FIELDS() & ",logins_ntids.sid,logins_ntids.ntid FROM logins INNER JOIN roles ON roles.id = logins.role_id " &
                "LEFT JOIN users ON logins.user_id = users.id LEFT JOIN client_settings r_settings ON roles.client_settings_id = r_settings.id " &
                "INNER JOIN logins_ntids ON logins_ntids.login_id = logins.id AND logins_ntids.deleted_at IS NULL " &
                "WHERE logins_ntids.sid = @sid AND logins.deleted_at IS NULL"
        End Function

    End Module

    Public Class cLoggedInUser
        Private m_Role As LoggedInUserRoleData = Nothing

        Public Sub SetLoggedIn(role As LoggedInUserRoleData)
            m_Role = role
        End Sub

        Public Sub ClearLogin()
            m_Role = Nothing
        End Sub

        Public Function LoginID() As Integer
            Return If(m_Role Is Nothing, -1, m_Role.LoginID())
        End Function

        Public Function UserID() As Integer
            Return If(m_Role Is Nothing, -1, m_Role.UserID())
        End Function

        Public Function GetName() As String
            Return If(m_Role Is Nothing, Nothing, m_Role.GetName())
        End Function

        Public Function IsAdmin() As Boolean
            Return m_Role IsNot Nothing AndAlso m_Role.IsAdmin()
        End Function

        Public Function CanEdit() As Boolean
            Return m_Role IsNot Nothing AndAlso m_Role.CanEdit()
        End Function

        Public Function IsRevoked() As Boolean
            Return m_Role IsNot Nothing AndAlso m_Role.IsRevoked()
        End Function

        Public Function IsPasswordExpired() As Boolean
            Return m_Role IsNot Nothing AndAlso m_Role.expired
        End Function

        Public Function GetEnabledReports() As String
            Return If(m_Role Is Nothing, "", m_Role.GetEnabledReports())
        End Function
    End Class

End Namespace
