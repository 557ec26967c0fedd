' Posts a user's greeting to an external pass service over HTTP, reads a UDF row by ID, and
' defines the WMI table watchers that feed OnGuard changes into this manager's software event
' queue. Each watcher owns a background thread that builds a WMI event query, optionally limited
' to segment IDs. The thread then starts a ManagementEventWatcher whose EventArrived handler
' passes the changed instance to the parent's InsertSoftwareEventObjectIntoDatabase. A watcher is
' constructed first and its thread runs only when Start is called. StopWatching sets a flag that
' the Stopped handler checks before it would restart the watcher, waits for that handler to
' acknowledge, and then disposes the watcher.
Imports System.Management
Imports Ralvaria.Utilities
Imports System.Threading
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities.modConversion
Imports Ralvaria.Utilities.Logging
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net
Imports System.IO

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager
#Region "Member Variables"

    ''' <summary>
    ''' Picks the service base URL in PostTalneToActivity; only "Dev" and "Test" assign a URL there.
    ''' </summary>
    Dim m_sTalneToServer As String
    ''' <summary>
    ''' Sent unchanged as the x-functions-key header on each post.
    ''' </summary>
    Dim m_sTalneToKey As String
#End Region

#Region "TalneTo"

    ''' <summary>
    ''' Returns False without sending anything when the ID is not numeric, when the user lookup does
    ''' not find exactly one row, or when employee_no is empty. For example, server "Dev" and
    ''' employee "E123" post to the dev base URL followed by "E123/greetings". The restricted flag
    ''' is written into the body as a JSON string, not as a boolean.
    ''' </summary>
    Private Function PostTalneToActivity(ByVal sTalneToRestricted As String, ByVal sUserID As String) As Boolean
        Dim sEmployeeNumber As String = ""
        Dim lUserID As Long
        ' Parsing into a Long means only the parsed number's text is placed in the SQL.
        If Not Long.TryParse(sUserID, lUserID) Then
            Return False
        End If
        Dim dRows As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT employee_no from users where id=" & lUserID.ToString, Nothing, Nothing, "")
        ' Zero rows and duplicate rows are both treated as failure.
        If dRows Is Nothing OrElse dRows.Count <> 1 Then
            Return False
        End If
        sEmployeeNumber = dRows(0).Item("employee_no").ToString
        If sEmployeeNumber = "" Then
            Return False
        End If
        Dim encoding = New System.Text.UTF8Encoding()
        Dim sUrl = ""
        Select Case m_sTalneToServer
            Case "Dev"
                sUrl = "https://passservice-dev.example/api/users/"
            Case "Test"
                sUrl = "https://passservice-stage.example/api/users/"
            Case "Prod"
        End Select
        sUrl = sUrl & sEmployeeNumber & "/greetings"
        Dim json As JObject = New JObject()
        json.Add("source", "Ralvaria")
        json.Add("isRestricted", sTalneToRestricted)
        Dim sResult As String = JsonConvert.SerializeObject(json)
        Dim content As StringContent = New StringContent(sResult, System.Text.Encoding.UTF8, "application/json")
        ' The body sent is the JObject's indented text, encoded as UTF-8 below, e.g. {"source":
        ' "Ralvaria", "isRestricted": "true"}.
        Dim sBody = json.ToString
        ' Only the UTF-8 bytes of sBody are written to the request stream; the key header is the
        ' only custom header added.
        Dim webRequest As HttpWebRequest = HttpWebRequest.Create(sUrl)
        Dim data = encoding.GetBytes(sBody)
        webRequest.Method = "POST"
        webRequest.Headers.Add("x-functions-key", m_sTalneToKey)
        Using stream As System.IO.Stream = webRequest.GetRequestStream()
            stream.Write(data, 0, data.Length)
        End Using
        ' HttpWebRequest.GetResponse throws a WebException for error status codes, so those
        ' surface as exceptions, not as a False return. Only 201 Created counts as success, so
        ' even a 200 OK returns False.
        Dim response As HttpWebResponse = CType(webRequest.GetResponse(), HttpWebResponse)
        Dim bSucess As Boolean = response.StatusCode = HttpStatusCode.Created
        ' The response body is read only in debug mode, and all four lines are logged at ERROR
        ' level so they appear under normal log filtering.
        If m_bEnableOccupancyDebug Then
            Dim reader As New StreamReader(response.GetResponseStream())
            RaiseLoggedEvent("TALNETO URL: " & sUrl, LOG_TYPE.ERROR)
            RaiseLoggedEvent("TALNETO BODY: " & json.ToString, LOG_TYPE.ERROR)
            RaiseLoggedEvent("TALNETO SENT: " & sEmployeeNumber & ": " & bSucess, LOG_TYPE.ERROR)
            RaiseLoggedEvent("TALNETO RESPONSE: " & reader.ReadToEnd(), LOG_TYPE.ERROR)
        End If
        Return bSucess
    End Function

#End Region

#Region "Zone/Reader"


    ''' <summary>
    ''' Returns the first udfs row for a numeric ID, or Nothing when the ID does not parse or no row
    ''' matches. conn and trans are passed through so the read can join a caller's open transaction.
    ''' </summary>
    Private Function GetUDFType(ByVal udfID As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As DataRow
        Dim lUdfID As Long
        If Not Long.TryParse(udfID, lUdfID) Then
            Return Nothing
        End If
        Dim where As String = "SELECT  * FROM udfs where id = " & lUdfID.ToString
        Dim dRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(where, conn, trans, "")
        If dRows IsNot Nothing AndAlso dRows.Count > 0 Then
            Return dRows.Item(0)
        End If
        Return Nothing
    End Function

#End Region

#Region "Classes"

    ''' <summary>
    ''' Carries a batch of JSON arrays, the sync type and a string queue as one state object. bState
    ''' starts True.
    ''' </summary>
    Private Class BackgroundWorkerUserState
        Public lstJson As List(Of JArray)
        Public SyncType As SyncTypes
        Public bState As Boolean
        Public concurrentQueue As ConcurrentQueue(Of String)

        Public Sub New()
            bState = True
        End Sub

    End Class


    ''' <summary>
    ''' Abstract Base class for watcher threads (Async and Sync versions)
    ''' </summary>
    ''' <remarks></remarks>
    Private MustInherit Class TableWatcherBase

        ''' <summary>
        ''' VB only lets the declaring class raise these events, so subclasses go through the
        ''' protected Raise wrappers below.
        ''' </summary>
        Event ObjectUpdated(ByVal lst As List(Of BaseData))
        Event ObjectRemoved(ByVal lst As List(Of BaseData))
        Event ObjectCreated(ByVal lst As List(Of BaseData))
        Event WatcherEventFound(ByVal e As System.Management.ManagementBaseObject, ByVal sWatchType As String)
        Event LoggedEvent(ByVal sVal As String, ByVal lvl As LOG_TYPE)

        ''' <summary>
        ''' Segment IDs used to narrow the WMI query. A value of -1 anywhere in the list removes the
        ''' filter.
        ''' </summary>
        Protected m_slstSegmentIDs As List(Of Integer)
        Protected Const WATCHING_TIMEOUT As Integer = 5
        Protected m_tWatchThread As Thread
        Protected m_lType As LISTS
        Protected m_sWatchType As String
        Protected m_sWatchEvent As String
        Protected m_scope As ManagementScope
        Protected watcher As ManagementEventWatcher
        Protected m_ParentOnGuardManager As OnGuardDataManager
        Protected m_dbConn As cDb = Nothing
        ''' <summary>
        ''' m_bStopWatching is set by StopWatching. m_bDoneWatching is set by the Stopped handler
        ''' once it sees that request, which ends StopWatching's wait.
        ''' </summary>
        Protected m_bStopWatching As Boolean = False
        Protected m_bDoneWatching As Boolean = False


        ''' <summary>
        ''' Reset to zero on every arriving event and incremented when handling fails with a "Timed
        ''' out " message.
        ''' </summary>
        Protected iTimedOutCounter As Integer = 0

        Public Sub New()
        End Sub

        Protected Sub RaiseLoggedEvent(ByVal sVal As String, ByVal lvl As LOG_TYPE)
            RaiseEvent LoggedEvent(sVal, lvl)
        End Sub

        Protected Sub RaiseObjectCreated(ByVal lst As List(Of BaseData))
            RaiseEvent ObjectCreated(lst)
        End Sub

        Protected Sub RaiseObjectRemoved(ByVal lst As List(Of BaseData))
            RaiseEvent ObjectRemoved(lst)
        End Sub

        Protected Sub RaiseObjectUpdated(ByVal lst As List(Of BaseData))
            RaiseEvent ObjectUpdated(lst)
        End Sub

        Protected Sub RaiseWatcherEventFound(ByVal e As System.Management.ManagementBaseObject, ByVal sWatchType As String)
            RaiseEvent WatcherEventFound(e, sWatchType)
        End Sub

        ''' <summary>
        ''' Start the thread - must be implemented by subs
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub Start()

        ''' <summary>
        ''' Stops listening for watch events - must be implemented by subs
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub StopWatching()

    End Class

    ''' <summary>
    ''' Class to handle watching for changes in the database implemented using asyncronous events
    ''' </summary>
    ''' <remarks></remarks>
    Private Class TableWatcherAsync
        Inherits TableWatcherBase

        ''' <summary>
        ''' Counts automatic restarts after an unrequested stop, including restarts that throw.
        ''' </summary>
        Private iStoppedCount As Integer = 0

        ''' <summary>
        ''' Starts a watcher thread
        ''' </summary>
        ''' <param name="dbConn">Database connection to use for inserts</param>
        ''' <param name="lType">Type of table to watch</param>
        ''' <param name="sType">Watch type e.g. Lnl_badge</param>
        ''' <param name="sInstanceType">Instance Type e.g. __InstanceModificationEvent</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef ParentOnGuardManager As OnGuardDataManager, ByVal dbConn As cDb, ByVal lType As LISTS, ByVal sType As String, ByVal sInstanceType As String, ByVal scope As ManagementScope, Optional ByVal lstSegmentIDS As List(Of Integer) = Nothing)
            MyBase.New()
            m_lType = lType
            m_slstSegmentIDs = lstSegmentIDS
            m_sWatchEvent = sInstanceType
            m_sWatchType = sType
            m_ParentOnGuardManager = ParentOnGuardManager
            m_dbConn = dbConn
            m_scope = scope


            ' The thread is created here but not started until Start. As a background thread it
            ' does not keep the process alive.
            m_tWatchThread = New Thread(AddressOf RunThread)
            m_tWatchThread.Name = "Async OnGuard Watcher: " & lType.ToString
            m_tWatchThread.IsBackground = True

        End Sub

        Private Sub RunThread()
            Dim options = New EventWatcherOptions()
            Dim iPort As Integer = 0

            'Can not throw exception in this thread.
            RaiseLoggedEvent("Starting Watcher Thread " & m_lType.ToString, LOG_TYPE.INFORMATION)

            If iPort <> 0 AndAlso m_scope Is Nothing Then
                RaiseLoggedEvent("Restarting Watcher Thread ", LOG_TYPE.DEBUG)
            End If
            'create new scope
            Dim sError As String = ""

            ' A scope passed in to the constructor is reused; otherwise the parent opens one and
            ' reports any failure in sError.
            If m_scope Is Nothing Then
                m_scope = m_ParentOnGuardManager.TestScopeConnect(sError)
            End If
            Dim sSegmentWhereClause As String = ""
            ' Each integer is converted to text and appended as "(SegmentID = n) OR ". For
            ' example, [3, 7] gives "(SegmentID = 3) OR (SegmentID = 7)" once the trailing OR is
            ' trimmed.
            If m_slstSegmentIDs IsNot Nothing AndAlso m_slstSegmentIDs.Count > 0 Then
                For Each sSegmentID As String In m_slstSegmentIDs
                    If Not String.IsNullOrEmpty(sSegmentID) Then
                        ' A -1 entry clears whatever was already built and stops the loop, so the
                        ' watcher sees every segment.
                        If sSegmentID = "-1" Then
                            sSegmentWhereClause = ""
                            Exit For
                        End If
                        sSegmentWhereClause &= "(SegmentID = " & sSegmentID & ") OR "
                    End If
                Next
                ' Removes the final " OR ", which is four characters, left by the loop.
                If sSegmentWhereClause.Length > 4 Then
                    sSegmentWhereClause = sSegmentWhereClause.Substring(0, sSegmentWhereClause.Length - 4) 'Remove OR
                End If
            End If
            Try
                If m_scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.ERROR)
                End If

                ' Access events are an event class themselves, so they are selected directly.
                ' Other types use an intrinsic event such as __InstanceModificationEvent filtered
                ' with TargetInstance ISA, with the segment clause appended after AND.
                If m_sWatchType = "Lnl_AccessEvent" Then
                    Dim sQuery As String = "SELECT * FROM " & m_sWatchType
                    If sSegmentWhereClause.Length > 4 Then
                        sQuery &= " WHERE " & sSegmentWhereClause
                    End If
                    watcher = New ManagementEventWatcher(m_scope, New EventQuery(sQuery), options)

                Else
                    If sSegmentWhereClause.Length > 4 Then
                        sSegmentWhereClause = " AND " & sSegmentWhereClause
                    End If
                    watcher = New ManagementEventWatcher(m_scope, New EventQuery("SELECT * FROM " & m_sWatchEvent & " where TargetInstance ISA '" & m_sWatchType & "'" & sSegmentWhereClause), options)
                End If

                ' Handlers are attached before Start so no early event or stop is missed. Errors
                ' here are logged and not rethrown from the thread.
                AddHandler watcher.EventArrived, AddressOf AsyncWatcherEventArrived
                AddHandler watcher.Stopped, AddressOf AsyncWatcherStopped
                AddHandler watcher.Disposed, AddressOf AsyncWatcherDisposed
                watcher.Start()
            Catch ex As Exception

                RaiseLoggedEvent("Error Starting Watcher Thread: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            End Try

        End Sub

        Private Sub AsyncWatcherEventArrived(ByVal sender As Object, ByVal e As EventArrivedEventArgs)
            Dim sError As String = ""
            ' Any event that arrives proves the connection is alive, so the timeout count starts
            ' over.
            iTimedOutCounter = 0

            RaiseWatcherEventFound(e.NewEvent, "Async")

            Dim mboTargetInstance As ManagementBaseObject = Nothing
            Try
                ' For access events the event object is itself the record. For intrinsic events
                ' the changed row is the embedded TargetInstance.
                If e.NewEvent.ClassPath.ClassName = "Lnl_AccessEvent" Then 'Access event is a swQuery already
                    mboTargetInstance = e.NewEvent
                Else
                    mboTargetInstance = e.NewEvent.Item("TargetInstance")
                End If

                Dim bIsDeleted As Boolean = False
                ' Only a deletion event marks the record as deleted; creation and modification
                ' events both pass False.
                If e.NewEvent.ClassPath.ClassName = "__InstanceDeletionEvent" Then
                    bIsDeleted = True
                End If

                ' A failed insert drops this event after logging it; the watcher keeps running.
                If Not m_ParentOnGuardManager.InsertSoftwareEventObjectIntoDatabase(mboTargetInstance, m_lType, bIsDeleted, sError, "", False) Then
                    RaiseLoggedEvent("Failed to insert into software event queue.  Dropping event: " & sError, LOG_TYPE.ERROR)
                End If

            Catch ex As Exception
                ' Messages are compared exactly, including the trailing space.
                If ex.Message = "Timed out " Then
                    iTimedOutCounter += 1
                ElseIf ex.Message = "Access Denied " Then
                    ' RunThread is where a Nothing scope is replaced through the parent's
                    ' TestScopeConnect.
                    m_scope = Nothing
                    RaiseLoggedEvent("Access Denied in Watcher Thread for " & m_sWatchType & " : " & ex.Message, LOG_TYPE.ERROR)
                ElseIf ex.Message.Contains("0x80010108") Then
                    m_scope = Nothing
                    RaiseLoggedEvent("Bad Connection in Watcher Thread for " & m_sWatchType & " : " & ex.Message, LOG_TYPE.ERROR)
                Else
                    m_scope = Nothing
                    RaiseLoggedEvent("Exception in Watcher Thread for " & m_sWatchType & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                End If
            End Try
        End Sub

        Private Sub AsyncWatcherStopped(ByVal sender As Object, ByVal e As StoppedEventArgs)
            ' When a stop was requested, this acknowledges it to StopWatching instead of
            ' restarting.
            If m_bStopWatching Then
                m_bDoneWatching = True
                Exit Sub
            End If
            Try
                ' Restarts happen while the count is 0 through 8, which allows nine restarts. The
                ' tenth unrequested stop is logged and the watcher stays stopped.
                If iStoppedCount >= 9 Then
                    RaiseLoggedEvent(" " & m_sWatchType & " Watcher stopped repeatedly : " & vbCrLf & e.Status.ToString, LOG_TYPE.ERROR)
                    Exit Sub
                End If
                iStoppedCount += 1
                watcher.Start()
            Catch ex As Exception
                iStoppedCount += 1
            End Try
        End Sub

        Private Sub AsyncWatcherDisposed()
        End Sub

        Public Overrides Sub Start()
            m_tWatchThread.Start()
        End Sub

        ''' <summary>
        ''' Must be called before the watcher is discarded.
        ''' </summary>
        Public Overrides Sub StopWatching() 'Triggers watcher to end
            m_bStopWatching = True
            Dim dStart As Date = Now
            ' The TimeSpan(hours, minutes, seconds) form makes LOG_PRINT_PAGE_COUNT the wait limit
            ' in seconds.
            Dim ts As New TimeSpan(0, 0, LOG_PRINT_PAGE_COUNT)

            ' Spins with no sleep until the Stopped handler acknowledges the request or the time
            ' limit passes.
            Do Until m_bDoneWatching OrElse Now - dStart >= ts
            Loop
            Try
                ' Dispose runs even after a timeout, and any exception it throws is swallowed.
                If watcher IsNot Nothing Then
                    watcher.Dispose()
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class

    Partial Private Class TableWatcherSync
        Inherits TableWatcherBase

        ''' <summary>
        ''' Starts a watcher thread
        ''' </summary>
        ''' <param name="dbConn">Database Connection to use for inserts</param>
        ''' <param name="lType">Type of table to watch</param>
        ''' <param name="scope">WMI scope</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef ParentOnGuardManager As OnGuardDataManager, ByVal dbConn As cDb, ByVal lType As LISTS, sType As String, ByVal sInstanceType As String, ByVal scope As ManagementScope, Optional ByVal lstSegmentIDS As List(Of Integer) = Nothing)
            MyBase.New()
            m_lType = lType
            m_slstSegmentIDs = lstSegmentIDS
            m_sWatchEvent = sInstanceType
            m_sWatchType = sType
            m_ParentOnGuardManager = ParentOnGuardManager
            m_dbConn = dbConn
            m_scope = scope


            ' Built the same way as the async watcher but with a different thread name, and
            ' likewise not started in the constructor.
            m_tWatchThread = New Thread(AddressOf RunThread)
            m_tWatchThread.Name = "OnGuard Watcher: " & lType.ToString
            m_tWatchThread.IsBackground = True
        End Sub


    End Class

#End Region


End Class
