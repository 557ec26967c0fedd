' Copies OnGuard reference data, such as companies, badge types, areas, panels, readers, access
' levels and time zones, into local temporary tables. Each source table is read through OpenAccess
' or through a WMI query, depending on m_bUseOpenAccess, and its rows are buffered in memory
' before anything is written. Panels are written and committed in a transaction of their own
' before readers are read. All other tables are written afterwards inside one second transaction.
' For each table the keys written are collected and passed to a removal helper so that rows not
' seen in this run are deleted, and a failure rolls back whichever transaction is open.
Imports System.Data.Common
Imports System.Management
Imports Newtonsoft.Json
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.Logging

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager


#Region "OnGuard To Temporary DB Sync Methods"

#Region "SYNC OnGuard to Temporary DB Sync Methods"

    ''' <summary>
    ''' Returns True only when every step succeeds, and otherwise leaves the message in sErr.
    ''' Reading happens before writing, so a read failure leaves the temp tables as they were,
    ''' except Lnl_Panel, which is committed partway through. The lstName argument is not read by
    ''' the body.
    ''' </summary>
    Private Function SyncOnGuardTempTables(ByVal lstName As modDataManagerEnums.LISTS, ByRef conn As DbConnection, ByRef sErr As String) As Boolean
        ' Only one transaction is open at a time. The panel transaction is finished and set to
        ' Nothing before the second one begins, so Finally settles whichever of the two is still
        ' open when control leaves the Try.
        Dim nTran As DbTransaction = Nothing
        ' Starts True and is only ever lowered. If it becomes False, for example through a failed
        ' panel upsert, it stays False, so the second transaction is rolled back in Finally and
        ' the method returns False even if every later step succeeds.
        Dim bStatus As Boolean = True
        Try
            ' Holds the rows of the table currently being read and is reassigned in every section.
            ' GetOpenAccessData fills it through its argument, and the WMI path fills it with the
            ' list from GetWmiRows.
            Dim searchers As Object = Nothing
            Dim searcher As Object = Nothing
            ' Progress counter shared by all sections, reset before each loop and used only for
            ' log lines.
            Dim t As Integer = 0
            'Perform Loaded Queries
            Dim qListCompany As New List(Of Object) 'store our data table information here
            Dim qListBadgeType As New List(Of Object) 'store our data table information here
            Dim qListBadgeStatus As New List(Of Object)
            Dim qListArea As New List(Of Object)
            Dim qListPanel As New List(Of Object)
            Dim qListReader As New List(Of Object)
            Dim qListReaderExitsArea As New List(Of Object)
            Dim qListReaderEntersArea As New List(Of Object)
            Dim qListAccessLevel As New List(Of Object)
            Dim qListAccessLevelReaderAssignment As New List(Of Object)
            Dim qListTimezones As New List(Of Object)
            Dim qListTimezoneInterval As New List(Of Object)
            Dim qListWatchList As New List(Of Object)

            ' Keys written in the current write step, cleared before each table. When it stays
            ' empty no removal runs, so a source table that returns no rows leaves its existing
            ' temp rows untouched instead of emptying them.
            Dim lstIDs As New List(Of Object)
            Dim sSQLQuery As String = ""
            Dim scope As ManagementScope = Nothing
            ' Receives the panel filter built in the reader step and is reused by the OpenAccess
            ' reader-assignment query, so it must survive from that step to that one.
            Dim whereBadgeStatus As String = ""
            Dim whereReader As String

            'START THE ONGUARD DB TO TEMP TABLE SYNC
            'COMPANY
            If m_sCompanyMapping <> "" AndAlso m_sCompanyReference <> "" Then
                ' Companies are read only when both settings are non-empty. The OpenAccess class
                ' name comes from m_sCompanyReference, while the WMI query and the log lines use
                ' m_sCompanyMapping.
                t = 0
                If Me.m_bUseOpenAccess Then
                    GetOpenAccessData("Lnl_" & m_sCompanyReference, True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
                Else
                    sSQLQuery = "SELECT * FROM Lnl_" & m_sCompanyMapping & "  WHERE NAME IS NOT NULL"

                    RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                    ' For companies and watch lists a missing WMI scope ends the sync here with
                    ' False, before any transaction has started. sErr then holds the text
                    ' TestScopeConnect produced.
                    scope = TestScopeConnect(sErr)
                    If scope Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                        Return False
                    End If

                    ' Create a ManagementObjectSearcher object
                    searchers = GetWmiRows(scope, sSQLQuery)


                End If

                ' Rows are copied into this table's own buffer because searchers is overwritten by
                ' the next section. The write phase reads only the buffers.
                For Each searcher In searchers
                    t += 1
                    qListCompany.Add(searcher)
                    ' Logs the first row and then every LOG_PRINT_PAGE_COUNT-th row: with a count
                    ' of 100 that is rows 1, 101, 201 and so on. The line after the loop logs the
                    ' final total. With a count of 1, t Mod 1 is always 0, so only the total
                    ' appears.
                    If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_ " & m_sCompanyMapping & " " & t, LOG_TYPE.VERBOSE)
                Next
                RaiseLoggedEvent("Lnl_ " & m_sCompanyMapping & " " & t, LOG_TYPE.VERBOSE)
            End If

            'WATCHLIST
            If m_sWatchListTable <> "" Then
                ' Watch lists are read only when a table name is configured, and otherwise their
                ' buffer stays empty and the write step below does nothing.
                t = 0
                If Me.m_bUseOpenAccess Then
                    GetOpenAccessData("Lnl_" & m_sWatchListTable, True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
                Else
                    sSQLQuery = "SELECT * FROM Lnl_" & m_sWatchListTable


                    RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                    scope = TestScopeConnect(sErr)
                    If scope Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                        Return False
                    End If

                    ' Create a ManagementObjectSearcher object
                    searchers = GetWmiRows(scope, sSQLQuery)
                End If

                t = 0
                For Each searcher In searchers
                    t += 1
                    qListWatchList.Add(searcher)
                    If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_ " & m_sWatchListTable & " " & t, LOG_TYPE.VERBOSE)
                Next
                RaiseLoggedEvent("Lnl_ " & m_sWatchListTable & " " & t, LOG_TYPE.VERBOSE)
            End If

            'BADGE TYPE
            t = 0
            ' Badge types, badge statuses and areas are read on every run, with no filter on
            ' either path.
            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("lnl_badgetype", True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_BadgeType"

                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListBadgeType.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_BadgeType " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_BadgeType " & t, LOG_TYPE.VERBOSE)

            'BADGE STATUS
            t = 0
            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_BadgeStatus", True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_BadgeStatus"

                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                t += 1
                qListBadgeStatus.Add(searcher)
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_BadgeStatus " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_BadgeStatus " & t, LOG_TYPE.VERBOSE)

            'WE NEED TO DETERMINE THE REQUIRED AREAS
            t = 0
            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_Area", True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_Area"

                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)

            End If
            t = 0
            For Each searcher In searchers
                qListArea.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_Area " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_Area " & t, LOG_TYPE.VERBOSE)

            Dim areaList As New List(Of BaseData)

            'WE NEED TO DETERMINE THE REQUIRED READERS AND PANELS
            t = 0
            ' The panel filter is built on every run. An empty result means no WHERE clause is
            ' added and all panels are read.
            Dim segmentString As String = BuildSegmentIDList(True, False, False)

            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_Panel", True, searchers, 1, m_iPageSize, "", -1, segmentString, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_Panel"

                ' The text from BuildSegmentIDList is placed after WHERE unchanged, so it must
                ' already be a complete condition. OpenAccess receives the same text as its filter
                ' argument.
                If String.IsNullOrEmpty(segmentString) = False Then sSQLQuery += " WHERE " + segmentString
                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListPanel.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_Panel " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_Panel " & t, LOG_TYPE.VERBOSE)

            ' Panels get their own transaction, committed right away, so that they are stored
            ' before the reader step builds its filter with BuildPanelIDList.
            nTran = conn.BeginTransaction
            t = 0
            ' The removal below runs whether or not the upsert succeeded. The Commit or Rollback
            ' that follows decides whether either change takes effect.
            bStatus = TempTablePanelUpsert(qListPanel, lstIDs, conn, nTran, sErr)
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer = TempTableRemoveHelper("Lnl_Panel", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_Panel " & rCnt, LOG_TYPE.VERBOSE)
            End If

            ' A rollback here does not stop the method. It continues reading, and the lowered
            ' bStatus later rolls back the second transaction as well.
            If Not nTran Is Nothing Then
                If bStatus = True Then
                    nTran.Commit()
                Else
                    nTran.Rollback()
                End If
                nTran.Dispose()
                nTran = Nothing
            End If

            'READER
            t = 0
            whereReader = ""
            ' Readers are limited to the stored panels only when m_bReaderSegment is set.
            ' Otherwise whereBadgeStatus stays empty, which also leaves the OpenAccess
            ' reader-assignment query unfiltered.
            If m_bReaderSegment Then
                whereBadgeStatus = BuildPanelIDList(True)
                If String.IsNullOrEmpty(whereBadgeStatus) = False Then whereReader += whereBadgeStatus
            End If

            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_Reader", True, searchers, 1, m_iPageSize, "", -1, whereReader, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_Reader"
                If whereReader <> "" Then sSQLQuery += " WHERE " + whereReader
                RaiseLoggedEvent("Management Query: " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListReader.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_Reader " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_Reader " & t, LOG_TYPE.VERBOSE)

            'READERS_EXITS_AREA
            t = 0
            ' Reader-area links are read unfiltered. whereReader is emptied so that the reader
            ' filter does not carry over into this query.
            whereReader = ""

            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_ReaderExitsArea", True, searchers, 1, m_iPageSize, "", -1, whereReader, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_ReaderExitsArea"

                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListReaderExitsArea.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_ReaderExitsArea " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_ReaderExitsArea " & t, LOG_TYPE.VERBOSE)

            'READERS_ENTERS_AREA
            whereReader = ""

            t = 0

            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_ReaderEntersArea", True, searchers, 1, m_iPageSize, "", -1, whereReader, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_ReaderEntersArea"


                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListReaderEntersArea.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_ReaderEntersArea " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_ReaderEntersArea " & t, LOG_TYPE.VERBOSE)

            'ACCESS_LEVEL
            t = 0
            ' Both strings are cleared so that the panel filter built earlier cannot leak into the
            ' access-level query when m_bAccessLevelSegment is off.
            segmentString = ""
            whereReader = ""
            If m_bAccessLevelSegment Then
                segmentString = BuildSegmentIDList(True, False, True)
                If String.IsNullOrEmpty(segmentString) = False Then
                    whereReader += " WHERE " & segmentString
                End If
            End If
            ' OpenAccess takes the bare condition in segmentString. The WMI path uses whereReader,
            ' which already starts with " WHERE ", so it is appended as is.
            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_AccessLevel", True, searchers, 1, m_iPageSize, "", -1, segmentString, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_AccessLevel"
                If whereReader <> "" Then sSQLQuery += whereReader

                RaiseLoggedEvent("Management Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If
            t = 0
            For Each searcher In searchers
                qListAccessLevel.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_AccessLevel " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_AccessLevel " & t, LOG_TYPE.VERBOSE)

            'ACCESS_LEVEL_READER_ASSIGNMENT
            t = 0
            whereReader = ""
            If Me.m_bUseOpenAccess Then
                ' Only the OpenAccess path applies the panel filter to reader assignments. The WMI
                ' query below always reads every row.
                If String.IsNullOrEmpty(whereBadgeStatus) = False Then whereReader += whereBadgeStatus

                GetOpenAccessData("Lnl_AccessLevelReaderAssignment", True, searchers, 1, m_iPageSize, "", -1, whereReader, "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_AccessLevelReaderAssignment"

                RaiseLoggedEvent("DB Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If

            t = 0
            For Each searcher In searchers
                qListAccessLevelReaderAssignment.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_AccessLevelReaderAssignment " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_AccessLevelReaderAssignment " & t, LOG_TYPE.VERBOSE)

            'TIMEZONES
            t = 0

            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_Timezone", True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_Timezone"

                RaiseLoggedEvent("DB Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If

            t = 0
            For Each searcher In searchers
                qListTimezones.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_Timezone " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_Timezone " & t, LOG_TYPE.VERBOSE)

            'TIMEZONES_INTERVAL
            t = 0
            If Me.m_bUseOpenAccess Then
                GetOpenAccessData("Lnl_TimezoneInterval", True, searchers, 1, m_iPageSize, "", -1, "", "1.0")
            Else
                sSQLQuery = "SELECT * FROM Lnl_TimezoneInterval"

                RaiseLoggedEvent("DB Query:  " & sSQLQuery, LOG_TYPE.VERBOSE) 'log our SQL.
                scope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                End If

                ' Create a ManagementObjectSearcher object
                searchers = GetWmiRows(scope, sSQLQuery)
            End If

            t = 0
            For Each searcher In searchers
                qListTimezoneInterval.Add(searcher)
                t += 1
                If t Mod Me.LOG_PRINT_PAGE_COUNT = 1 Then RaiseLoggedEvent("Lnl_TimezoneInterval " & t, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("Lnl_TimezoneInterval " & t, LOG_TYPE.VERBOSE)


            Dim scols As List(Of String)
            Dim svalues As List(Of Object)
            'NOW WE HAVE ALL THE TEMP TABLES FILLED,WE NEED TO UPDATE THEM TOO
            'READ COMPANY TABLE AND POPULATE LOCATION GLOBALLY
            'SET OUR SEGMENT LIST
            nTran = conn.BeginTransaction
            t = 0
            ' From here every write shares one transaction. A failing helper sets bStatus False
            ' and returns at once, and Finally then rolls back every table already written in this
            ' pass.
            lstIDs.Clear()

            For Each lnlCompany As Object In qListCompany
                scols = New List(Of String)
                svalues = New List(Of Object)

                scols.Add("NAME")
                ' Only the company name goes through NullToString, so a null name is stored as an
                ' empty string. The other tables pass NAME unchanged.
                svalues.Add(NullToString(lnlCompany("NAME"), ""))

                scols.Add("ID")
                svalues.Add(lnlCompany("ID"))
                ' The target table Lnl_Companies is fixed, whatever m_sCompanyMapping names on the
                ' source side. Rows are matched on ID.
                If TempTableInsertOrUpdateHelper(lnlCompany("ID"), "ID", scols, svalues, "Lnl_Companies", 0, conn, nTran, sErr, False, -1) = False Then
                    bStatus = False
                    Return False
                End If
                lstIDs.Add(lnlCompany("ID"))
                t += 1

                ' Database progress uses a fixed step of 50, logging rows 1, 51, 101 and so on
                ' against the buffered total, for example 51/120.
                If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of Lnl_Companies " & t & "/" & qListCompany.Count, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("DB Insert of Lnl_Companies " & t & "/" & qListCompany.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_Companies", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_Companies " & rCnt, LOG_TYPE.VERBOSE)
            End If

            'WATCHLIST LISTS
            t = 0
            lstIDs.Clear()
            For Each lnlWATCH_LISTS As Object In qListWatchList
                scols = New List(Of String)
                svalues = New List(Of Object)

                scols.Add("NAME")
                svalues.Add(lnlWATCH_LISTS("NAME"))

                scols.Add("ID")
                svalues.Add(lnlWATCH_LISTS("ID"))

                ' The target table Lnl_WATCH_LISTS is fixed, whatever m_sWatchListTable names on
                ' the source side.
                If TempTableInsertOrUpdateHelper(lnlWATCH_LISTS("ID"), "ID", scols, svalues, "Lnl_WATCH_LISTS", 0, conn, nTran, sErr, False, -1) = False Then
                    bStatus = False
                    Return False
                End If
                lstIDs.Add(lnlWATCH_LISTS("ID"))
                t += 1
                If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of Lnl_WATCH_LISTS " & t & "/" & qListWatchList.Count, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("DB Insert of Lnl_WATCH_LISTS " & t & "/" & qListWatchList.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_WATCH_LISTS", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_WATCH_LISTS " & rCnt, LOG_TYPE.VERBOSE)
            End If


            'READ BADGE TYPE TABLE AND POPULATE BadgeType GLOBALLY
            t = 0
            lstIDs.Clear()
            For Each lnlBadgeType As Object In qListBadgeType
                scols = New List(Of String)
                svalues = New List(Of Object)

                scols.Add("NAME")
                svalues.Add(lnlBadgeType("NAME"))

                scols.Add("ID")
                svalues.Add(lnlBadgeType("ID"))

                scols.Add("BadgeTypeClass")
                ' Badge types are the only rows here that carry a third column, BadgeTypeClass,
                ' besides NAME and ID.
                svalues.Add(lnlBadgeType("BadgeTypeClass"))

                If TempTableInsertOrUpdateHelper(lnlBadgeType("ID"), "ID", scols, svalues, "Lnl_BadgeType", 0, conn, nTran, sErr, False, -1) = False Then
                    bStatus = False
                    Return False
                End If
                lstIDs.Add(lnlBadgeType("ID"))
                t += 1
                If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of Lnl_BadgeType " & t & "/" & qListBadgeType.Count, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("DB Insert of Lnl_BadgeType " & t & "/" & qListBadgeType.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_BadgeType", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_BadgeType " & rCnt, LOG_TYPE.VERBOSE)
            End If

            t = 0
            lstIDs.Clear()
            For Each lnlBadgeStatus As Object In qListBadgeStatus
                scols = New List(Of String)
                svalues = New List(Of Object)

                scols.Add("NAME")
                svalues.Add(lnlBadgeStatus("NAME"))

                scols.Add("ID")
                svalues.Add(lnlBadgeStatus("ID"))

                ' Badge statuses are first looked up by ID to get the temp table's own
                ' INTERNAL_ID, with -1 passed as the default value. A result of -1 sends the row
                ' to the insert-or-update helper instead.
                Dim i As Integer = Me.g_dbConn.GetFieldFromDB("Lnl_BadgeStatus", " ID=" & lnlBadgeStatus("ID"), "", "INTERNAL_ID", -1, conn, nTran)

                If i <> -1 Then
                    ' Any result of zero or more from UpdateRecord counts as success, and a
                    ' negative one aborts the whole pass. The update targets the row by
                    ' internal_id, not by ID.
                    If Me.g_dbConn.UpdateRecord(scols, svalues, "Lnl_BadgeStatus", "", " WHERE internal_id=" & CStr(i), -1, conn, nTran, sErr, False) >= 0 Then ' authorization found
                    Else
                        bStatus = False
                        Return False
                    End If
                Else

                    If TempTableInsertOrUpdateHelper(lnlBadgeStatus("ID"), "ID", scols, svalues, "Lnl_BadgeStatus", 0, conn, nTran, sErr, False, -1) = False Then
                        bStatus = False
                        Return False
                    End If
                End If

                ' The ID is collected on both branches, so an updated status is kept by the
                ' removal just as an inserted one is.
                lstIDs.Add(lnlBadgeStatus("ID"))
                t += 1
                If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert/Update of Lnl_BadgeStatus " & t & "/" & qListBadgeStatus.Count, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("DB Insert/Update of Lnl_BadgeStatus " & t & "/" & qListBadgeStatus.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_BadgeStatus", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_BadgeStatus " & rCnt, LOG_TYPE.VERBOSE)
            End If

            'READ AREA TABLE AND POPULATE areas GLOBALLY
            t = 0
            lstIDs.Clear()
            For Each lnlArea As Object In qListArea

                scols = New List(Of String)
                svalues = New List(Of Object)

                scols.Add("NAME")
                svalues.Add(lnlArea("NAME"))

                scols.Add("ID")
                svalues.Add(lnlArea("ID"))

                scols.Add("AREATYPE")
                svalues.Add(lnlArea("AREATYPE"))

                If TempTableInsertOrUpdateHelper(lnlArea("ID"), "ID", scols, svalues, "Lnl_Area", 0, conn, nTran, sErr, False, -1) = False Then
                    bStatus = False
                    Return False
                End If
                lstIDs.Add(lnlArea("ID"))
                t += 1
                If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of lnl_Area " & t & "/" & qListArea.Count, LOG_TYPE.VERBOSE)
            Next
            RaiseLoggedEvent("DB Insert of lnl_Area " & t & "/" & qListArea.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("lnl_Area", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From lnl_Area " & rCnt, LOG_TYPE.VERBOSE)
            End If

            t = 0
            lstIDs.Clear()
            ' The removal below compares lstIDs with the PANELREADERKEY column, so the keys
            ' TempTableReaderUpsert collects must be values of that column, not plain reader IDs.
            If TempTableReaderUpsert(qListReader, lstIDs, conn, nTran, sErr) = False Then
                bStatus = False
                Return False
            End If
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_Reader", "PANELREADERKEY", lstIDs, 0, conn, nTran, sErr, False, True)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_Reader " & rCnt, LOG_TYPE.VERBOSE)
            End If

            'LINK READERS TO EXITS AREA ID
            t = 0
            lstIDs.Clear()
            For Each lnllReaderExitsArea As Object In qListReaderExitsArea
                ' Links whose READER or AREA is null or empty are skipped and add no key. When
                ' other links were written, the removal below deletes any existing temp row for a
                ' skipped reader.
                If lnllReaderExitsArea("READER") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(lnllReaderExitsArea("READER")) AndAlso
                   lnllReaderExitsArea("AREA") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(lnllReaderExitsArea("AREA")) Then
                    ' Reduces the reader reference to panel and reader numbers. For example,
                    ' Lnl_Reader.PanelID=1,ReaderID=2 becomes Lnl_Reader.PanelID=1:ReaderID=2,
                    ' then PanelID=1:ReaderID=2, then =1:ReaderID=2, then =1:=2, and finally 1:2.
                    Dim sReaderId As String = lnllReaderExitsArea("READER").ToString().Replace(",", ":").Replace("Lnl_Reader.", "").Replace("PanelID", "").Replace("""", "").Replace("ReaderID", "").Replace("=", "")

                    scols = New List(Of String)
                    svalues = New List(Of Object)

                    scols.Add("READER")
                    svalues.Add(sReaderId)

                    scols.Add("AREA")
                    ' Each comma becomes " AND ", and the Lnl_Area. prefix, every "ID", every "="
                    ' and every quote are removed. For example, Lnl_Area.ID=5 becomes ID=5, then
                    ' =5, then 5.
                    svalues.Add(lnllReaderExitsArea("AREA").ToString().Replace(",", " AND ").Replace("Lnl_Area.", "").Replace("ID", "").Replace("=", "").Replace("""", ""))

                    ' Rows are matched on the cleaned reader string in the READER column, and the
                    ' removal below compares the same strings, so the cleaning must produce the
                    ' same text on every run.
                    If TempTableInsertOrUpdateHelper(sReaderId, "READER", scols, svalues, "Lnl_ReaderExitsArea", 0, conn, nTran, sErr, False, -1) = False Then
                        bStatus = False
                        Return False
                    End If
                    lstIDs.Add(sReaderId)
                    t += 1
                    If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of Lnl_ReaderExitsArea " & t & "/" & qListReaderExitsArea.Count, LOG_TYPE.VERBOSE)
                End If
            Next
            RaiseLoggedEvent("DB Insert of Lnl_ReaderExitsArea " & t & "/" & qListReaderExitsArea.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_ReaderExitsArea", "READER", lstIDs, 0, conn, nTran, sErr, False, True)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_ReaderExitsArea " & rCnt, LOG_TYPE.VERBOSE)
            End If

            t = 0
            lstIDs.Clear()
            For Each lnllReaderEntersArea As Object In qListReaderEntersArea
                If lnllReaderEntersArea("READER") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(lnllReaderEntersArea("READER")) AndAlso
                   lnllReaderEntersArea("AREA") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(lnllReaderEntersArea("AREA")) Then
                    scols = New List(Of String)
                    svalues = New List(Of Object)
                    ' Uses the same cleaning as the exits-area step, and the two must stay
                    ' identical for the READER keys to line up across both tables.
                    Dim sReaderId As String = lnllReaderEntersArea("READER").ToString().Replace(",", ":").Replace("Lnl_Reader.", "").Replace("PanelID", "").Replace("""", "").Replace("ReaderID", "").Replace("=", "")

                    scols.Add("READER")
                    svalues.Add(sReaderId)

                    scols.Add("AREA")
                    svalues.Add(lnllReaderEntersArea("AREA").ToString().Replace(",", " AND ").Replace("Lnl_Area.", "").Replace("ID", "").Replace("=", "").Replace("""", ""))

                    If TempTableInsertOrUpdateHelper(sReaderId, "READER", scols, svalues, "Lnl_ReaderEntersArea", 0, conn, nTran, sErr, False, -1) = False Then
                        bStatus = False
                        Return False
                    End If
                    lstIDs.Add(sReaderId)
                    t += 1
                    If t Mod 50 = 1 Then RaiseLoggedEvent("DB Insert of Lnl_ReaderEntersArea " & t & "/" & qListReaderEntersArea.Count, LOG_TYPE.VERBOSE)
                End If
            Next
            RaiseLoggedEvent("DB Insert of Lnl_ReaderEntersArea " & t & "/" & qListReaderEntersArea.Count, LOG_TYPE.VERBOSE)
            If lstIDs.Count > 0 Then 'Delete anything that has not been updated.
                Dim rCnt As Integer
                rCnt = TempTableRemoveHelper("Lnl_ReaderEntersArea", "READER", lstIDs, 0, conn, nTran, sErr, False, True)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_ReaderEntersArea " & rCnt, LOG_TYPE.VERBOSE)
            End If


            'Get a list of our approved area numbers (unless we dont limit areas)
            t = 0
            lstIDs.Clear()
            ' The access-level helper fills lstIDs with IDs, and the removal matches them against
            ' the ID column.
            If TempTableAccessLevelUpsert(qListAccessLevel, lstIDs, conn, nTran, sErr) = False Then
                bStatus = False
                Return False
            End If
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer = TempTableRemoveHelper("Lnl_AccessLevel", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_AccessLevel " & rCnt, LOG_TYPE.VERBOSE)
            End If

            t = 0
            lstIDs.Clear()
            ' The removal for reader assignments matches lstIDs against TEMPKEY, so the helper
            ' must collect that column's values.
            If TempTableAccessLevelReaderAssignmentUpsert(qListAccessLevelReaderAssignment, lstIDs, conn, nTran, sErr) = False Then
                bStatus = False
                Return False
            End If
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer = TempTableRemoveHelper("Lnl_AccessLevelReaderAssignment", "TEMPKEY", lstIDs, 0, conn, nTran, sErr, False, True)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_AccessLevelReaderAssignment " & rCnt, LOG_TYPE.VERBOSE)
            End If

            t = 0
            lstIDs.Clear()

            If TempTableTimezonesUpsert(qListTimezones, lstIDs, conn, nTran, sErr) = False Then
                bStatus = False
                Return False
            End If
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer = TempTableRemoveHelper("Lnl_Timezone", "ID", lstIDs, 0, conn, nTran, sErr, False, False)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_Timezone " & rCnt, LOG_TYPE.VERBOSE)
            End If


            t = 0
            lstIDs.Clear()
            ' Time zones and their intervals are both removed by ID, but the two calls pass
            ' different final flags to TempTableRemoveHelper.
            If TempTableTimezoneIntervalUpsert(qListTimezoneInterval, lstIDs, conn, nTran, sErr) = False Then
                bStatus = False
                Return False
            End If
            If lstIDs.Count > 0 Then
                'Delete anything that has not been updated.
                Dim rCnt As Integer = TempTableRemoveHelper("Lnl_TimezoneInterval", "ID", lstIDs, 0, conn, nTran, sErr, False, True)
                If rCnt > 0 Then RaiseLoggedEvent("DB Deleted From Lnl_TimezoneInterval " & rCnt, LOG_TYPE.VERBOSE)
            End If

            RaiseLoggedEvent("Done with Synchronizing OnGuard Temporary Tables", LOG_TYPE.VERBOSE)

        Catch ex As Exception
            ' An exception in either phase lands here. GetExceptionText builds the text that is
            ' logged and returned through sErr.
            bStatus = False

            sErr = GetExceptionText(ex, 25)
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        Finally
            ' Runs after the normal end, after every early Return False and after an exception. It
            ' commits the open transaction only while bStatus is still True and rolls it back
            ' otherwise.
            If Not nTran Is Nothing Then
                If bStatus = True Then
                    nTran.Commit()
                Else
                    nTran.Rollback()
                End If
                nTran.Dispose()
                nTran = Nothing
            End If
        End Try

        ' An early Return False inside the Try still passes through Finally first, so the
        ' transaction is rolled back before the caller sees the result.
        Return bStatus
    End Function

    ''' <summary>
    ''' Runs a WQL query on the given scope and copies each result object into a plain list, which
    ''' the caller iterates after the searcher and its collection have been disposed. A query with
    ''' no matches returns an empty list.
    ''' </summary>
    Private Function GetWmiRows(ByVal scope As ManagementScope, ByVal sSQLQuery As String) As List(Of Object)
        Dim lstRows As New List(Of Object)
        ' Errors from the query or the scope are not caught here. Within this file they reach the
        ' Catch of SyncOnGuardTempTables, which logs them and rolls back any open transaction.
        Using oSearcher As New ManagementObjectSearcher(scope, New ObjectQuery(sSQLQuery))
            Using oRows As ManagementObjectCollection = oSearcher.Get()
                ' Each row is stored as Object, so the write loops read its columns by name
                ' through late binding, the same way they read rows that came from OpenAccess.
                For Each oRow As ManagementBaseObject In oRows
                    lstRows.Add(oRow)
                Next
            End Using
        End Using
        Return lstRows
    End Function

#End Region

#End Region
End Class
