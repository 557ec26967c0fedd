' Runs a background thread that subscribes to WMI events for one watch type, optionally limited to
' a set of segment IDs, and passes each received record to the parent manager's
' InsertSoftwareEventObjectIntoDatabase. The thread runs two nested loops. The outer loop
' reconnects the scope and rebuilds the watcher. The inner loop waits for events and leaves when
' the scope is cleared or too many waits in a row time out. StopWatching and RunThread share the
' m_bStopWatching and m_bDoneWatching flags as a handshake. The file also declares a serializable
' event record, mapping delegates, enums and a structure of paging parameters for background sync
' work.
#Region "Imports"
Imports System.Management
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Concurrent
Imports Ralvaria.Models
Imports OnGuardDSProgressPanel
Imports System.Threading
Imports DataManagerBase
Imports System.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Forms
Imports Ralvaria.Utilities


#End Region

Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

    Partial Private Class TableWatcherSync
        Inherits TableWatcherBase
        Private Sub RunThread()

            ' With an empty watch type the thread ends at once and never sets m_bDoneWatching, so
            ' StopWatching then waits out its full timeout.
            If m_sWatchType = "" Then Return

            Dim options As New EventWatcherOptions
            ' Stays False on the first pass, so only a later pass that finds the scope cleared
            ' logs a restart warning.
            Dim bWasRunning As Boolean = False
            RaiseLoggedEvent("Starting Watcher Thread for " & m_sWatchType, Logging.LOG_TYPE.DEBUG)
            While True
                If (bWasRunning AndAlso m_scope Is Nothing) Then RaiseLoggedEvent("Restarting Watcher Thread for " & m_sWatchType, Logging.LOG_TYPE.WARNING)
                bWasRunning = True
                Dim sErr As String = ""
                If (m_scope Is Nothing) Then
                    ' TestScopeConnect returns Nothing on failure and puts the reason in sErr,
                    ' which is logged a few lines below.
                    m_scope = m_ParentOnGuardManager.TestScopeConnect(sErr)
                End If
                Dim sSegmentFilter As String = ""
                ' For IDs {"1", "", "2"} the loop builds "(SegmentID = 1) OR (SegmentID = 2) OR "
                ' and skips the empty one. A "-1" anywhere clears the filter, so every segment is
                ' watched.
                If (m_slstSegmentIDs IsNot Nothing AndAlso m_slstSegmentIDs.Count > 0) Then
                    For Each sID As String In m_slstSegmentIDs
                        If (Not String.IsNullOrEmpty(sID)) Then
                            If sID = "-1" Then
                                sSegmentFilter = ""
                                Exit For
                            Else
                                sSegmentFilter &= "(SegmentID = " & sID & ") OR "
                            End If
                        End If
                    Next
                    ' Trims the trailing " OR ", which is four characters.
                    If (sSegmentFilter.Length > 4) Then sSegmentFilter = sSegmentFilter.Substring(0, sSegmentFilter.Length - 4)
                End If
                If m_scope Is Nothing Then RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, Logging.LOG_TYPE.ERROR)
                ' A five-second timeout makes WaitForNextEvent throw regularly, so the inner loop
                ' gets to check the stop flag.
                options.Timeout = New TimeSpan(0, 0, 5)
                Try
                    ' Disposes the watcher from the previous pass before a new one replaces it,
                    ' and ignores any errors.
                    If (watcher IsNot Nothing) Then watcher.Dispose()
                Catch ex As Exception

                End Try
                ' Access events are queried as their own event class. Other types go through the
                ' m_sWatchEvent class with a TargetInstance ISA test, so the segment filter is
                ' joined to that test with AND.
                If (m_sWatchType = "Lnl_AccessEvent") Then
                    Dim sWatchQuery As String = "SELECT * FROM " & m_sWatchType
                    If (sSegmentFilter.Length > 4) Then
                        sWatchQuery &= " WHERE " & sSegmentFilter
                    End If
                    watcher = New System.Management.ManagementEventWatcher(m_scope, New System.Management.EventQuery(sWatchQuery), options)
                Else
                    If (sSegmentFilter.Length > 4) Then
                        sSegmentFilter = " AND " & sSegmentFilter
                    End If
                    watcher = New System.Management.ManagementEventWatcher(m_scope, New System.Management.EventQuery("SELECT * FROM " & m_sWatchEvent & " where TargetInstance ISA '" & m_sWatchType & "'" & sSegmentFilter), options)
                End If
                Dim iTimeoutCount As Integer = 0
                While True
                    If (m_bStopWatching) Then
                        m_bDoneWatching = True
                        watcher.Stop()
                        Return
                    End If
                    Dim e As System.Management.ManagementBaseObject = Nothing
                    Try
                        e = watcher.WaitForNextEvent()
                        ' Resetting here means only consecutive timeouts count toward a rebuild.
                        iTimeoutCount = 0
                        RaiseWatcherEventFound(e, m_sWatchType)
                        Dim o As System.Management.ManagementBaseObject = Nothing
                        ' For access events the event itself is the record. For other types the
                        ' record is the embedded TargetInstance object.
                        If (e.ClassPath.ClassName = "Lnl_AccessEvent") Then
                            o = e
                        Else
                            o = CType(e.Item("TargetInstance"), System.Management.ManagementBaseObject)
                        End If
                        Dim bRemoveEvent As Boolean = False
                        ' A deletion event makes the insert call remove the record instead of
                        ' adding it.
                        If (e.ClassPath.ClassName = "__InstanceDeletionEvent") Then
                            bRemoveEvent = True
                        End If
                        If (Not m_ParentOnGuardManager.InsertSoftwareEventObjectIntoDatabase(o, m_lType, bRemoveEvent, sErr, "", False)) Then
                            RaiseLoggedEvent("Failed to insert software event.  Event dropped: " & sErr, Logging.LOG_TYPE.ERROR)
                        End If

                    Catch ex As Exception
                        ' The messages are compared exactly, trailing space included. A timeout
                        ' keeps the scope. Every other error clears m_scope, which forces a
                        ' reconnect on the next outer pass.
                        If ex.Message = "Timed out " Then
                            iTimeoutCount += 1
                        ElseIf ex.Message = "Access Denied " Then
                            m_scope = Nothing
                            RaiseLoggedEvent("Access Denied in Watcher Thread for " & m_sWatchType & " : " & ex.Message, Logging.LOG_TYPE.ERROR)
                        ElseIf ex.Message.Contains("0x80010108") Then
                            m_scope = Nothing
                            RaiseLoggedEvent("Bad Connection in Watcher Thread for " & m_sWatchType & " : " & ex.Message, Logging.LOG_TYPE.ERROR)
                        Else
                            m_scope = Nothing
                            RaiseLoggedEvent("Exception in Watcher Thread for " & m_sWatchType & vbCrLf & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
                        End If
                    End Try

                    If (m_bStopWatching) Then
                        watcher.Stop()
                        m_bDoneWatching = True
                        Return
                    End If

                    ' A cleared scope, or LOG_PRINT_PAGE_COUNT timeouts in a row, ends the inner
                    ' loop after a one-second pause, and the outer loop then reconnects and
                    ' rebuilds the watcher.
                    If m_scope Is Nothing OrElse iTimeoutCount >= LOG_PRINT_PAGE_COUNT Then 'lost connection 
                        Thread.Sleep(1000)
                        Exit While
                    End If
                    ' e is still Nothing only when the wait threw, so this adds a one-second pause
                    ' after a timeout or error.
                    If e Is Nothing Then System.Threading.Thread.Sleep(1000)
                End While
            End While
        End Sub
        Public Overrides Sub Start()
            ' Thread.Start throws if it is called a second time on the same thread object.
            m_tWatchThread.Start()
        End Sub

        Public Overrides Sub StopWatching()
            ' Busy-waits up to LOG_PRINT_PAGE_COUNT seconds for the thread to report it is done.
            ' The watcher is disposed after that, whether or not the thread finished.
            m_bStopWatching = True
            Dim dtNow As Date = Now
            Dim tsTimeout As New TimeSpan(0, 0, LOG_PRINT_PAGE_COUNT)
            Do Until m_bDoneWatching OrElse Now - dtNow >= tsTimeout
                'Wait for DoneWatching or Timeout
            Loop
            Try
                If (watcher IsNot Nothing) Then watcher.Dispose()
            Catch ex As Exception

            End Try
        End Sub

    End Class
#Region "OnguardMSMQEvent Class"
    ''' <summary>
    ''' Holds the same three values that InsertSoftwareEventObjectIntoDatabase takes: the record,
    ''' its list type and the removal flag.
    ''' </summary>
    <Serializable>
    Private Class OnguardMSMQEvent
        Public o As Object
        Public lType As DataManagerBase.modDataManagerEnums.LISTS
        Public bRemoveEvent As Boolean
        Public Sub New(_o As Object, _lType As DataManagerBase.modDataManagerEnums.LISTS, _bRemoveEvent As Boolean)
            o = _o
            lType = _lType
            bRemoveEvent = _bRemoveEvent
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Maps one JSON object to a BaseData, using the company reference, table mapping and the named
    ''' reference fields.
    ''' </summary>
    Public Delegate Function BaseDataDelegateMapData(jObj As JObject, CompanyReference As String, tms As OnGuardTableMapping, sWatchListField As String, sVisitorIDReferenceField As String, sVisitorCompanyReferenceField As String) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(xEl As XElement, conn As DbConnection) As BaseData
    Public Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))

    Private Enum GENDER As Integer
        Male = 0
        Female = 1
        Others = 2
    End Enum

    ''' <summary>
    ''' Copies of this structure duplicate its value fields, but bw and concurrentQueue are
    ''' references, so every copy shares the same worker and queue.
    ''' </summary>
    Private Structure OpenAccessBWToolBox
        Public iStartpage As Integer
        Public iEndPage As Integer
        Public SyncType As SyncTypes
        Public bw As System.ComponentModel.BackgroundWorker
        Public sType As String
        Public iPageNum As Integer
        Public iPageSize As Integer
        Public sOrderBy As String
        Public iPanelID As Integer
        Public sFilter As String
        Public sPartialSyncTimeStamp As String
        Public concurrentQueue As ConcurrentQueue(Of String)
    End Structure

    Private Enum SJPASSSERVER As Integer
        Dev = 0
        Test = 1
        Prod = 2
    End Enum

    ''' <summary>
    ''' The numeric values are explicit, so any stored or compared integers keep their meaning if
    ''' members are reordered.
    ''' </summary>
    Private Enum SyncTypes As Integer
        FullSync = 0
        PartialSync = 1
        ActivitySync = 2
        CustomSync = 3
        Other = 4
    End Enum

    ''' <summary>
    ''' Returns success and reports a failure reason through ByRef sErr, the same pattern
    ''' TestScopeConnect follows above.
    ''' </summary>
    Public Delegate Function TestConnectDelegate(ByRef sErr As String) As Boolean
End Class
