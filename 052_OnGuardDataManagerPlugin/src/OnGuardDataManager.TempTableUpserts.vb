' Copies lists of late-bound source records into tables named Lnl_Panel, Lnl_Reader, Lnl_Timezone,
' Lnl_TimezoneInterval, Lnl_AccessLevel and Lnl_AccessLevelReaderAssignment, one row per record. A
' row is updated when its key already exists and inserted when it does not. Each upsert method
' first clears the caller's key list. It then maps each record's fields into parallel column-name
' and value lists, derives a key, and hands both to TempTableInsertOrUpdateHelper along with the
' caller's connection and transaction. The helper checks for the key with a SELECT and then
' updates or inserts through g_dbConn. Keys of written rows are collected in lstKeys, and the
' first failure stops the batch and returns False.
Imports System.Data.Common
Imports Ralvaria.Utilities
Imports DataManagerBase
Imports Ralvaria.Forms

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Upserts each panel record into Lnl_Panel keyed on its ID. With an empty list the loop is
    ''' skipped, the closing log reads "0/0" and True is returned. If the helper fails, False is
    ''' returned at once. lstKeys then holds only the IDs written before the failing item, and sErr
    ''' holds whatever the helper set.
    ''' </summary>
    Private Function TempTablePanelUpsert(ByVal lstLnl_Panel As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        ' lstKeys is ByRef, so it is emptied first. After success it matches the input one to one
        ' and in order, so an ID that appears twice in the input is listed twice.
        lstKeys.Clear()

        ' lnlItem is an untyped Object, so lookups such as lnlItem("NAME") are late-bound
        ' default-member calls resolved at run time.
        For Each lnlItem In lstLnl_Panel
            lsFields = New List(Of String)
            loData = New List(Of Object)

            ' lsFields and loData are parallel lists: the column name at each index pairs with the
            ' value at the same index, so additions must stay in step.
            lsFields.Add("name")
            loData.Add(lnlItem("NAME"))
            lsFields.Add("ID")
            loData.Add(lnlItem("ID"))
            lsFields.Add("SEGMENTID")
            ' Any exception from reading SEGMENTID, such as a record that lacks that member, is
            ' caught and 0 is stored instead, so the row is still written.
            Try
                loData.Add(lnlItem("SEGMENTID"))
            Catch ex As Exception
                loData.Add(0)
            End Try

            ' The raw ID serves as both the lookup value and the ID column value. False is passed
            ' as bCloseConn, which the helper forwards to UpdateRecord and InsertRecord, while
            ' conn and trans are shared by every row of the loop.
            If Not TempTableInsertOrUpdateHelper(lnlItem("ID"), "ID", lsFields, loData, "Lnl_Panel", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(lnlItem("ID"))

                iUpsertCount += 1
                ' Progress is logged on the 1st, 51st, 101st and later rows at the same spacing.
                ' With 120 items, messages appear at 1/120, 51/120 and 101/120, followed by the
                ' closing 120/120 below.
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_Panel " & iUpsertCount & "/" & lstLnl_Panel.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        ' Logged after the loop whether or not a periodic message fired, so the final count is
        ' always reported when every row succeeds.
        RaiseLoggedEvent("DB Insert of Lnl_Panel " & iUpsertCount & "/" & lstLnl_Panel.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Upserts reader records into Lnl_Reader under a composite panel-and-reader key, following the
    ''' same clear, map, upsert and log sequence as the panel method.
    ''' </summary>
    Private Function TempTableReaderUpsert(ByVal lstLnl_Reader As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        lstKeys.Clear()

        For Each lnlItem In lstLnl_Reader
            lsFields = New List(Of String)
            loData = New List(Of Object)

            lsFields.Add("name")
            loData.Add(lnlItem("NAME"))
            lsFields.Add("PANELID")
            loData.Add(lnlItem("PANELID"))
            lsFields.Add("READERID")
            loData.Add(lnlItem("READERID"))
            lsFields.Add("PANELREADERKEY")
            ' For PANELID 3 and READERID 1 the key is "3:1". The same string is stored in
            ' PANELREADERKEY, used as the lookup value and added to lstKeys, so all three places
            ' must build it identically.
            loData.Add(lnlItem("PANELID") & ":" & lnlItem("READERID"))

            ' Matching on PANELREADERKEY keeps readers that share a READERID on different panels
            ' as separate rows.
            If Not TempTableInsertOrUpdateHelper(lnlItem("PANELID") & ":" & lnlItem("READERID"), "PANELREADERKEY", lsFields, loData, "Lnl_Reader", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(lnlItem("PANELID") & ":" & lnlItem("READERID"))

                iUpsertCount += 1
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_Reader " & iUpsertCount & "/" & lstLnl_Reader.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        RaiseLoggedEvent("DB Insert of Lnl_Reader " & iUpsertCount & "/" & lstLnl_Reader.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Upserts timezone intervals into Lnl_TimezoneInterval. The ID column holds a composite of the
    ''' timezone's ID and the interval's own ID instead of the raw interval ID.
    ''' </summary>
    Private Function TempTableTimezoneIntervalUpsert(ByVal lstLnl_TimezoneInterval As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        lstKeys.Clear()

        For Each lnlItem In lstLnl_TimezoneInterval
            lsFields = New List(Of String)
            loData = New List(Of Object)

            lsFields.Add("ID")
            ' Timezone 5 with interval 2 gives "5:2", so intervals numbered alike under different
            ' timezones do not collide on the ID lookup.
            loData.Add(lnlItem("TimezoneID") & ":" & lnlItem("ID"))
            lsFields.Add("TIMEZONEID")
            loData.Add(lnlItem("TIMEZONEID"))
            lsFields.Add("STARTTIME")
            loData.Add(lnlItem("STARTTIME"))
            lsFields.Add("ENDTIME")
            loData.Add(lnlItem("ENDTIME"))
            ' The weekday values are copied exactly as read from the record; no conversion happens
            ' here.
            lsFields.Add("MONDAY")
            loData.Add(lnlItem("MONDAY"))
            lsFields.Add("TUESDAY")
            loData.Add(lnlItem("TUESDAY"))
            lsFields.Add("WEDNESDAY")
            loData.Add(lnlItem("WEDNESDAY"))
            lsFields.Add("THURSDAY")
            loData.Add(lnlItem("THURSDAY"))
            lsFields.Add("FRIDAY")
            loData.Add(lnlItem("FRIDAY"))
            lsFields.Add("SATURDAY")
            loData.Add(lnlItem("SATURDAY"))
            lsFields.Add("SUNDAY")
            loData.Add(lnlItem("SUNDAY"))

            ' This key must equal the ID value stored above; otherwise the existence check would
            ' miss an existing row and a new one would be inserted.
            If Not TempTableInsertOrUpdateHelper(lnlItem("TimezoneID") & ":" & lnlItem("ID"), "ID", lsFields, loData, "Lnl_TimezoneInterval", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(lnlItem("TimezoneID") & ":" & lnlItem("ID"))

                iUpsertCount += 1
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_TimezoneInterval " & iUpsertCount & "/" & lstLnl_TimezoneInterval.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        RaiseLoggedEvent("DB Insert of Lnl_TimezoneInterval " & iUpsertCount & "/" & lstLnl_TimezoneInterval.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Upserts timezone records into Lnl_Timezone keyed on ID. As in the panel method, a missing
    ''' SEGMENTID becomes 0.
    ''' </summary>
    Private Function TempTableTimezonesUpsert(ByVal lstLnl_Timezone As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        lstKeys.Clear()

        For Each lnlItem In lstLnl_Timezone
            lsFields = New List(Of String)
            loData = New List(Of Object)

            lsFields.Add("ID")
            loData.Add(lnlItem("ID"))
            lsFields.Add("SEGMENTID")
            ' Falls back to 0 when reading SEGMENTID throws, matching the panel and access-level
            ' methods.
            Try
                loData.Add(lnlItem("SEGMENTID"))
            Catch ex As Exception
                loData.Add(0)
            End Try
            lsFields.Add("NAME")
            loData.Add(lnlItem("NAME"))

            If Not TempTableInsertOrUpdateHelper(lnlItem("ID"), "ID", lsFields, loData, "Lnl_Timezone", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(lnlItem("ID"))

                iUpsertCount += 1
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_Timezone " & iUpsertCount & "/" & lstLnl_Timezone.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        RaiseLoggedEvent("DB Insert of Lnl_Timezone " & iUpsertCount & "/" & lstLnl_Timezone.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Upserts access-level records into Lnl_AccessLevel keyed on ID, with the same SEGMENTID
    ''' fallback of 0 and the same early return on the first failure.
    ''' </summary>
    Private Function TempTableAccessLevelUpsert(ByVal lstLnl_AccessLevel As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        lstKeys.Clear()

        For Each lnlItem In lstLnl_AccessLevel
            lsFields = New List(Of String)
            loData = New List(Of Object)

            lsFields.Add("ID")
            loData.Add(lnlItem("ID"))
            lsFields.Add("SEGMENTID")
            Try
                loData.Add(lnlItem("SEGMENTID"))
            Catch ex As Exception
                loData.Add(0)
            End Try
            lsFields.Add("NAME")
            loData.Add(lnlItem("NAME"))

            If Not TempTableInsertOrUpdateHelper(lnlItem("ID"), "ID", lsFields, loData, "Lnl_AccessLevel", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(lnlItem("ID"))

                iUpsertCount += 1
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_AccessLevel " & iUpsertCount & "/" & lstLnl_AccessLevel.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        RaiseLoggedEvent("DB Insert of Lnl_AccessLevel " & iUpsertCount & "/" & lstLnl_AccessLevel.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Upserts access-level reader assignments into Lnl_AccessLevelReaderAssignment. No single
    ''' source field identifies an assignment, so each row is keyed on a four-part TEMPKEY.
    ''' </summary>
    Private Function TempTableAccessLevelReaderAssignmentUpsert(ByVal lstLnl_AccessLevelReaderAssignment As List(Of Object), _
                                            ByRef lstKeys As List(Of Object), _
                                            ByRef conn As DbConnection, _
                                            ByRef trans As DbTransaction, _
                                            ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsFields As List(Of String)
        Dim loData As List(Of Object)
        Dim iUpsertCount As Integer = 0

        lstKeys.Clear()

        For Each lnlItem In lstLnl_AccessLevelReaderAssignment
            lsFields = New List(Of String)
            loData = New List(Of Object)

            lsFields.Add("ACCESSLEVELID")
            loData.Add(lnlItem("ACCESSLEVELID"))
            lsFields.Add("PANELID")
            loData.Add(lnlItem("PANELID"))
            lsFields.Add("READERID")
            loData.Add(lnlItem("READERID"))
            lsFields.Add("TIMEZONEID")
            loData.Add(lnlItem("TIMEZONEID"))
            ' For panel 3, reader 1, access level 7 and timezone 5 the key is "3:1:7:5". Rows that
            ' differ in any of the four values get separate keys, while identical combinations
            ' update the same row.
            Dim tempkey As String = lnlItem("PANELID") & ":" & lnlItem("READERID") & ":" & lnlItem("ACCESSLEVELID") & ":" & lnlItem("TIMEZONEID")
            lsFields.Add("TEMPKEY")
            loData.Add(tempkey)

            ' The lookup column is TEMPKEY, the same column that receives tempkey above.
            If Not TempTableInsertOrUpdateHelper(tempkey, "TEMPKEY", lsFields, loData, "Lnl_AccessLevelReaderAssignment", , conn, trans, sErr, False) Then
                bSuccess = False
                Return False
            Else
                lstKeys.Add(tempkey)

                iUpsertCount += 1
                If iUpsertCount Mod 50 = 1 Then
                    RaiseLoggedEvent("DB Insert of Lnl_AccessLevelReaderAssignment " & iUpsertCount & "/" & lstLnl_AccessLevelReaderAssignment.Count, Logging.LOG_TYPE.DEBUG)
                End If
            End If
        Next

        RaiseLoggedEvent("DB Insert of Lnl_AccessLevelReaderAssignment " & iUpsertCount & "/" & lstLnl_AccessLevelReaderAssignment.Count, Logging.LOG_TYPE.DEBUG)
        Return bSuccess
    End Function
    ''' <summary>
    ''' Chooses between update and insert by first checking whether a row with sColumnName equal to
    ''' sID exists in sTable. It returns True when the chosen operation reports success.
    ''' iRowsAffected, conn, trans and sErr are passed by reference to the g_dbConn calls.
    ''' </summary>
    Private Function TempTableInsertOrUpdateHelper(sID As String, sColumnName As String, lsFields As List(Of String),
                                                   loData As List(Of Object), sTable As String, Optional ByRef iRowsAffected As Integer = 0,
                                                   Optional ByRef conn As DbConnection = Nothing,
                                                   Optional ByRef trans As DbTransaction = Nothing,
                                                   Optional ByRef sErr As String = "",
                                                   Optional ByVal bCloseConn As Boolean = True,
                                                   Optional ByRef iLastInsertedID As Integer = -1) As Boolean

        Dim boolRC As Boolean = False
        ' Single quotes in the key are doubled before it is embedded, so O'Hara becomes 'O''Hara'
        ' and the literal stays closed. The same WHERE clause is reused for the update, so the
        ' existence check and the update refer to the same rows.
        Dim sWhereClause As String = "WHERE " & sColumnName & "='" & Replace(sID, "'", "''") & "'"
        Dim loParams As New List(Of DbParameter) From {
            g_dbConn.NewDbParameter("lookup_val", DbType.String, sID)
        }

        ' The table name is wrapped in brackets. The existence check runs on the caller's conn and
        ' trans rather than a separate connection.
        If g_dbConn.DoRecordsExist("SELECT * FROM [" & sTable & "] " & sWhereClause, Nothing, conn, trans, sErr) Then
            ' The result of UpdateRecord is turned into a Boolean by comparing it with 0, and the
            ' affected-row count comes back through the ByRef iRowsAffected.
            boolRC = (g_dbConn.UpdateRecord(lsFields, loData, sTable, g_dbConn.ConnectionString, sWhereClause, iRowsAffected, conn, trans, sErr, bCloseConn)) <> 0
        Else
            ' InsertRecord's result is returned directly. iLastInsertedID is forwarded so a caller
            ' can receive the new row's ID, though the upsert methods here leave it at its default
            ' of -1.
            boolRC = g_dbConn.InsertRecord(lsFields, loData, sTable, iRowsAffected, conn, trans, sErr, bCloseConn, iLastInsertedID)
        End If

        Return boolRC

    End Function

End Class
