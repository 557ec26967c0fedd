' Checks a login name and password against the logins table, and makes the salts and hashes for
' the two stored encryption methods. GetXpressEntryLoginInfo finds the login row and passes its
' stored salt, hash and method to VerifyPass; a match yields LoggedInUserRoleData built from that
' row. CreateSalt and GetCryptedPassword make the values VerifyPass later checks, so a salt and
' hash must come from the same method value that is stored with them.
Imports System.Data.Common
Imports BCrypt
Imports Newtonsoft.Json
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports XPressEntry

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Returns Nothing for a blank user name, for no matching row, or when both checks fail. Only
    ''' the first row is read when the joins return several.
    ''' </summary>
    Public Function GetXpressEntryLoginInfo(sUserName As String, sPassword As String) As LoggedInUserRoleData
        If String.IsNullOrWhiteSpace(sUserName) Then
            Return Nothing
        End If
        ' The LEFT JOIN to logins_ntids, limited to rows not deleted, lets @login match either
        ' logins.username or an NT id.
        Dim sSQL As String = "SELECT " & SQL_USERS_LOGIN_FIELDS() & ",logins_ntids.sid,logins_ntids.ntid FROM logins INNER JOIN roles ON roles.id = logins.role_id  LEFT JOIN users ON logins.user_id = users.id   LEFT JOIN client_settings r_settings ON roles.client_settings_id = r_settings.id   LEFT JOIN logins_ntids on logins_ntids.login_id = logins.id And logins_ntids.deleted_at Is NULL  WHERE (logins.username = @login Or logins_ntids.ntid = @login) And logins.deleted_at Is NULL"

        Dim lstPar As New List(Of DbParameter)
        lstPar.Add(modDatabase.NewDbParameter("login", DbType.String, sUserName, -1))
        Dim sError As String = ""
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSQL, lstPar, Nothing, Nothing, sError)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim oLogin As DataRow = dt.Rows(0)
            Dim ntid As String = NullToString(oLogin("ntid"), "")
            Dim sid As String = NullToString(oLogin("sid"), "")
            ' A NULL method becomes -1 (Undefined), and VerifyPass returns False for it because no
            ' Case matches.
            Dim eEncmethod As eXPEEncryptionMethod = NullToInteger(oLogin("encryption_method"), -1)
            ' If the hash check fails, a row with both an NT id and a SID is still accepted when
            ' the NT id equals the user name and the SID equals the password, ignoring case.
            If VerifyPass(sPassword, dt.Rows(0)("salt").ToString(), CStr(dt.Rows(0)("password")), eEncmethod) Then
                ' The expiration-days setting is passed on only when global settings are loaded.
                If g_Settings IsNot Nothing Then
                    Return New LoggedInUserRoleData(oLogin, g_Settings.PasswordExpirationDays)
                Else
                    Return New LoggedInUserRoleData(oLogin)
                End If
            ElseIf Not String.IsNullOrEmpty(ntid) AndAlso Not String.IsNullOrEmpty(sid) Then
                'check for dual authentication.
                If ntid.ToLower = sUserName.ToLower AndAlso sid.ToLower = sPassword.ToLower Then
                    If g_Settings IsNot Nothing Then
                        Return New LoggedInUserRoleData(oLogin, g_Settings.PasswordExpirationDays)
                    Else
                        Return New LoggedInUserRoleData(oLogin)
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' SHA1 hashes "--salt--input--" and needs an exact, case-sensitive string match. bcrypt
    ''' ignores sSalt because the stored hash carries its own salt.
    ''' </summary>
    Public Function VerifyPass(sInput As String, sSalt As String, sCryptedPass As String, eMethod As eXPEEncryptionMethod) As Boolean
        Dim bValid As Boolean = False
        Select Case eMethod
            Case eXPEEncryptionMethod.SHA1
                Dim oSHA As New clsSHA1
                Dim sInSalt = "--" & sSalt & "--" & sInput & "--"

                Dim crytPass As String = oSHA.CalcHashSHA1(sInSalt)
                bValid = sCryptedPass.Equals(crytPass)
            Case eXPEEncryptionMethod.bcrypt
                ' verify using this constant time comparison method.
                bValid = BCrypt.Net.BCrypt.Verify(sInput, sCryptedPass)
        End Select
        Return bValid
    End Function
    Public Function GetCryptedPassword(sSalt As String, sPassword As String, enumEncryptionMethod As eXPEEncryptionMethod) As String
        Select Case enumEncryptionMethod
            Case eXPEEncryptionMethod.SHA1
                Dim oSHA As New clsSHA1
                Dim sInSalt = "--" & sSalt & "--" & sPassword & "--"
                Return oSHA.CalcHashSHA1(sInSalt)
            Case eXPEEncryptionMethod.bcrypt
                ' sSalt must be a bcrypt salt string, such as the one CreateSalt gives for bcrypt.
                Return BCrypt.Net.BCrypt.HashPassword(sPassword, sSalt)
            Case Else
                Return ""
        End Select

    End Function
    Public Function CreateSalt(enumEncryptionMethod As eXPEEncryptionMethod, Optional sLogin As String = "") As String
        Dim sSalt As String = ""
        Select Case enumEncryptionMethod
            Case eXPEEncryptionMethod.SHA1
                Dim oSHA As New clsSHA1
                ' The SHA1 salt hashes the current time to milliseconds plus the login, so two
                ' calls give different salts only if their times or logins differ.
                Dim sngSeconds As Single = TimeOfDay.Second
                Dim sStr As String = Now.ToString("yyyy-MM-dd HH:mm:ss.FFF") & " " & sngSeconds & " s"
                Dim sSalt1 As String = "--" & sStr & "--" & sLogin & "--"
                sSalt = oSHA.CalcHashSHA1(sSalt1)
            Case eXPEEncryptionMethod.bcrypt
                sSalt = BCrypt.Net.BCrypt.GenerateSalt()
            Case Else
                sSalt = ""
        End Select
        Return sSalt
    End Function
    Public Delegate Sub UpdateUIDelegate(ctl As Control, sUpdateStatus As String)
    ''' <summary>
    ''' The stored encryption_method integer is read into this enum: 0 is SHA1 and 1 is bcrypt.
    ''' </summary>
    Public Enum eXPEEncryptionMethod
        Undefined = -1
        SHA1 = 0
        bcrypt = 1
    End Enum
End Module
