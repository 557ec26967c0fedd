Imports System.Data.Common
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml.Serialization
Imports Ralvaria.Models
Imports Ralvaria.MessageQueue
Imports Ralvaria.MessageQueue.QueuedService
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public MustInherit Class cBaseDataManager : Implements IDataManager

#Region "Datamanager Properties"

	Protected m_DMGuid As Guid = Guid.Empty ' The Guid representing the datamanager

	''' <summary>
	''' Shared, so it cannot be overridden; a derived class hides it with its own Shared member, and
	''' callers get the version of the type they name.
	''' </summary>
	Public Shared Function SupportsCustomSync() As Boolean
		Return False
	End Function

	''' <summary>
	''' Handles the loading of assemblies needed by the datamanagers.
	''' </summary>
	''' <param name="sender">The object that sent the event to this event handler.</param>
	''' <param name="args">The arguments of the currently expanding assembly.</param>
	''' <returns>The loaded assembly.</returns>
	Protected Function OnAssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
		' Stays Nothing unless a file is found and loaded; returning Nothing tells the runtime
		' this handler could not resolve the assembly.
		Dim loadedAssembly As Assembly = Nothing 'This variable will be the reference to the instance, which we will use to load the required functions etc...
		Dim apn As New AssemblyName(args.Name) 'This entity is used to find the name of the assembly and the version number.
		Try
			'Determine whether the bitness of this process is 64 bit
			Dim bIs64Bit As Boolean = System.Environment.Is64BitProcess
			Dim sPath As String = ""
			Dim sDir As String = ""
			' With a debugger attached, plugins are looked up in the source tree's build output;
			' otherwise they are looked up in the installed DataManagers folder.
			If Debugger.IsAttached Then
				' 64-bit debug output sits one folder deeper (bin\x64\Debug rather than
				' bin\Debug), so the path climbs one extra level.
				If bIs64Bit Then
					sDir = modGeneral.GetApplicationExecutablePath() & "..\..\..\..\XPressEntryServicesHost\DataManager\"
				Else
					sDir = modGeneral.GetApplicationExecutablePath() & "..\..\..\XPressEntryServicesHost\DataManager\"
				End If
			Else
				sDir = modGeneral.GetApplicationExecutablePath() & "DataManagers\"
			End If

			Select Case apn.Name
				Case "PaxtonDatamanagerPlugin"
					If Debugger.IsAttached Then
						sPath = sDir & "Paxton\PaxtonDatamanagerPlugin\bin\release\PaxtonDataManagerPlugin.dll"
					Else
						sPath = sDir & "Paxton Plugin\PaxtonDataManagerPlugin.dll"
					End If
				Case "CalleTra"
					If Debugger.IsAttached Then
						sPath = sDir & "Zenbebex\bin\release\CalleTra.dll"
					Else
						sPath = sDir & "Zenbebex Plugin\CalleTra.dll"
					End If
				Case "CCURE9000DataManagerPlugin"
					If Debugger.IsAttached Then
						sPath = sDir & "CCURE9000\CCURE9000DataManagerPlugin\bin\release\CCURE9000DataManagerPlugin.dll"
					Else
						sPath = sDir & "CCURE9000 Plugin\CCURE9000DataManagerPlugin.dll"
					End If
				Case "OnGuardDataManagerPlugin"
					If Debugger.IsAttached Then
						sPath = sDir & "OnGuard\OnGuardDataManagerPlugin\bin\release\OnGuardDataManagerPlugin.dll"
					Else
						sPath = sDir & "OnGuard Plugin\OnGuardDataManagerPlugin.dll"
					End If
				Case "GenetecDataManagerPlugin"
					If Debugger.IsAttached Then
						sPath = sDir & "Genetec\GenetecDataManagerPlugin\bin\release\GenetecDataManagerPlugin.dll"
					Else
						sPath = sDir & "Genetec Plugin\GenetecDataManagerPlugin.dll"
					End If
				Case "CCURE9000RESTDataManagerPlugin"
					If Debugger.IsAttached Then
						sPath = sDir & "CCURE9000REST\CCURE9000RESTDataManagerPlugin\bin\release\CCURE9000RESTDataManagerPlugin.dll"
					Else
						sPath = sDir & "CCURE9000REST Plugin\CCURE9000RESTDataManagerPlugin.dll"
					End If
				Case "Azure.Storage.Blobs"
					If Debugger.IsAttached Then
						sPath = sDir & "Bluvision\bin\Release\Azure.Storage.Blobs.dll"
					Else
						sPath = sDir & "Bluvision Plugin\Azure.Storage.Blobs.dll"
					End If
				' Requests for the GMS_Gate.XmlSerializers assembly are answered with
				' GMS_GATE.dll.
				Case "GMS_Gate.XmlSerializers"
					If Debugger.IsAttached Then
						sPath = sDir & "PacomGMS\references\GMS_GATE.dll"
					Else
						sPath = sDir & "PACOM Plugin\GMS_GATE.dll"
					End If
				' Any other name is looked up in the folder of this data manager's own type, under
				' the requested assembly name.
				Case Else
					Dim dmType As modDataManagerEnums.DATAMANAGER_TYPE = GetDataManagerType()
					Dim sDMName As String = ""
					Select Case dmType
						Case modDataManagerEnums.DATAMANAGER_TYPE.AEOS
							If Debugger.IsAttached Then
								sDMName = "AEOS"
							Else
								sDMName = "AEOS Nedap"
							End If
						Case modDataManagerEnums.DATAMANAGER_TYPE.BOSCH_5_ACE
							If Debugger.IsAttached Then
								sDMName = "Bosch5"
							Else
								sDMName = "Bosch 5 ACE"
							End If
						' The folder name comes from the enum name: "A_B" becomes "AB" in debug
						' and "A B Plugin" when installed. AEOS and Bosch 5 ACE do not follow that
						' pattern, so they are listed above.
						Case Else
							If Debugger.IsAttached Then
								sDMName = dmType.ToString().Replace("_", "")
							Else
								sDMName = dmType.ToString().Replace("_", " ")
							End If
					End Select

					Dim sSubDir As String = ""
					If Debugger.IsAttached Then
						If bIs64Bit Then
							sSubDir = sDMName & "\bin\x64\Debug"
						Else
							sSubDir = sDMName & "\bin\Debug"
						End If
					Else
						sSubDir = sDMName & " Plugin"
					End If
					sPath = Path.Combine(Path.Combine(sDir, sSubDir), apn.Name & ".dll")
			End Select

			If Not String.IsNullOrEmpty(sPath) Then
				DatabaseLogger.AddToDatabaseLog("Assembly Path to Resolve: " & sPath, LOG_TYPE.INFORMATION, LOG_SOURCE.Data_Manager)

				' A missing file is not an error here; the resolver returns Nothing and the load
				' fails as it would without this handler.
				If File.Exists(sPath) Then
					loadedAssembly = Assembly.LoadFrom(sPath)
				Else
					loadedAssembly = Nothing
				End If

				If loadedAssembly Is Nothing Then
					Dim nullMessage As String = String.Format("The assembly resolver was UNABLE to locate the specified assembly: {0}", sPath)
					If Environment.UserInteractive Then
						Console.WriteLine(nullMessage)
					End If
				Else
					Dim passingMessage As String = String.Format("The assembly resolver was able to locate the specified assembly: {0}", sPath)
					If Environment.UserInteractive Then
						Console.WriteLine(passingMessage)
					End If
				End If
			End If
		Catch ex As Exception
			Console.WriteLine("An exception was caught trying to locate a specified assembly: {0}. Description {1}", args.Name, ex.Message)
		End Try

		Return loadedAssembly
	End Function

