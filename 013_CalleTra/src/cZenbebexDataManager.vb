' Connects an external access-control system to the local database through a background sync
' object. StartWatchingTables builds a cZenbebexSyncClass from the stored settings and flags, and
' gives it the mapping and prefix methods as delegates. It then subscribes the base class's raise
' methods to the sync object's events and starts its thread. StopWatchingTables undoes this. While
' the sync object runs, the Update* requests only set flags on it under m_SyncClassLock.
' Transactions it reports are wrapped as ZenbebexTransaction, queued, and later turned back into
' badge activity or last-zone records by ProcessMessageQueueSoftwareEvent.
Imports System.Data.Common
Imports System.Windows.Forms
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports SMS
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Data manager whose work is done by a separate sync object that exists only between
''' StartWatchingTables and StopWatchingTables.
''' </summary>
Public Class ZenbebexDataManager
	Inherits DataManagerBase.cBaseDataManager

	''' <summary>
	''' Stays Nothing until StartWatchingTables and is set back to Nothing by StopWatchingTables, so
	''' every request method checks it before use.
	''' </summary>
	Private m_SyncClass As cZenbebexSyncClass = Nothing
	''' <summary>
	''' Guards both the replacement of m_SyncClass and every flag set on it, so a request never
	''' reaches a sync object that is being torn down.
	''' </summary>
	Private m_SyncClassLock As New Object

	Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
		Return modDataManagerEnums.DATAMANAGER_TYPE.Zenbebex
	End Function

	''' <summary>
	''' Reports success with a message and does not contact the remote system; connectivity is only
	''' exercised once settings are saved and the sync object runs.
	''' </summary>
	Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
		sErr = "Please save Data Manager to test connectivity"
		Return True
	End Function

	''' <summary>
	''' The base class stores the settings first, then a running sync object gets the same hashtable
	''' so new settings reach it without a restart.
	''' </summary>
	Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
		MyBase.SetSettings(ht, dbConn)
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing Then m_SyncClass.SetSettings(ht)
		End SyncLock
	End Sub

	''' <summary>
	''' Passes the current settings and the shared database connection to the setup form and returns
	''' whatever dialog result the form gives.
	''' </summary>
	Public Overrides Function ShowSettingsForm() As DialogResult
		Dim frmZenbebexDataManagerSetup As New frmZenbebexDataManager
		Return frmZenbebexDataManagerSetup.ShowZenbebexDataSetup(m_htSettings, g_dbConn)
	End Function

	''' <summary>
	''' Only raises a flag for the sync thread to act on later, and returns True even when no sync
	''' object exists and the request is dropped.
	''' </summary>
	Public Overrides Function UpdateTables(sender As Object) As Boolean
		RaiseLoggedEvent("Full Table Update Requested:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing Then m_SyncClass.FullSyncRequested = True
		End SyncLock
		Return True
	End Function

	''' <summary>
	''' Same pattern as UpdateTables, but raises the partial-sync flag.
	''' </summary>
	Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
		RaiseLoggedEvent("Partial Table Update Requested:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing Then m_SyncClass.PartialSyncRequested = True
		End SyncLock
		Return True
	End Function

	''' <summary>
	''' Logs "not enabled" only when a sync object exists but activity pulling is off; with no sync
	''' object nothing is logged and True is still returned.
	''' </summary>
	Public Overrides Function UpdateActivities(sender As Object) As Boolean
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing And m_bActivitiesFromDM Then
				RaiseLoggedEvent("Activity Update Requested:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
				m_SyncClass.ActivitySyncRequested = True
			ElseIf m_SyncClass IsNot Nothing And m_bActivitiesFromDM = False Then
				RaiseLoggedEvent("Activity Update Not Enabled:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
			End If
		End SyncLock
		Return True
	End Function

	''' <summary>
	''' Mirrors UpdateActivities, gated by the occupancy-pull setting instead of the activities
	''' setting.
	''' </summary>
	Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing And m_bPullOccupancy Then
				RaiseLoggedEvent("Occupancy Update Requested:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
				m_SyncClass.OccupancySyncRequested = True
			ElseIf m_SyncClass IsNot Nothing And m_bPullOccupancy = False Then
				RaiseLoggedEvent("Occupancy Update Not Enabled:  " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
			End If
		End SyncLock
		Return True
	End Function

	''' <summary>
	''' Also the handler for the sync object's send-activities event, so the sync thread triggers it
	''' too. The base send runs only while a sync object exists and holds the lock, so
	''' StopWatchingTables cannot clear the reference mid-send. Returns False when stopped.
	''' </summary>
	Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
		Dim bRetVal = False
		SyncLock m_SyncClassLock
			If m_SyncClass IsNot Nothing Then
				bRetVal = MyBase.SendXPressEntryActivitiesToDM(sender)
			End If
		End SyncLock
		Return bRetVal
	End Function

	''' <summary>
	''' Hands the activity to the sync object's queue, and both the result and sErr come from it;
	''' conn and trans are not used here.
	''' </summary>
	Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
		Return m_SyncClass.EnqueueActivity(obj, sErr)
	End Function

	''' <summary>
	''' The base watching starts first, then the sync object is built. The two mapping methods are
	''' passed as delegates so it can turn raw transactions into records. The prefix helpers are
	''' attached through the initializer before any handler or thread exists.
	''' </summary>
	Public Overrides Sub StartWatchingTables()
		MyBase.StartWatchingTables()
		SyncLock m_SyncClassLock
			m_SyncClass = New cZenbebexSyncClass(m_htSettings, m_bActivitiesToDM, m_bActivitiesFromDM, m_bPullOccupancy, g_dbConn, AddressOf GetDeletedRecords, AddressOf MapBadgeActivity, AddressOf MapUserLastZone) With {.GetExternalIDPrefix = AddressOf GetExternalIDPrefix, .RemoveDMPrefix = AddressOf RemoveDMPrefix}
			AddHandler m_SyncClass.RaiseActivitiesAddedEvent, AddressOf RaiseActivitiesAdded
			AddHandler m_SyncClass.RaiseBadgesUpdatedEvent, AddressOf RaiseBadgesUpdated
			AddHandler m_SyncClass.RaiseBadgesRemovedEvent, AddressOf RaiseBadgesRemoved
			AddHandler m_SyncClass.RaiseCompaniesUpdatedEvent, AddressOf RaiseCompaniesUpdated
			AddHandler m_SyncClass.RaiseCompaniesRemovedEvent, AddressOf RaiseCompaniesRemoved
			AddHandler m_SyncClass.RaiseDoorsUpdatedEvent, AddressOf RaiseDoorsUpdated
			AddHandler m_SyncClass.RaiseDoorsRemovedEvent, AddressOf RaiseDoorsRemoved
			AddHandler m_SyncClass.RaiseGroupsReadersUpdatedEvent, AddressOf RaiseGroupsReadersUpdated
			AddHandler m_SyncClass.RaiseGroupsReadersRemovedEvent, AddressOf RaiseGroupsReadersRemoved
			AddHandler m_SyncClass.RaiseGroupsUpdatedEvent, AddressOf RaiseGroupsUpdated
			AddHandler m_SyncClass.RaiseGroupsRemovedEvent, AddressOf RaiseGroupsRemoved
			AddHandler m_SyncClass.RaiseGroupsUsersUpdatedEvent, AddressOf RaiseGroupsUsersUpdated
			AddHandler m_SyncClass.RaiseGroupsUsersRemovedEvent, AddressOf RaiseGroupsUsersRemoved
			AddHandler m_SyncClass.RaiseloggedEvent, AddressOf RaiseLoggedEvent
			AddHandler m_SyncClass.RaisePicturesUpdatedEvent, AddressOf RaisePicturesUpdated
			AddHandler m_SyncClass.RaiseReadersUpdatedEvent, AddressOf RaiseReadersUpdated
			AddHandler m_SyncClass.RaiseReadersRemovedEvent, AddressOf RaiseReadersRemoved
			AddHandler m_SyncClass.RaiseSendActivitiesdEvent, AddressOf SendXPressEntryActivitiesToDM
			AddHandler m_SyncClass.RaiseTableStateChangedFromDataManagerEvent, AddressOf RaiseTableStateChangedFromDataManager
			AddHandler m_SyncClass.AddTransactionToMessageQueueEvent, AddressOf AddTransactionToMessageQueue
			AddHandler m_SyncClass.RaiseTimezoneIntervalsUpdatedEvent, AddressOf RaiseTimezoneIntervalsUpdated
			AddHandler m_SyncClass.RaiseTimezoneIntervalsRemovedEvent, AddressOf RaiseTimezoneIntervalsRemoved
			AddHandler m_SyncClass.RaiseTimezonesUpdatedEvent, AddressOf RaiseTimezonesUpdated
			AddHandler m_SyncClass.RaiseTimezonesRemovedEvent, AddressOf RaiseTimezonesRemoved
			AddHandler m_SyncClass.RaiseHolidaysUpdatedEvent, AddressOf RaiseHolidaysUpdated
			AddHandler m_SyncClass.RaiseHolidaysRemovedEvent, AddressOf RaiseHolidaysRemoved
			AddHandler m_SyncClass.RaiseUsersZonesUpdatedEvent, AddressOf RaiseUsersZonesUpdated
			AddHandler m_SyncClass.RaiseUsersZonesRemovedEvent, AddressOf RaiseUsersZonesRemoved
			AddHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf RaiseUsersLastZoneUpdated
			AddHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf RaiseUsersUpdated
			AddHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
			AddHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
			AddHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved
			AddHandler m_SyncClass.RaiseUDFsUpdatedEvent, AddressOf RaiseUDFsUpdated
			AddHandler m_SyncClass.RaiseUDFsRemovedEvent, AddressOf RaiseUDFsRemoved

			' The thread starts only after every handler is attached, so no event raised by the
			' sync loop can fire before its subscriber is in place.
			m_SyncClass.StartThread()
		End SyncLock
	End Sub

	''' <summary>
	''' The thread is stopped before handlers are detached, so events raised during shutdown still
	''' reach their subscribers.
	''' </summary>
	Public Overrides Sub StopWatchingTables()
		If m_SyncClass IsNot Nothing Then
			m_SyncClass.StopThread()
			RemoveHandler m_SyncClass.RaiseActivitiesAddedEvent, AddressOf RaiseActivitiesAdded
			RemoveHandler m_SyncClass.RaiseBadgesUpdatedEvent, AddressOf RaiseBadgesUpdated
			RemoveHandler m_SyncClass.RaiseBadgesRemovedEvent, AddressOf RaiseBadgesRemoved
			RemoveHandler m_SyncClass.RaiseCompaniesUpdatedEvent, AddressOf RaiseCompaniesUpdated
			RemoveHandler m_SyncClass.RaiseCompaniesRemovedEvent, AddressOf RaiseCompaniesRemoved
			RemoveHandler m_SyncClass.RaiseDoorsUpdatedEvent, AddressOf RaiseDoorsUpdated
			RemoveHandler m_SyncClass.RaiseDoorsRemovedEvent, AddressOf RaiseDoorsRemoved
			RemoveHandler m_SyncClass.RaiseGroupsReadersUpdatedEvent, AddressOf RaiseGroupsReadersUpdated
			RemoveHandler m_SyncClass.RaiseGroupsReadersRemovedEvent, AddressOf RaiseGroupsReadersRemoved
			RemoveHandler m_SyncClass.RaiseGroupsUpdatedEvent, AddressOf RaiseGroupsUpdated
			RemoveHandler m_SyncClass.RaiseGroupsRemovedEvent, AddressOf RaiseGroupsRemoved
			RemoveHandler m_SyncClass.RaiseGroupsUsersUpdatedEvent, AddressOf RaiseGroupsUsersUpdated
			RemoveHandler m_SyncClass.RaiseGroupsUsersRemovedEvent, AddressOf RaiseGroupsUsersRemoved
			RemoveHandler m_SyncClass.RaiseloggedEvent, AddressOf RaiseLoggedEvent
			RemoveHandler m_SyncClass.RaisePicturesUpdatedEvent, AddressOf RaisePicturesUpdated
			RemoveHandler m_SyncClass.RaiseReadersUpdatedEvent, AddressOf RaiseReadersUpdated
			RemoveHandler m_SyncClass.RaiseReadersRemovedEvent, AddressOf RaiseReadersRemoved
			RemoveHandler m_SyncClass.RaiseSendActivitiesdEvent, AddressOf SendXPressEntryActivitiesToDM
			RemoveHandler m_SyncClass.RaiseTableStateChangedFromDataManagerEvent, AddressOf RaiseTableStateChangedFromDataManager
			RemoveHandler m_SyncClass.RaiseTimezoneIntervalsUpdatedEvent, AddressOf RaiseTimezoneIntervalsUpdated
			RemoveHandler m_SyncClass.RaiseTimezoneIntervalsRemovedEvent, AddressOf RaiseTimezoneIntervalsRemoved
			RemoveHandler m_SyncClass.RaiseTimezonesUpdatedEvent, AddressOf RaiseTimezonesUpdated
			RemoveHandler m_SyncClass.RaiseTimezonesRemovedEvent, AddressOf RaiseTimezonesRemoved
			RemoveHandler m_SyncClass.RaiseHolidaysUpdatedEvent, AddressOf RaiseHolidaysUpdated
			RemoveHandler m_SyncClass.RaiseHolidaysRemovedEvent, AddressOf RaiseHolidaysRemoved
			RemoveHandler m_SyncClass.RaiseUsersZonesUpdatedEvent, AddressOf RaiseUsersZonesUpdated
			RemoveHandler m_SyncClass.RaiseUsersZonesRemovedEvent, AddressOf RaiseUsersZonesRemoved
			RemoveHandler m_SyncClass.RaiseUsersLastZoneUpdatedEvent, AddressOf RaiseUsersLastZoneUpdated
			RemoveHandler m_SyncClass.RaiseUsersUpdatedEvent, AddressOf RaiseUsersUpdated
			RemoveHandler m_SyncClass.RaiseUsersRemovedEvent, AddressOf RaiseUsersRemoved
			RemoveHandler m_SyncClass.RaiseZonesUpdatedEvent, AddressOf RaiseZonesUpdated
			RemoveHandler m_SyncClass.RaiseZonesRemovedEvent, AddressOf RaiseZonesRemoved

			' Clearing the reference under the lock makes request methods see either the running
			' sync object or Nothing, never a half-detached one.
			SyncLock m_SyncClassLock
				m_SyncClass = Nothing
			End SyncLock
		End If
		' The base class stops last, after the sync object is gone.
		MyBase.StopWatchingTables()
	End Sub

	''' <summary>
	''' Turns a queued software event back into a record. Activities-from-DM takes precedence over
	''' occupancy. When neither is enabled, bd is left unchanged and True is still returned. All
	''' cache hashtables are passed as Nothing, so every ID is resolved by a database query on conn.
	''' </summary>
	Public Overrides Function ProcessMessageQueueSoftwareEvent(obj As Object, ByRef bd As BaseData, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
		Dim vt As ZenbebexTransaction = DeserializeSoftwareEventObject(obj)
		If m_bActivitiesFromDM Then
			bd = MapBadgeActivity(vt, Nothing, Nothing, Nothing, Nothing, conn)
		ElseIf m_bPullOccupancy Then
			bd = MapUserLastZone(vt, Nothing, Nothing, conn)
		End If
		Return True
	End Function

	''' <summary>
	''' Handler for the sync object's transaction event. It snapshots the Transaction into a
	''' serializable ZenbebexTransaction and queues it, passing whether it carries a nonzero history
	''' ID. A failed insert is logged and the transaction is not retried here.
	''' </summary>
	Private Sub AddTransactionToMessageQueue(t As Transaction)
		Dim sErr As String = ""
		Dim vt As ZenbebexTransaction = New ZenbebexTransaction(t)
		If Not InsertSoftwareEventObjectIntoMessageQueue(vt, sErr, vt.iTransID <> 0) Then
			RaiseLoggedEvent("Failed to insert Zenbebex transaction into Message Queue: " & sErr, LOG_TYPE.ERROR)
		End If
	End Sub

	''' <summary>
	''' Each local ID is taken from the matching hashtable when the caller supplies one that holds
	''' the key; otherwise it is looked up in the database. Users, readers and zones match on
	''' external_id with the prefix prepended. For example, prefix "ZB_" and cardholder 42 give a
	''' lookup of "ZB_42". Badges match on the raw card number without a prefix. Returns Nothing
	''' when vt is Nothing.
	''' </summary>
	Public Function MapBadgeActivity(vt As ZenbebexTransaction, htUsers As Hashtable, htBadge As Hashtable, htReader As Hashtable, htZone As Hashtable, conn As DbConnection) As BaseData
		Dim badgeActivity As BadgeActivityData = Nothing
		If vt Is Nothing = False Then
			' These -1 defaults are overwritten on every path below, so the values that reach the
			' record come from a hashtable or from GetIDFromField.
			Dim iUserId As Integer = -1
			Dim iBadgeId As Integer = -1
			Dim iReaderId As Integer = -1
			Dim iZoneEndId As Integer = -1
			If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(vt.iCardholderID) Then
				iUserId = htUsers(vt.iCardholderID)
			Else
				iUserId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vt.iCardholderID, "users", "external_id", 1, False, conn, Nothing, False)
			End If
			If htBadge IsNot Nothing AndAlso htBadge.ContainsKey(vt.sCardNo) Then
				iBadgeId = htBadge(vt.sCardNo)
			Else
				iBadgeId = g_dbConn.GetIDFromField(vt.sCardNo, "badges", "badge_no", 1, False, conn, Nothing, False)
			End If
			If htReader IsNot Nothing AndAlso htReader.ContainsKey(vt.iDeviceID) Then
				iReaderId = htReader(vt.iDeviceID)
			Else
				iReaderId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vt.iDeviceID, "readers", "external_id", 1, False, conn, Nothing, False)
			End If
			If htZone IsNot Nothing AndAlso htZone.ContainsKey(vt.iAreaID) Then
				iZoneEndId = htZone(vt.iAreaID)
			Else
				iZoneEndId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vt.iAreaID, "zones", "external_id", 1, False, conn, Nothing, False)
			End If

			' The transaction history ID becomes external_id and the user name is built as "Last,
			' First". ToUniversalTime treats an Unspecified-kind timestamp as local time, so the
			' stored time assumes the transaction time is local to this machine.
			badgeActivity = New BadgeActivityData With {
				.external_id = vt.iTransID,
				.user_id = iUserId,
				.user_name = vt.sLastName & ", " & vt.sFirstName,
				.badge_id = iBadgeId,
				.badge_no = vt.sCardNo,
				.zone_end_id = iZoneEndId,
				.zone_end_name = vt.sAreaName,
				.reader_id = iReaderId,
				.reader_name = vt.sDeviceName,
				.entry_granted = vt.bAccessGranted,
				.timestamp = vt.timestamp.ToUniversalTime()
			}
		End If
		Return badgeActivity
	End Function

	''' <summary>
	''' Produces a record only for granted transactions with a cardholder ID of 1 or more; denied
	''' transactions, Nothing and IDs below 1 all return Nothing. Reader and zone IDs use the same
	''' cache-then-database lookup as MapBadgeActivity.
	''' </summary>
	Public Function MapUserLastZone(vt As ZenbebexTransaction, htReader As Hashtable, htZone As Hashtable, conn As DbConnection) As BaseData
		Dim userLastZone As UserLastZoneData = Nothing
		If vt IsNot Nothing AndAlso vt.bAccessGranted Then
			' Cardholder IDs below 1 cannot form a valid prefixed external_id, so these
			' transactions produce no zone update.
			If vt.iCardholderID < 1 Then Return Nothing

			Dim iReaderId As Integer = -1
			Dim iZoneEndId As Integer = -1
			If htReader IsNot Nothing AndAlso htReader.ContainsKey(vt.iDeviceID) Then
				iReaderId = htReader(vt.iDeviceID)
			Else
				iReaderId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vt.iDeviceID, "readers", "external_id", 1, False, conn, Nothing, False)
			End If
			If htZone IsNot Nothing AndAlso htZone.ContainsKey(vt.iAreaID) Then
				iZoneEndId = htZone(vt.iAreaID)
			Else
				iZoneEndId = g_dbConn.GetIDFromField(GetExternalIDPrefix() & vt.iAreaID, "zones", "external_id", 1, False, conn, Nothing, False)
			End If

			' The prefixed cardholder ID matches the external_id format used for user lookups in
			' MapBadgeActivity, so the record ties back to the same user. The current-zone and
			' last-seen times are the same instant.
			userLastZone = New UserLastZoneData With {
				.external_id = GetExternalIDPrefix() & vt.iCardholderID,
				.current_zone_id = iZoneEndId,
				.current_zone_timestamp = vt.timestamp.ToUniversalTime(),
				.last_seen_timestamp = vt.timestamp.ToUniversalTime(),
				.last_seen_reader_id = iReaderId
			}
		End If
		Return userLastZone
	End Function
End Class

''' <summary>
''' Marked Serializable because instances are written into the message queue by
''' InsertSoftwareEventObjectIntoMessageQueue and read back by DeserializeSoftwareEventObject.
''' </summary>
<Serializable()>
Public Class ZenbebexTransaction
	''' <summary>
	''' Only the high transaction code is compared against these values, and only ACCESS_GRANTED
	''' sets bAccessGranted.
	''' </summary>
	Public Enum TRANSACTION_HI
		ACCESS_GRANTED = 1
		ACCESS_DENIED = 2
	End Enum

	Public bAccessGranted As Boolean = False
	Public iCardholderID As Integer
	Public sFirstName As String
	Public sLastName As String
	Public iAreaID As Integer
	Public sAreaName As String
	Public iDeviceID As Integer
	Public sDeviceName As String
	Public iCardReadData As Integer
	Public sCardNo As String
	Public iMessageType As Integer
	Public timestamp As DateTime
	Public iTransID As Integer
	Public transCodeCaption As String
	Public transCodeHi As Integer
	Public transCodeID As Integer
	Public transCodeLow As Integer

	''' <summary>
	''' Copies the cardholder, area, device, card and transaction-code details into plain fields, so
	''' the queued object no longer depends on the original Transaction graph. Each nested object is
	''' read directly, so the constructor expects all of them to be present.
	''' </summary>
	Public Sub New(t As Transaction)
		Dim holder As Cardholder = t.cardholder
		iCardholderID = holder.cardholderID
		sFirstName = holder.firstname
		sLastName = holder.lastname
		Dim transArea As Area = t.area
		iAreaID = transArea.areaID
		sAreaName = transArea.caption
		Dim transDevice As Device = t.device
		iDeviceID = transDevice.deviceID
		sDeviceName = transDevice.caption
		iCardReadData = t.cardReadData
		sCardNo = t.encodedID
		iMessageType = t.SPMessageType
		timestamp = t.TransactionDateTime
		iTransID = t.TrnHisID

		Dim transCode As TransactionCode = t.TransactionCode
		transCodeCaption = transCode.caption
		transCodeHi = transCode.TransactionCodeHi
		' Any high code other than 1, including ACCESS_DENIED, leaves bAccessGranted at its
		' default False.
		If transCodeHi = TRANSACTION_HI.ACCESS_GRANTED Then
			bAccessGranted = True
		End If
	End Sub

End Class
