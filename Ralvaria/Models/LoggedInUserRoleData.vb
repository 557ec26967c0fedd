' Holds the logged-in account built from one login row: its identity, role flags, enabled reports
' and whether its password has expired, exposed through accessor methods. SearchFilterData carries
' the text, time range and paging of one alarm search.
Imports System.Runtime.Serialization

Namespace Models

    ''' <summary>A login with the rights of its role, read from the row of SQL_USERS_LOGIN_FIELDS.</summary>
    <Serializable, DataContract>
    Public Class LoggedInUserRoleData
        <DataMember> Public login_id As Integer = -1
        <DataMember> Public user_id As Integer = -1
        <DataMember> Public username As String
        <DataMember> Public first_name As String
        <DataMember> Public last_name As String
        <DataMember> Public is_admin As Boolean
        <DataMember> Public can_edit_records As Boolean
        <DataMember> Public is_revoked As Boolean
        <DataMember> Public enabled_reports As String
        <DataMember> Public expired As Boolean

        Public Sub New()
        End Sub

        ''' <summary>With iPasswordExpirationDays above 0, a password set longer ago than that (or never) is expired.</summary>
        Public Sub New(dr As DataRow, Optional iPasswordExpirationDays As Integer = 0)
            ' Every column read here must be in the row, since the DataRow indexer throws on a
            ' missing name. NULL text columns become empty strings through ToString, and a NULL
            ' user_id becomes -1.
            login_id = CInt(dr("id"))
            user_id = If(IsDBNull(dr("user_id")), -1, CInt(dr("user_id")))
            username = dr("username").ToString
            first_name = dr("first_name").ToString
            last_name = dr("last_name").ToString
            ' Flags stored as numbers count any non-zero value as True and NULL as False.
            ' is_revoked goes through CBool instead.
            is_admin = Not IsDBNull(dr("is_admin")) AndAlso CInt(dr("is_admin")) <> 0
            can_edit_records = Not IsDBNull(dr("can_edit_records")) AndAlso CInt(dr("can_edit_records")) <> 0
            is_revoked = Not IsDBNull(dr("is_revoked")) AndAlso CBool(dr("is_revoked"))
            enabled_reports = dr("enabled_reports").ToString
            If iPasswordExpirationDays > 0 Then
                ' Example: with 30 days, a password set 40 days ago gives a cutoff 10 days in the
                ' past, so expired is True; one set 10 days ago gives False. At 0 or below,
                ' expired stays False.
                expired = IsDBNull(dr("pw_creation_date")) OrElse CDate(dr("pw_creation_date")).AddDays(iPasswordExpirationDays) < Date.UtcNow
            End If
        End Sub

        Public Function LoginID() As Integer
            Return login_id
        End Function

        Public Function UserID() As Integer
            Return user_id
        End Function

        Public Function GetName() As String
            Return username
        End Function

        Public Function IsAdmin() As Boolean
            Return is_admin
        End Function

        ''' <summary>An administrator may always edit.</summary>
        Public Function CanEdit() As Boolean
            Return is_admin OrElse can_edit_records
        End Function

        Public Function IsRevoked() As Boolean
            Return is_revoked
        End Function

        Public Function GetEnabledReports() As String
            Return enabled_reports
        End Function
    End Class

    ''' <summary>What an alarm search asks for: text, a time range and one page of results.</summary>
    <Serializable, DataContract>
    Public Class SearchFilterData
        ''' <summary>
        ''' Starts as an empty string, so a filter with no text still carries a string rather than
        ''' Nothing.
        ''' </summary>
        <DataMember> Public sFilterText As String = ""
        <DataMember> Public dtStart As Date?
        <DataMember> Public dtEnd As Date?
        <DataMember> Public iPageSize As Integer
        <DataMember> Public iCurrentPage As Integer
    End Class

End Namespace