#End Region

#Region "Init the Data Manager"

	Public Sub New()
		' Each instance registers its own handler, so with several data managers alive every one
		' of them is asked to resolve a failed load.
		AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
	End Sub

#End Region

#Region "DB"

	Protected m_sLastDMActivity As String = ""
	' The last activity performed by the Datamanager.  This is the last success value.

	Protected m_sLastUpdate As String = ""
	' The last update performed by the Datamanager.  This is the last success value.

	Private m_sDMPrefix As String = ""
	' Optional prefix to the Datamanager so that we can limit which Ecentral records are updated/removed/added.

	''' <summary>
	''' If the datamanager does muster differently, it keeps track of whether it uses muster for mustering or activities.  By default everything is an activity.
	''' </summary>
	Private m_bConvertActToMuster As Boolean = False
	' Indicates if Activities need to be converted to muster activities when received from the datamanager.

	Protected m_iSoftwareRetryCount As Integer = 5
	' Default set to try 5 times on a failed software event.
	Protected m_iDaysBetweenSoftwareEventCleanup As Integer = 2
	' Default set to delete successful events from software events table after this many days.
	Protected m_bDeleteSoftwareEvents As Boolean = True
	' Set to TRUE (by Default) if the data manager should DELETE software events after processing them.

#End Region

#Region "Custom Fields"

	Protected m_oUDFLock As New Object
	Protected Udfs As New Hashtable

#End Region

#Region "MSMQ"

	Protected m_bEnableMSMQ As Boolean = False
	' Set to true when a data manager supports message queuing.
	Private m_iEventProcessingLoopLimit As Integer = 10 ' The maximum number of events to process at a time.
	''' <summary>
	''' Local private MSMQ queue ("." is the local machine).
	''' </summary>
	Protected m_sMessageQueueName As String = ".\Private$\DataManagerEvent"
	' The name of the message queue to transmit to.
	Private m_bQueueUsingLists As Boolean = False ' Indicates whether we should wait to process events (use lists).

