' Keeps one cBaseRFIDClass per rfid_readers id in a concurrent dictionary and relays the service's
' commands to them. The constructor registers the instance in g_cXPERFID and stores the scan
' settings, which UpdateSettings can change later. UpdateOrCreateReaderThreadsFromDatabase adds,
' updates or drops readers from database rows. Start sets m_bStarted and starts them, while
' CloseReaderThreads and Dispose stop and remove them. Commands addressed by reader id go through
' ReadersFor, where -1 selects every reader. Badge changes raise SetPersonelToMatch, and
' NotifyReaderThreadsToUpdatePersonel gives each reader the badges carrying its id.
Imports System.Collections.Concurrent
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Namespace RFID

    Public Module modRFIDManager

        Public Delegate Sub SaveFreedomMemoryDelegate(iRFIDReaderId As Integer, baMemory As Byte(), iLastByteRead As Integer)

        ' Holds the RFID readers of the system, one cBaseRFIDClass each, by rfid_readers id; passes the
        ' service's commands to them and the badges each may match.
        Public Class cRFIDManager
            Implements IDisposable

            Public Event TagsScanned(lRa As List(Of RecentActivity))
            Public Event TagScannedThroughDoor(lRa As List(Of RecentActivity))
            ''' <summary>
            ''' Raised by Start, by UpdateOrCreateReaderThreadsFromDatabase when it added a reader
            ''' while started, and by NotifyReadersToUpdatePersonel while any reader is held.
            ''' </summary>
            Public Event SetPersonelToMatch()
            ''' <summary>
            ''' Raised only from ReaderMessage: for reader errors always, and for debug messages
            ''' while m_bDebug is set. sTag carries the reader id as text.
            ''' </summary>
            Public Event RFIDMessage(sMsg As String, lvl As LOG_TYPE, sTag As String)

            ''' <summary>
            ''' Keyed by RFIDReaderInfo.iRFIDReaderID. Being a ConcurrentDictionary, it can be
            ''' enumerated while other threads add or remove readers without throwing.
            ''' </summary>
            Private m_Readers As New ConcurrentDictionary(Of Integer, cBaseRFIDClass)
            ''' <summary>
            ''' Set by Start and cleared by CloseReaderThreads. Readers added or updated are started
            ''' at once only while it is True.
            ''' </summary>
            Private m_bStarted As Boolean = False
            Private m_db As cDb
            Private m_FilterMode As RFID_FILTER_MODE
            Private m_SaveFreedomMemory As SaveFreedomMemoryDelegate
            ' How scans are turned into activities (download interval, trend and smoothing settings).
            Private m_iDownloadSeconds, m_iTrendIntervalMS, m_iTrendPercentageThreshold, m_iTrendMinScans, m_iNullValuesToAverage As Integer
            Private m_iEvaluationIntervalMS, m_iNullValuesToTrim, m_iEvaluationMethod As Integer
            Private m_dSmoothingCoefficient As Decimal
            Private m_bRequireBothDirections, m_bDebug As Boolean

            Public Sub New(db As cDb, iDownloadSeconds As Integer, filterMode As RFID_FILTER_MODE, saveFreedomMemory As SaveFreedomMemoryDelegate,
                           iTrendIntervalMS As Integer, iTrendPercentageThreshold As Integer, iTrendMinScans As Integer, iNullValuesToAverage As Integer,
                           dSmoothingCoefficient As Decimal, iEvaluationIntervalMS As Integer, bRequireBothDirections As Boolean, iNullValuesToTrim As Integer,
                           iEvaluationMethod As Integer, bDebug As Boolean)
                m_db = db
                m_FilterMode = filterMode
                m_SaveFreedomMemory = saveFreedomMemory
                ' Makes this instance the process-wide manager. Dispose clears the reference only
                ' if it still points here, so a newer manager is not unset.
                g_cXPERFID = Me
                ' The filter mode goes through as its number, so UpdateSettings stores it like any
                ' other value of zero or more.
                UpdateSettings(iDownloadSeconds, iTrendIntervalMS, iTrendPercentageThreshold, iTrendMinScans, bRequireBothDirections, iEvaluationIntervalMS,
                               dSmoothingCoefficient, bDebug, iNullValuesToAverage, iNullValuesToTrim, CInt(filterMode), iEvaluationMethod, -1D, -1)
            End Sub

            ' Negative numbers keep the value in force; the last two are not set by the service.
            Public Sub UpdateSettings(iDownloadSeconds As Integer, iTrendIntervalMS As Integer, iTrendPercentageThreshold As Integer, iTrendMinScans As Integer,
                                      bRequireBothDirections As Boolean, iEvaluationIntervalMS As Integer, dSmoothingCoefficient As Decimal, bDebug As Boolean,
                                      iNullValuesToAverage As Integer, iNullValuesToTrim As Integer, iFilterMode As Integer, iEvaluationMethod As Integer,
                                      dTrendSmoothingCoefficient As Decimal, iTrendNullValuesToAverage As Integer)
                If iDownloadSeconds >= 0 Then m_iDownloadSeconds = iDownloadSeconds
                If iTrendIntervalMS >= 0 Then m_iTrendIntervalMS = iTrendIntervalMS
                If iTrendPercentageThreshold >= 0 Then m_iTrendPercentageThreshold = iTrendPercentageThreshold
                If iTrendMinScans >= 0 Then m_iTrendMinScans = iTrendMinScans
                If iEvaluationIntervalMS >= 0 Then m_iEvaluationIntervalMS = iEvaluationIntervalMS
                If dSmoothingCoefficient >= 0 Then m_dSmoothingCoefficient = dSmoothingCoefficient
                If iNullValuesToAverage >= 0 Then m_iNullValuesToAverage = iNullValuesToAverage
                If iNullValuesToTrim >= 0 Then m_iNullValuesToTrim = iNullValuesToTrim
                ' Any value of zero or more is cast to RFID_FILTER_MODE as it stands, with no
                ' check against the named members.
                If iFilterMode >= 0 Then m_FilterMode = CType(iFilterMode, RFID_FILTER_MODE)
                If iEvaluationMethod >= 0 Then m_iEvaluationMethod = iEvaluationMethod
                ' The two flags have no keep-value marker. Every call overwrites them, so a caller
                ' changing only a number must still pass the current flags.
                m_bRequireBothDirections = bRequireBothDirections
                m_bDebug = bDebug
            End Sub

            ' Starts every reader's connection and asks for the badges they may match.
            Public Sub Start()
                ' Set before the loop, so a reader added while the loop runs is started by
                ' UpdateOrCreateReaderThreadsFromDatabase.
                m_bStarted = True
                For Each r As cBaseRFIDClass In m_Readers.Values
                    r.Start()
                Next
                ' Raised after the readers were started, so the badges handed out in answer reach
                ' readers that already exist.
                RaiseEvent SetPersonelToMatch()
            End Sub

            Public Function GetRFIDReaderList() As ConcurrentDictionary(Of Integer, cBaseRFIDClass)
                ' Returns the live dictionary itself, not a copy, so callers see and can change
                ' the readers held here.
                Return m_Readers
            End Function

            ' Adds or updates a reader per row and returns the new ones; a full load also drops the readers it no longer lists.
            Public Function UpdateOrCreateReaderThreadsFromDatabase(lInfo As List(Of RFIDReaderInfo), bIsSingleReaderUpdate As Boolean) As List(Of cBaseRFIDClass)
                Dim lNew As New List(Of cBaseRFIDClass)
                ' On a full load, every held id missing from lInfo is removed first.
                ' ConcurrentDictionary.Keys is a snapshot, so removing inside this loop does not
                ' disturb it. A single-reader update leaves the other readers alone.
                If Not bIsSingleReaderUpdate Then
                    For Each iID As Integer In m_Readers.Keys
                        If Not lInfo.Exists(Function(i) i.iRFIDReaderID = iID) Then NotifyReadersRemoval(iID)
                    Next
                End If
                For Each oInfo As RFIDReaderInfo In lInfo
                    Dim r As cBaseRFIDClass = Nothing
                    If m_Readers.TryGetValue(oInfo.iRFIDReaderID, r) Then
                        ' Only a changed address, port or connection type stops the reader before
                        ' its new info is stored. Start is called again either way while the
                        ' manager is started. For example, a new TCP port stops and restarts it,
                        ' while a new name only calls Start.
                        Dim bMoved As Boolean = r.Info.sIPAddress <> oInfo.sIPAddress OrElse r.Info.iTCPPort <> oInfo.iTCPPort OrElse r.Info.iConnectionType <> oInfo.iConnectionType
                        If bMoved Then r.Stop()
                        r.Info = oInfo
                        If m_bStarted Then r.Start()
                    Else
                        r = New cBaseRFIDClass(oInfo)
                        ' The handler is attached before the reader is stored and started, so its
                        ' first messages already reach ReaderMessage.
                        AddHandler r.RFIDMessage, AddressOf ReaderMessage
                        m_Readers(oInfo.iRFIDReaderID) = r
                        ' Only newly created readers go into the returned list, never updated
                        ' ones.
                        lNew.Add(r)
                        If m_bStarted Then r.Start()
                    End If
                Next
                ' Badges are asked for only when a reader was added while running. Before Start,
                ' Start itself raises the event.
                If lNew.Count > 0 AndAlso m_bStarted Then RaiseEvent SetPersonelToMatch()
                Return lNew
            End Function

            ' Reader errors reach the service as manager messages too, which raise an alert.
            Private Sub ReaderMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
                ' Warnings, actions and information from readers stop here. The text sent is
                ' sIPAndPort, then ": ", then the message, and the tag is the reader id.
                If lvl = LOG_TYPE.ERROR OrElse (m_bDebug AndAlso lvl = LOG_TYPE.DEBUG) Then RaiseEvent RFIDMessage(sIPAndPort & ": " & sMsg, lvl, CStr(iReaderID))
            End Sub

            ' The reader's ConnectionStatus, or -1 for a reader not held here.
            Public Function GetReaderState(iReaderID As Integer, ByRef sIPAddress As String) As Integer
                Dim r As cBaseRFIDClass = Nothing
                ' When the id is not held, sIPAddress is left as the caller passed it.
                If Not m_Readers.TryGetValue(iReaderID, r) Then Return -1
                sIPAddress = r.Address()
                Return CInt(r.State)
            End Function

            ' -1 removes every reader.
            Public Sub NotifyReadersRemoval(iReaderID As Integer)
                ' ReadersFor returns a new list, so removing from m_Readers inside this loop does
                ' not disturb it.
                For Each r As cBaseRFIDClass In ReadersFor(iReaderID)
                    Dim rOld As cBaseRFIDClass = Nothing
                    ' If two callers remove the same reader at once, only the one whose TryRemove
                    ' succeeds detaches and disposes it.
                    If m_Readers.TryRemove(r.Info.iRFIDReaderID, rOld) Then
                        ' Detached before Dispose, so a disposed reader no longer raises
                        ' RFIDMessage through this manager.
                        RemoveHandler rOld.RFIDMessage, AddressOf ReaderMessage
                        rOld.Dispose()
                    End If
                Next
            End Sub

            ' A device (rfid_readers.mac_address = its serial number) dropped its stream: its readers report their link state now.
            Public Sub UpdateConnectedStatus(sSerialNumber As String)
                ' Returns at once without a database or a serial number; a Nothing table from the
                ' query ends it the same way.
                If m_db Is Nothing OrElse String.IsNullOrEmpty(sSerialNumber) Then Return
                Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT id FROM rfid_readers WHERE mac_address = @serial AND deleted_at IS NULL",
                                                             {m_db.NewDbParameter("@serial", DbType.String, sSerialNumber)})
                If dt Is Nothing Then Return
                For Each dr As DataRow In dt.Rows
                    ' Several rows may share a serial number. An id not held here gives an empty
                    ' list from ReadersFor and is passed over.
                    For Each r As cBaseRFIDClass In ReadersFor(CInt(dr("id")))
                        r.CheckConnection()
                    Next
                Next
            End Sub

            Public Sub NotifyReadersDisconnect(iReaderID As Integer)
                ' Stops the readers but keeps them in m_Readers, unlike NotifyReadersRemoval; -1
                ' stops every reader.
                For Each r As cBaseRFIDClass In ReadersFor(iReaderID)
                    r.Stop()
                Next
            End Sub

            Public Sub NotifyReaderToActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaPort As Integer, iSeconds As Integer)
                ' With -1 every reader actuates its relay; the gate flag, antenna port and seconds
                ' pass through unchanged.
                For Each r As cBaseRFIDClass In ReadersFor(iReaderID)
                    r.ActuateRelay(bOpenGate, iAntennaPort, iSeconds)
                Next
            End Sub

            ' The badges changed: the service sends every reader its badges again.
            Public Sub NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)
                ' Skipped when no reader is held.
                If m_Readers.Count > 0 Then RaiseEvent SetPersonelToMatch()
            End Sub

            Public Sub NotifyReaderThreadsToUpdatePersonel(lsBadges As List(Of RFIDUserInfo))
                For Each r As cBaseRFIDClass In m_Readers.Values
                    ' Each reader gets a new list holding only the badges whose iRFIDReaderId
                    ' equals its own id, or an empty list when none do.
                    r.Personel = lsBadges.FindAll(Function(u) u.iRFIDReaderId = r.Info.iRFIDReaderID)
                Next
            End Sub

            Public Sub NotifyReadersToDeleteActivities(iReaderId As Integer)
                For Each r As cBaseRFIDClass In ReadersFor(iReaderId)
                    ' Only a warning naming the reader type is sent through the reader's Message;
                    ' a type without a named member reads as UNKNOWN.
                    r.Message(LOG_TYPE.WARNING, "Deleting the activities kept on the reader needs a driver for " & GetReaderTypeName(r.Info.iTypeId) & " readers")
                Next
            End Sub

            Public Sub NotifyReaderToRestoreFactoryDefaults(iReaderId As Integer)
                For Each r As cBaseRFIDClass In ReadersFor(iReaderId)
                    r.Message(LOG_TYPE.WARNING, "Restoring factory defaults needs a driver for " & GetReaderTypeName(r.Info.iTypeId) & " readers")
                Next
            End Sub

            Private Function ReadersFor(iReaderID As Integer) As List(Of cBaseRFIDClass)
                ' The result is a new list, so callers may change m_Readers while walking it.
                Return m_Readers.Values.Where(Function(r) iReaderID = -1 OrElse r.Info.iRFIDReaderID = iReaderID).ToList
            End Function

            Public Sub CloseReaderThreads()
                ' Cleared first, so readers updated later by
                ' UpdateOrCreateReaderThreadsFromDatabase are not restarted.
                m_bStarted = False
                For Each r As cBaseRFIDClass In m_Readers.Values
                    r.Stop()
                Next
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Stops every reader, then removes and disposes them all through
                ' NotifyReadersRemoval(-1), before the global reference is released.
                CloseReaderThreads()
                NotifyReadersRemoval(-1)
                If g_cXPERFID Is Me Then g_cXPERFID = Nothing
            End Sub
        End Class

    End Module

End Namespace
