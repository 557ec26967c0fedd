Imports System.Globalization

Namespace Global.XPressEntry

    Public Module modGuardSharedEnums
        ' The pages of the client program; client_settings.enabled_pages lists their numbers, ";"-separated.
        Public Enum GUARD_PAGES
            GUARD_PAGE_CONFIGURATION = 0
            GUARD_PAGE_REPORTS = 1
            GUARD_PAGE_MUSTER = 2
            GUARD_PAGE_MUSTER_SITES = 3
            GUARD_PAGE_SYNC = 4
            GUARD_PAGE_SESSIONS = 5
            GUARD_PAGE_SETTINGS = 6
            GUARD_PAGE_HELP = 7
            GUARD_PAGE_MYSELF = 8
        End Enum

        ' The pages an enabled_pages text names; numbers of no known page are kept only when bAllowDishonored.
        Public Function GetEnabledListFromSettings(bAllowDishonored As Boolean, sEnabledPages As String) As List(Of GUARD_PAGES)
            Dim lst As New List(Of GUARD_PAGES)
            For Each sPage As String In If(sEnabledPages, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim iPage As Integer
                If Integer.TryParse(sPage.Trim, iPage) AndAlso (bAllowDishonored OrElse [Enum].IsDefined(GetType(GUARD_PAGES), iPage)) Then
                    lst.Add(CType(iPage, GUARD_PAGES))
                End If
            Next
            Return lst
        End Function

        ' The page's name as the client shows it, e.g. GUARD_PAGE_MUSTER_SITES -> "Muster Sites".
        Public Function GetClientFormName(page As GUARD_PAGES) As String
            Dim sName As String = page.ToString.Replace("GUARD_PAGE_", "").Replace("_", " ").ToLowerInvariant
            Return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(sName)
        End Function

        ' The client's activity columns (GetBadgeActivityDataTable): caption per column; the key columns it never shows.
        Public g_dicClientActivityColumnMappings As New Dictionary(Of String, String) From {
            {"access_granted", "Access Granted"}, {"name", "Name"}, {"company_name", "Company"}, {"employee_no", "Employee No"},
            {"badge_no", "Badge No"}, {"timestamp", "Time"}, {"zone_name", "Zone"}, {"zone_start", "Start Zone"}, {"door_name", "Door"},
            {"reader_name", "Reader"}, {"user_name", "User Name"}, {"notes", "Notes"}, {"auto_exit", "Auto Exit"}}
        Public g_lstClientActivityColumnHiddenNames As New List(Of String) From {"id", "RowNum", "entry_granted", "reader_id", "user_id", "updated_at"}
    End Module

End Namespace