#End Region

#Region "Events/Objects"

	''' <summary>
	''' The number of times the base datamanager will attempt to send activities to Ecentral if the timestamps indicate that the record should be updated.
	''' </summary>
	Protected m_iRetrySendActivitiesCount As Integer = 0

	''' <summary>
	''' A default value exists for new datamanagers until they properly synchronize the outside zone ID for their system.
	''' </summary>
	Protected m_iDefaultOutsideZoneIDForOccupancy As Integer = -1

	''' <summary>
	''' A default value exists for new datamanagers until they properly synchronize the User Profile ID for their system
	''' </summary>
	Protected m_iDefaultUserProfileID As Integer = -1

#End Region

#Region "Software Events"

	Protected Friend objProcessSoftwareEventsLock As New Object ' Locks processing events.

#End Region

	Private s_additionalEntropy As Byte() = {0, 0, 0, 0, 0, 0} ' Placeholder entropy bytes

	''' <summary>
	''' Unquoted IDs that parse as a decimal are written back in invariant form, e.g. " -7 " becomes
	''' -7. Anything else is quoted with embedded quotes doubled, e.g. 1,000 becomes '1,000' (no
	''' thousands separator is allowed) and O'Neil becomes 'O''Neil'.
	''' </summary>
	Private Shared Function FormatParentIDLiteral(sID As String, bQuote As Boolean) As String
		If Not bQuote Then
			Dim dVal As Decimal
			If Decimal.TryParse(sID, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, dVal) Then
				Return dVal.ToString(CultureInfo.InvariantCulture)
			End If
		End If
		Return "'" & sID.Replace("'", "''") & "'"
	End Function

#Region "Datamanager Enable MSMQ"
	Private Sub MessageQueueLoggedEvent(sVal As String, lvl As LOG_TYPE, src As LOG_SOURCE)
		Me.RaiseLoggedEvent(sVal, lvl)
	End Sub

	Protected Sub StartMessageQueue()
		' Any running processor is torn down first, so a restart never leaves two processors
		' reading the same queue.
		Me.StopMessageQueue()

		Dim t As Type = Me.GetType
		' Determine if we should be using message queue lists.
		If t.GetMethod("ProcessMessageQueueSoftwareEventList") IsNot Nothing Then
			If t.GetMethod("ProcessMessageQueueSoftwareEventList").DeclaringType IsNot GetType(cBaseDataManager) Then
				Me.m_bQueueUsingLists = True
			Else
				Me.m_bQueueUsingLists = False
			End If
		End If

		If (Me.msgQProcessor Is Nothing) Then
			Me.msgQProcessor = New DataManagerMessageQueueHandler(Me.m_sMessageQueueName, Me.m_bQueueUsingLists, Me.g_dbConn, AddressOf Me.MessageQueueLoggedEvent, Me)
			AddHandler Me.msgQProcessor.MessageProcessingDone, AddressOf MessageProcessingDoneHandler
		Else
			Me.msgQProcessor.DBObject = Me.g_dbConn
			Me.msgQProcessor.MultipleProcessing = Me.m_bQueueUsingLists
		End If
		Me.msgQProcessor.Start()
	End Sub

	''' <summary>
	''' Items that are not BaseData are dropped. The change event is still raised when nothing is
	''' left, with an empty list.
	''' </summary>
	Private Sub MessageProcessingDoneHandler(sender As Object, e As DataProcessedEventArgs)
		If (e IsNot Nothing) AndAlso (e.lstData IsNot Nothing) Then
			Dim lstNotify As New List(Of BaseData)
			For Each obj As Object In CType(e.lstData, List(Of Object))
				If TypeOf obj Is BaseData Then
					lstNotify.Add(CType(obj, BaseData))
				End If
			Next
			RaiseMessageQueueDataChanged(lstNotify)
		End If
	End Sub

	Protected Sub StopMessageQueue()
		If (Me.msgQProcessor IsNot Nothing) Then
			' The processor is stopped before the handler is removed and it is disposed, so a
			' batch finishing during shutdown can still report.
			Me.msgQProcessor.Stop()
			RemoveHandler msgQProcessor.MessageProcessingDone, AddressOf MessageProcessingDoneHandler
			Me.msgQProcessor.Dispose()
			Me.msgQProcessor = Nothing
		End If
	End Sub

#End Region

#Region "Database Needed Things"

	''' <summary>
	''' Retrieves a table as a Hashtable.
	''' </summary>
	''' <param name="sTable">The table to retrieve.</param>
	''' <param name="sKeyName">The name of the key to use for the table.</param>
	''' <param name="bCheckKeyNullOrBlank">True if records that have the key name NULL OR blank should get returned.</param>
	''' <param name="conn">Optional param that provides a connection to check deleted records from.</param>
	''' <param name="trans">Optional param that indicates a transaction within which this function should load.</param>
	''' <returns>The hashtable of data from the table with the Key name as the Hashtable Key and the Ecentral ID as the value.</returns>
	Public Function GetTableMappingsIntoHashTable(sTable As String, Optional sKeyName As String = "external_id", Optional bCheckKeyNullOrBlank As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Hashtable Implements IDataManager.GetTableMappingsIntoHashTable
		' sTable and sKeyName are placed into the SQL text as they stand, so they must be actual
		' table and column names. Rows always need a non-null external_id, even when sKeyName is
		' another column.
		Dim htTableRows As New Hashtable
		Dim sSql = "SELECT id, " & sKeyName & " from " & sTable & " where external_id IS NOT NULL and deleted_at IS NULL"
		Dim sErr As String = ""
		If bCheckKeyNullOrBlank Then
			sSql &= " AND (" & sKeyName & " IS NOT NULL AND " & sKeyName & " <> '')"
		End If
		' On a failed query the error is logged and an empty table is returned.
		Dim dRows = g_dbConn.GetDataRowsBySQL(sSql, conn, trans, sErr)	'bd-1031: add transaction to query
		If dRows Is Nothing Then
			RaiseLoggedEvent("Error Getting Lookup Table for " & sTable & "(" & sKeyName & ")" & vbCrLf & sErr, LOG_TYPE.ERROR)
		Else
			For Each drRow As DataRow In dRows
				' A null key is stored under "" and a null id as -1. With duplicate keys the last
				' row read wins.
				htTableRows(NullToString(drRow(sKeyName), "")) = NullToInteger(drRow("id"), -1)
			Next
		End If

		Return htTableRows
	End Function

#End Region

#Region "Base Data Manager Sync"
	''' <summary>
	''' Does anything the data manager needs to after a local user has been created.
	''' </summary>
	''' <param name="iUserID">The ID of the newly created user.</param>
	Public Overridable Sub LocalUserCreated(iUserID As Integer) Implements IDataManager.LocalUserCreated
	End Sub

	''' <summary>
	''' Gets the fields that are used on the site that should be synchronized into particular tables.  This should
	''' be from 2...End of the table.
	''' </summary>
	''' <param name="lst">The particular table that is going to be checked.</param>
	''' <returns>A string listing of fields that are only changed on the Ecentral system.</returns>
	Public Overridable Function GetTableDataFields(lst As modDataManagerEnums.LISTS) As List(Of String) Implements IDataManager.GetTableDataFields
		Return New List(Of String)
	End Function

	''' <summary>
	''' Optional function for APIs that allow the datamanager to obtain the C# object that represent a single table's data.
	''' The list of this object should be returned.  
	''' </summary>
	''' <remarks>
	''' Also, the C# object often does not have the same fields as the database table, so when the preset datamanager
	''' is created, you just add valid names to the ALLOWED_FIELDS array, and the UpdateSingleTable function will take
	''' care of converting the C# object into the database table in the background.
	''' 
	''' The only limit to this approach is that currently the 
	''' UpdateSingleTable function is based on a company/user element, so for example, the VigilantDatamanager currently
	''' cannot use this approach since the "GetSoftwareEvents" call is entirely different - it gets ALL events regardless
	''' of the company or user ID.  For things like proximityLogEvents, alarmPoints, schedules ,it works great since they
	''' always are based on a company/user ID (or company/user/confederate), so the UpdateSingleTable function can attack
	''' those without problems.
	''' 
	''' If you have to override ANY of the sync methods like UpdateTables, UpdateActivities etc..., then you have to use
	''' C# to object --> Database table to be able to map things properly.
	''' </remarks>
	Public Overridable Function GetGenericAPIData(sTable As String, Optional ByRef sErr As String = "") As List(Of BaseData) Implements IDataManager.GetGenericAPIData
		Return New List(Of BaseData)()
	End Function

	''' <summary>
	''' The base version reports success while setting sErr, so custom syncs over unimplemented
	''' tables do not stop the loop.
	''' </summary>
	Public Overridable Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean Implements IDataManager.UpdateSingleTable
		sErr = "Not Implemented"
		Return True
	End Function

	Public Overridable Function UpdateActivities(sender As Object) As Boolean Implements IDataManager.UpdateActivities
		RaiseLoggedEvent("UNIMPLEMENTED UpdateActivities FUNCTION CALLED", LOG_TYPE.ERROR)
		Return False
	End Function

	Public Overridable Function UpdatePartialTables(sender As Object) As Boolean Implements IDataManager.UpdatePartialTables
		RaiseLoggedEvent("UNIMPLEMENTED UpdatePartialTables FUNCTION CALLED", LOG_TYPE.ERROR)
		Return False
	End Function

	Public Overridable Function UpdateTables(sender As Object) As Boolean Implements IDataManager.UpdateTables
		RaiseLoggedEvent("UNIMPLEMENTED UpdateTables FUNCTION CALLED", LOG_TYPE.ERROR)
		Return False
	End Function

	Public Overridable Function UpdateCustomTables(sender As Object) As Boolean Implements IDataManager.UpdateCustomTables
		Dim bRet As Boolean = False
		' With no custom tables the result is False.
		If m_lstCustomSyncTables Is Nothing OrElse m_lstCustomSyncTables.Count = 0 Then
			RaiseLoggedEvent("NO CUSTOM TABLES SPECIFIED", LOG_TYPE.ERROR)
		Else
			Dim sErr As String = ""
			' Shared across all tables and passed ByRef, so each table's sync can pass data on to
			' the next one.
			Dim oPreviousSyncData As Object = Nothing
			For Each tbl As CustomSyncTable In m_lstCustomSyncTables
				bRet = UpdateSingleTable(sender, tbl.iDMTable, tbl.bPartial, sErr, oPreviousSyncData)
				If Not bRet Then
					RaiseLoggedEvent("Custom Table Error In " & tbl.iDMTable.ToString() & " " & sErr, LOG_TYPE.ERROR)
					' Stops at the first failing table. The return value is the result of the last
					' table attempted.
					Exit For
				End If
			Next
		End If
		RaiseLoggedEvent("Custom Sync Finished Running Now : " & Now.ToLongTimeString(), LOG_TYPE.ACTIONS)
		Return bRet
	End Function

	Public Overridable Function UpdateOccupancy(sender As Object) As Boolean Implements IDataManager.UpdateOccupancy
		RaiseLoggedEvent("UpdateOccupancy is not implemented by the data manager", LOG_TYPE.ERROR)
		Return False
	End Function

	''' <summary>
	''' Returns the database rows whose external_id is not among lstData's IDs. Each result carries
	''' only external_id. If the query fails, an empty list comes back, so nothing is treated as
	''' deleted.
	''' </summary>
	Public Overridable Function GetDeletedRecords(sTable As String, lstData As List(Of BaseData), Optional bCheckDeletedAt As Boolean = True, Optional conn As DbConnection = Nothing) As List(Of BaseData)
		Dim lstDeleted As New List(Of BaseData)

		Dim sSql As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' "
		If m_sDMPrefix <> "" Then
			' The escaped underscore matches a literal "_", so only IDs of the form PREFIX_... are
			' checked.
			sSql &= " AND external_id LIKE '" & m_sDMPrefix & "\_%' ESCAPE '\'"
		End If
		If bCheckDeletedAt Then
			sSql &= "AND deleted_at IS NULL "
		End If
		RaiseLoggedEvent("DB Query for deleted records: " & sSql, LOG_TYPE.DEBUG)
		Dim ht As New HashSet(Of String)
		Dim drs = g_dbConn.GetDataRowsBySQL(sSql, conn)
		If drs IsNot Nothing Then
			For Each ba In lstData
				If ba IsNot Nothing Then
					If Not String.IsNullOrWhiteSpace(ba.external_id) Then
						' Incoming IDs are compared in their stored, prefixed form. The prefix is
						' added only when it is missing, so IDs already carrying it are not
						' prefixed twice.
						If Not String.IsNullOrEmpty(m_sDMPrefix) AndAlso Not ba.external_id.StartsWith(GetExternalIDPrefix()) Then
							ht.Add(GetExternalIDPrefix() & ba.external_id)
						Else
							ht.Add(ba.external_id)
						End If
					End If
				End If
			Next
			For Each dr As DataRow In drs
				' The comparison is case-sensitive and exact, so IDs that differ only in case or
				' whitespace count as deleted.
				If Not ht.Contains(CType(dr("external_id"), String)) Then
					Dim ba As New BaseData
					ba.external_id = CType(dr("external_id"), String)
					lstDeleted.Add(ba)
				End If
			Next
		End If

		Return lstDeleted
	End Function

	''' <summary>
	''' Limited to child rows whose parent column holds one of the parent records' external IDs.
	''' </summary>
	Public Overridable Function GetChildDeletedRecords(sTable As String, lstParentRecords As List(Of BaseData), lstData As List(Of BaseData), sParentFieldMapping As String, bParentFieldQuotes As Boolean, Optional bCheckDeletedAt As Boolean = True, Optional conn As DbConnection = Nothing) As List(Of BaseData)
		Dim lstDeleted As New List(Of BaseData)
		' With no parent mapping or no parents, nothing is reported as deleted.
		If String.IsNullOrEmpty(sParentFieldMapping) OrElse lstParentRecords Is Nothing OrElse lstParentRecords.Count = 0 Then
			Return lstDeleted
		End If
		' Get list of parentIDs
		Dim sIDs As String = ""
		For Each ba In lstParentRecords
			sIDs = sIDs & FormatParentIDLiteral(NullToString(ba.external_id, ""), bParentFieldQuotes) & ","
		Next
		sIDs = sIDs.TrimEnd(",")

		Dim sSql As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' AND " & sParentFieldMapping & " IN (" & sIDs & ")"
		If m_sDMPrefix <> "" Then
			sSql &= " AND external_id LIKE '" & m_sDMPrefix & "\_%' ESCAPE '\'"
		End If
		If bCheckDeletedAt Then
			sSql &= " AND deleted_at IS NULL "
		End If
		RaiseLoggedEvent("DB Query for deleted records: " & sSql, LOG_TYPE.DEBUG)
		Dim ht As New HashSet(Of String)
		Dim drs = g_dbConn.GetDataRowsBySQL(sSql, conn)
		If drs IsNot Nothing Then
			For Each ba In lstData
				If ba IsNot Nothing Then
					' Unlike GetDeletedRecords, the prefix is always prepended here, so lstData
					' must hold unprefixed IDs.
					ht.Add(GetExternalIDPrefix() & ba.external_id)
				End If
			Next
			For Each dr As DataRow In drs
				If Not ht.Contains(CType(dr("external_id"), String)) Then
					Dim ba As New BaseData
					ba.external_id = CType(dr("external_id"), String)
					lstDeleted.Add(ba)
				End If
			Next
		End If

		Return lstDeleted
	End Function

	''' <summary>
	''' Here the parent column holds the parent table's id. The parents' external IDs are turned
	''' into ids through a subquery on sTableParent.
	''' </summary>
	Public Function GetChildDeletedRecordsCorrect(sTableParent As String, sTable As String, lstParentRecords As List(Of BaseData), lstData As List(Of BaseData), sParentFieldMapping As String, bParentFieldQuotes As Boolean, Optional bCheckDeletedAt As Boolean = True, Optional conn As DbConnection = Nothing) As List(Of BaseData)
		Dim lstDeleted As New List(Of BaseData)
		If String.IsNullOrEmpty(sParentFieldMapping) OrElse lstParentRecords Is Nothing OrElse lstParentRecords.Count = 0 Then
			Return lstDeleted
		End If
		' Get list of parentIDs
		Dim sIDs As String = ""
		For Each ba In lstParentRecords
			sIDs = sIDs & FormatParentIDLiteral(GetExternalIDPrefix() & RemoveDMPrefix(NullToString(ba.external_id, "")), bParentFieldQuotes) & ","
		Next
		sIDs = sIDs.TrimEnd(",")

		Dim sSql As String = "SELECT id, external_id from " & sTable & " WHERE external_id is not null AND external_id <> '' AND " & sParentFieldMapping & " IN (SELECT id FROM " & sTableParent & " WHERE external_id IN(" & sIDs & "))"
		If m_sDMPrefix <> "" Then
			sSql &= " AND external_id LIKE '" & m_sDMPrefix & "\_%' ESCAPE '\'"
		End If
		If bCheckDeletedAt Then
			sSql &= " AND deleted_at IS NULL "
		End If
		RaiseLoggedEvent("DB Query for deleted records: " & sSql, LOG_TYPE.DEBUG)
		Dim ht As New HashSet(Of String)
		Dim drs = g_dbConn.GetDataRowsBySQL(sSql, conn)
		If drs IsNot Nothing Then
			For Each ba In lstData
				If ba IsNot Nothing Then
					' Compared in their stored, prefixed form, as the parents above are looked up.
					ht.Add(GetExternalIDPrefix() & RemoveDMPrefix(NullToString(ba.external_id, "")))
				End If
			Next
			For Each dr As DataRow In drs
				If Not ht.Contains(CType(dr("external_id"), String)) Then
					Dim ba As New BaseData
					ba.external_id = CType(dr("external_id"), String)
					lstDeleted.Add(ba)
				End If
			Next
		End If

		Return lstDeleted
	End Function

#End Region

End Class
