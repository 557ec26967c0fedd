' Reads WIN-PAK card holders and cards through a COM helper and passes them on as users and
' badges. SetSettings fills the login fields, GetStatus logs in with them, and UpdateTables calls
' GetStatus before any fetch. Users are raised first, then the "users" mapping turns holder IDs
' into user IDs for the badges, then records missing from this run are raised as removed.
' UpdateOccupancy is separate and runs the full startup import chosen in the settings.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

' WIN-PAK through its COM helper (NCIHelperLib): the operator's login, accounts and sub-accounts, and the card holders
' and cards of the synced sub-accounts.
Public Class WINPAKDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' ProgID handed to CreateObject, so the COM class must be registered on the machine.
    ''' </summary>
    Const NCI_HELPER_PROGID As String = "NCIHelper.NCIHelper"

    Dim m_sUserName As String = ""
    Dim m_sPassword As String = ""
    Dim m_sDirectory As String = ""
    ''' <summary>
    ''' Comma-separated sub-account IDs; each entry must convert with CInt, or UpdateTables throws.
    ''' </summary>
    Dim m_sSubAccountIDs As String = ""
    Dim m_bDebugLog As Boolean = False
    ''' <summary>
    ''' Created on first use by GetWinPakCom and then reused for later calls.
    ''' </summary>
    Dim m_oWinPakCom As NCIHelperLib.INCIHelper = Nothing

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.WINPAK
    End Function

    ''' <summary>
    ''' A key missing from ht leaves that field as it was, so a partial table keeps earlier values.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        If ht.ContainsKey("username") Then m_sUserName = CStr(ht("username"))
        If ht.ContainsKey("password") Then m_sPassword = CStr(ht("password"))
        If ht.ContainsKey("directory") Then m_sDirectory = CStr(ht("directory"))
        If ht.ContainsKey("sSubAccountIDs") Then m_sSubAccountIDs = CStr(ht("sSubAccountIDs"))
        If ht.ContainsKey("enable_debug") Then m_bDebugLog = CBool(ht("enable_debug"))
    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmWINPAKDataManager
        Dim res As DialogResult = frm.ShowWinPakSetup(m_htSettings, g_dbConn)
        ' Settings are reapplied only when the dialog returns OK.
        If res = DialogResult.OK Then SetSettings(m_htSettings, g_dbConn)
        Return res
    End Function

    Public Function GetWinPakCom() As NCIHelperLib.INCIHelper
        If m_oWinPakCom Is Nothing Then m_oWinPakCom = CType(CreateObject(NCI_HELPER_PROGID), NCIHelperLib.INCIHelper)
        Return m_oWinPakCom
    End Function

    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Try
            ' A False login sets the refusal message; an exception, such as a failed COM creation,
            ' sets its own message instead.
            If GetWinPakCom().Login(m_sUserName, m_sPassword, m_sDirectory) Then Return True
            sErr = "WIN-PAK refused the login of " & m_sUserName
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Return False
    End Function

    ' Card holders and cards of each synced sub-account.
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErr As String = ""
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("WIN-PAK: " & sErr, LOG_TYPE.CRITICAL)
            Return False
        End If
        Dim lstUsers As New List(Of BaseData), lstBadges As New List(Of BaseData)
        Dim lstCards As New List(Of NCIHelperLib.ICard)
        ' Empty entries are dropped, so "3,,7" gives 3 and 7; an empty setting loads no holders.
        For Each sID In m_sSubAccountIDs.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim holders As Object = Nothing
            GetWinPakCom().GetCardHoldersBySubAccountID(CInt(sID), holders)
            ' A missing holder list stops the run before anything is raised, so no partial lists
            ' are sent.
            If holders Is Nothing Then
                RaiseLoggedEvent("WIN-PAK: cannot load the card holders of sub-account " & sID, LOG_TYPE.CRITICAL)
                Return False
            End If
            For Each h As NCIHelperLib.ICardHolder In holders
                ' Every holder is sent as active, and its external_id is the prefix plus holder
                ' ID, the same key that later resolves each card's owner.
                lstUsers.Add(New UserData With {.external_id = GetExternalIDPrefix() & h.CardHolderID, .first_name = h.FirstName, .last_name = h.LastName, .active = True})
                Dim cards As Object = Nothing
                GetWinPakCom().GetCardsByCardHolderID(h.CardHolderID, cards)
                ' A holder with no cards still counts as a user.
                If cards IsNot Nothing Then lstCards.AddRange(CType(cards, IEnumerable).Cast(Of NCIHelperLib.ICard)())
            Next
        Next
        If m_bDebugLog Then RaiseLoggedEvent("WIN-PAK: " & lstUsers.Count & " card holders, " & lstCards.Count & " cards", LOG_TYPE.DEBUG)
        RaiseUsersUpdated(lstUsers)
        ' Maps external IDs to user IDs, and a card whose holder has no entry here gets no badge.
        Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users")
        For Each c In lstCards
            Dim sUser As String = GetExternalIDPrefix() & c.CardHolderID
            ' Status 1 leaves invalid empty, and any other status, for example 2, gives "Invalid".
            If htUsers.ContainsKey(sUser) Then lstBadges.Add(New BadgeData With {.user_id = CInt(htUsers(sUser)), .badge_no = c.CardNumber, .external_id = GetExternalIDPrefix() & c.CardNumber, .invalid = If(c.CardStatus = 1, "", "Invalid")})
        Next
        RaiseBadgesUpdated(lstBadges)
        ' Removal is judged against this run's lists, and an empty result raises nothing.
        Dim lstRemoved As List(Of BaseData) = GetDeletedRecords("users", lstUsers)
        If lstRemoved.Count > 0 Then RaiseUsersRemoved(lstRemoved)
        lstRemoved = GetDeletedRecords("badges", lstBadges)
        If lstRemoved.Count > 0 Then RaiseBadgesRemoved(lstRemoved)
        Return True
    End Function

    ' Occupancy comes from the startup import chosen in the form.
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        ' -1 is used when occupancy_sync_import is missing or null.
        Dim prm = {g_dbConn.NewDbParameter("id", DbType.Int32, NullToInteger(m_htSettings("occupancy_sync_import"), -1))}
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, connection_type, connection_string FROM startup_import_databases WHERE id=@id AND deleted_at IS NULL", prm, Nothing, Nothing, "")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            RaiseLoggedEvent("WIN-PAK: no occupancy import chosen", LOG_TYPE.WARNING)
            Return False
        End If
        Dim imp As New Ralvaria.DatabaseSync.cStartupImportData(CStr(dt.Rows(0)("connection_type")), CStr(dt.Rows(0)("connection_string")), g_dbConn)
        ' The import's log and record events go out through this manager's own events.
        AddHandler imp.LoggedEvent, AddressOf RaiseLoggedEvent
        AddHandler imp.RecordsAddedOrUpdated, AddressOf RaiseRecordsAddedOrUpdated
        ' Table mappings of the chosen import, in table_order.
        imp.DataRowMappings = g_dbConn.GetDataTableBySQL("SELECT * FROM startup_import_tables WHERE startup_import_id=@id ORDER BY table_order ASC", {g_dbConn.NewDbParameter("id", DbType.Int32, dt.Rows(0)("id"))}, Nothing, Nothing, "").Rows
        imp.Enabled = True
        ' The import's result is the method's result.
        Return imp.RunFullImport()
    End Function

End Class
