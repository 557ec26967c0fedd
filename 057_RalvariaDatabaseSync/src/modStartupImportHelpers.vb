' Loads database import definitions, runs them once at startup, on a schedule or on demand, and
' copies single source rows into destination tables or picture files. SetupStartupImport reads
' every row of startup_import_databases and, for each enabled import, may start a delayed run,
' queue an on-demand ThreadedStartupImport, or register scheduler jobs. All these paths end in
' RunSingleFullStartupImport, which builds the import object from settings when none is given and
' records last_run_at after a successful run. SynchronizeGeneric works on one mapped row: it
' decides between insert, update or no action, then writes through cSynchronizeGeneric, or writes
' a picture file to disk for picture exports.
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging.LOG_SOURCE
Imports Ralvaria.Utilities.Logging.LOG_TYPE
Imports Ralvaria.Utilities.modGeneral
Imports Schedule

Public Module modStartupImportHelpers

#Region "Global Variables"
	Public Const S_PICTURE_IMPORT_PREFIX As String = "PICTURE IMPORT PARAMETERS: "
	Public S_PICTURE_IMPORT_REQUIRED_FIELDS As String() = {"txtPictureFileRootFolder", "txtPictureFilePrefix", "txtPictureFileSuffix", "txtPictureFileTypes", "chkRecursePictureSubFolders", "chkForceJPG", "txtPictureUserField", "chkExistingUsersPictures"}

	''' <summary>
	''' Shared by StopStartupImport and SetupStartupImport; it is created lazily and set back to
	''' Nothing when stopped, so the next setup makes a new timer and attaches the Error handler
	''' again.
	''' </summary>
	Public g_StartupImportScheduler As Schedule.ScheduleTimer = Nothing
	''' <summary>
	''' Filled by SetupStartupImport with imports flagged run_as_activity; these are built with no
	''' start delay, so they only run when RunImportInThreadNow is called.
	''' </summary>
	Public g_lsActivitySyncs As New SynchronizedCollection(Of ThreadedStartupImport)
	Public g_lsStartupSyncs As New SynchronizedCollection(Of ThreadedStartupImport)

	''' <summary>
	''' Passed to ConvertPictureToThumbnail with the codec field below for the main thumbnail, while
	''' the Tiny pair is used for the 50 pixel picture.
	''' </summary>
	Private m_encParamsThumbnail As System.Drawing.Imaging.EncoderParameters = Nothing
	Private m_myImageCodecInfoThumbnail As System.Drawing.Imaging.ImageCodecInfo = Nothing
	Private m_encParamsTiny As System.Drawing.Imaging.EncoderParameters = Nothing
	Private m_myImageCodecInfoTiny As System.Drawing.Imaging.ImageCodecInfo = Nothing

#End Region


	''' <summary>
	''' Jobs are cleared before stopping and disposing, and the field is set to Nothing even when no
	''' scheduler existed.
	''' </summary>
	Public Sub StopStartupImport()
		If g_StartupImportScheduler IsNot Nothing Then
			g_StartupImportScheduler.ClearJobs()
			g_StartupImportScheduler.Stop()
			g_StartupImportScheduler.Dispose()
		End If
		g_StartupImportScheduler = Nothing
	End Sub

	''' <summary>
	''' Builds an import object from one startup_import_databases row plus its table mappings, which
	''' are ordered by table_order so tables are processed in their configured sequence.
	''' </summary>
	Public Function BuildStartupImportObjectFromSettings(iImportID As Integer) As cStartupImportData
		Dim sSQL As String = "SELECT * from startup_import_tables WHERE startup_import_id =" & iImportID & " ORDER BY table_order asc"
		Dim sErr As String = ""
		Dim drMappings As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)

		sSQL = "SELECT * from startup_import_databases WHERE id=" & iImportID
		sErr = ""
		Dim drImport As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)

		Dim oStartupImportData As cStartupImportData
		' With no matching import row, a message box is shown and an object with empty connection
		' settings and no cDb is returned, so callers always get a non-null object.
		If drImport.Count = 0 Then
			MsgBox("Somehow don't have a default import")
			oStartupImportData = New cStartupImportData("", "", Nothing)
		Else
			oStartupImportData = New cStartupImportData(drImport(0).Item("connection_type"), drImport(0).Item("connection_string"), New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType)))
		End If

		' Mappings are assigned only when at least one exists, so with none the object keeps
		' whatever mapping value it has by default.
		If drMappings.Count > 0 Then oStartupImportData.DataRowMappings = drMappings
		' Enabled is set to True whatever the database row says; callers filter on the enabled
		' column themselves.
		oStartupImportData.Enabled = True

		Return oStartupImportData
	End Function

	''' <summary>
	''' Attached to the scheduler's Error event so that exceptions raised inside scheduled jobs are
	''' written to the database log.
	''' </summary>
	Public Sub ScheduleTimerError(sender As Object, e As Schedule.ExceptionEventArgs)
		modDatabase.AddToAppSpecificDatabaseLog("Import: " & GetExceptionText(e.Error, 25), [ERROR], Logging.LOG_SOURCE.SYSTEM)
	End Sub

	''' <summary>
	''' Rebuilds the whole schedule from the database each time it is called. bStartupAction is True
	''' only when run at program start, and only then are run_at_startup imports started.
	''' </summary>
	Public Sub SetupStartupImport(bStartupAction As Boolean, h As cStartupImportData.LoggedEventEventHandler, hIR As cStartupImportData.ImportsRunEventHandler, raoueh As cStartupImportData.RecordsAddedOrUpdatedEventHandler)

		If g_StartupImportScheduler Is Nothing Then
			g_StartupImportScheduler = New Schedule.ScheduleTimer
			AddHandler g_StartupImportScheduler.Error, AddressOf ScheduleTimerError
		End If
		' Existing jobs are cleared before the jobs for every import are added again, so calling
		' this again does not duplicate jobs.
		g_StartupImportScheduler.ClearJobs()
		g_StartupImportScheduler.Stop()

		Dim sSQL As String = "SELECT id,name, enabled, run_at_startup, run_as_activity, run_interval, " & modDatabase.SQL_LOCALTIME("last_run_at") & " as last_run_at FROM startup_import_databases"
		Dim sErr As String = ""

		Dim drImports As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr, -1)

		' With no import rows the method returns before Start, so the scheduler is left stopped.
		If drImports Is Nothing OrElse drImports.Count = 0 Then Exit Sub

		For Each drImport As DataRow In drImports

			Dim iid As Integer = NullToInteger(drImport.Item("id"), -1)
			Dim bEnabled As Boolean = NullToBoolean(drImport.Item("enabled"))
			Dim bRunAtStartup As Boolean = NullToBoolean(drImport.Item("run_at_startup"))
			Dim bRunAsActivity As Boolean = NullToBoolean(drImport.Item("run_as_activity"))
			Dim sName As String = NullToString(drImport.Item("name"), "")
			Dim sRunInterval As String = NullToString(drImport.Item("run_interval"), "")
			Dim sLastRunAt As String = NullToString(drImport.Item("last_run_at"), "")

			If bEnabled Then

				Dim bStartupCompleted As Boolean = False

				' The ThreadedStartupImport constructor starts a one-shot timer of 10000 ms, so
				' the import runs on a pool thread about ten seconds after setup and setup does
				' not wait for it.
				If bRunAtStartup AndAlso bStartupAction Then
					Dim oStartupImport As cStartupImportData = BuildStartupImportObjectFromSettings(iid)
					AddHandler oStartupImport.LoggedEvent, h
					AddHandler oStartupImport.ImportsRun, hIR
					AddHandler oStartupImport.RecordsAddedOrUpdated, raoueh
					Dim threader As New ThreadedStartupImport(iid, oStartupImport, h, hIR, raoueh, 10000)

					' Marks that this import has already been started, so the overdue check
					' further down does not start it a second time.
					bStartupCompleted = True
				End If

				' A start delay of 0 creates no timer, so the entry waits in g_lsActivitySyncs
				' until RunImportInThreadNow is called.
				If bRunAsActivity Then
					g_lsActivitySyncs.Add(New ThreadedStartupImport(iid, BuildStartupImportObjectFromSettings(iid), h, hIR, raoueh, 0))
				End If

				If sRunInterval <> "" Then
					Try
						Dim dtLastRunAt As Date = NullToDate(drImport.Item("last_run_at"))
						Dim dtLastTimeToCheck As DateTime = Date.Now.AddMinutes(5)
						Dim icalDates As List(Of ScheduledTime) = Nothing

						Try
							' The interval string is turned into one or more ScheduledTime
							' entries; a parse failure is caught and logged, and the import is
							' then left without scheduled jobs.
							icalDates = modSchedule.BuildIntervalFromString(sRunInterval)

							If icalDates IsNot Nothing Then
								Dim d As DateTime = dtLastTimeToCheck
								For Each cal As ScheduledTime In icalDates
									' Nothing is passed as the import object, so each scheduled
									' run builds a fresh object from the current settings inside
									' RunSingleFullStartupImport.
									g_StartupImportScheduler.AddJob(cal, New RunSingleFullStartupImportDelegate(AddressOf RunSingleFullStartupImport), New Object() {iid, Nothing, h, hIR})

									' The next occurrence after the last recorded run is requested
									' from each schedule entry, and the latest of these is kept in
									' dtLastTimeToCheck.
									d = cal.NextRunTime(dtLastRunAt, True)
									If d > dtLastTimeToCheck Then dtLastTimeToCheck = d
								Next
							End If
						Catch ex As Exception
							modDatabase.AddToAppSpecificDatabaseLog("Failed to add Startup Import Job: " & vbCrLf & GetExceptionText(ex, 25), [ERROR], SERVICE)
						End Try

						If icalDates IsNot Nothing Then

							If bStartupAction AndAlso bStartupCompleted = False AndAlso dtLastTimeToCheck < Now() Then
								'last time ran was before now, run overdue import
								Dim oStartupImport As cStartupImportData = BuildStartupImportObjectFromSettings(iid)
								AddHandler oStartupImport.LoggedEvent, h
								AddHandler oStartupImport.ImportsRun, hIR
								Dim threader As New ThreadedStartupImport(iid, oStartupImport, h, hIR, raoueh, 10000)
							End If
						End If
					Catch ex As Exception
						modDatabase.AddToAppSpecificDatabaseLog("Error running Startup Import: " & GetExceptionText(ex, 25), [ERROR], SERVICE)
					End Try
				End If
			End If
		Next

		' The scheduler is started only after all jobs are added, because it was stopped at the
		' start of this method.
		g_StartupImportScheduler.Start()

	End Sub

	''' <summary>
	''' Runs one complete import. A missing import object is built from settings and given the
	''' logging and imports-run handlers.
	''' </summary>
	Public Sub RunSingleFullStartupImport(iid As Integer, oStartupImport As cStartupImportData, h As cStartupImportData.LoggedEventEventHandler, hIR As cStartupImportData.ImportsRunEventHandler)

		' A Static local in a module is shared by every call, so while any import is running, a
		' call for any id returns at once and that run is skipped, not queued.
		Static bCurrentlyRunning As Boolean = False

		If bCurrentlyRunning Then Exit Sub

		Try
			bCurrentlyRunning = True
			modDatabase.AddToAppSpecificDatabaseLog("Running Import: ", INFORMATION, SERVICE)

			If oStartupImport Is Nothing Then
				oStartupImport = BuildStartupImportObjectFromSettings(iid)
				AddHandler oStartupImport.LoggedEvent, h
				AddHandler oStartupImport.ImportsRun, hIR
			End If

			' If the run throws, the Catch below logs it and last_run_at keeps its old value.
			oStartupImport.RunFullImport()

			modDatabase.AddToAppSpecificDatabaseLog("Finished Running Import: ", INFORMATION, SERVICE)

			' last_run_at is written only after RunFullImport returns normally; SetupStartupImport
			' reads it back to work out overdue runs.
			Dim sSQL As String = "update startup_import_databases set last_run_at=NOW() WHERE id=" & iid
			Dim sErr As String = ""
			modDatabase.ExecuteNonQuery(sSQL, sErr, Nothing, Nothing, 0)
		Catch ex As Exception
			modDatabase.AddToAppSpecificDatabaseLog("Error running Import: " & GetExceptionText(ex, 25), [ERROR], SERVICE)
		Finally
			' Reset in Finally so that an exception cannot leave every later import blocked.
			bCurrentlyRunning = False
		End Try

	End Sub

	''' <summary>
	''' Holds everything needed to run one import later on a pool thread through a one-shot
	''' System.Threading.Timer.
	''' </summary>
	Public Class ThreadedStartupImport
		Private m_iid As Integer = -1
		Private m_oImport As cStartupImportData = Nothing
		Private m_loggedEventHandler As cStartupImportData.LoggedEventEventHandler = Nothing
		Private m_importsRunHandler As cStartupImportData.ImportsRunEventHandler = Nothing
		Private m_raoueh As cStartupImportData.RecordsAddedOrUpdatedEventHandler
		Private onceOffTimer As System.Threading.Timer = Nothing
		''' <summary>
		''' iTimeToRun is a delay in milliseconds; a value of 0 or less creates no timer, so the
		''' import runs only through RunImportInThreadNow.
		''' </summary>
		Sub New(iid As Integer, oStartupImport As cStartupImportData, h As cStartupImportData.LoggedEventEventHandler, hIR As cStartupImportData.ImportsRunEventHandler, raoueh As cStartupImportData.RecordsAddedOrUpdatedEventHandler, iTimeToRun As Integer)
			m_iid = iid
			m_oImport = oStartupImport
			m_loggedEventHandler = h
			m_importsRunHandler = hIR
			m_raoueh = raoueh
			If iTimeToRun > 0 Then
				' A due time of iTimeToRun with an Infinite period makes the timer fire once; for
				' example, 10000 runs ThreadRun once after ten seconds.
				onceOffTimer = New System.Threading.Timer(Sub() ThreadRun(), Nothing, iTimeToRun, System.Threading.Timeout.Infinite)
			End If
		End Sub

		''' <summary>
		''' The previous logging handler is removed before the new one is added, so log events from
		''' this run go only to the caller that asked for it.
		''' </summary>
		Public Sub RunImportInThreadNow(loggingHandler As cStartupImportData.LoggedEventEventHandler)
			If m_oImport IsNot Nothing Then
				RemoveHandler m_oImport.LoggedEvent, m_loggedEventHandler
				m_loggedEventHandler = loggingHandler
				AddHandler m_oImport.LoggedEvent, m_loggedEventHandler
			Else
				' With no prebuilt object, the new handler is only stored, and
				' RunSingleFullStartupImport attaches it when it builds the object.
				m_loggedEventHandler = loggingHandler
			End If
			' A due time of 1 ms runs the import almost at once on a pool thread, and the caller
			' does not wait for it.
			onceOffTimer = New System.Threading.Timer(Sub() ThreadRun(), Nothing, 1, System.Threading.Timeout.Infinite)
		End Sub

		Private Sub ThreadRun()
			RunSingleFullStartupImport(m_iid, m_oImport, m_loggedEventHandler, m_importsRunHandler)
		End Sub
	End Class

	''' <summary>
	''' Has the same signature as RunSingleFullStartupImport, so the scheduler can call it with the
	''' four-element argument array built in SetupStartupImport.
	''' </summary>
	Public Delegate Sub RunSingleFullStartupImportDelegate(iid As Integer, oStartupImport As cStartupImportData, h As cStartupImportData.LoggedEventEventHandler, hIR As cStartupImportData.ImportsRunEventHandler)


	''' <summary>
	''' Syncs one source row dr into sTableName using tableMap, which pairs each source column with
	''' a destination column. It returns whether the save succeeded, sets iNumChanged to the number
	''' of rows changed and iInsertedID for inserts, and returns sExternalIDValue with sTablePrefix
	''' in front.
	''' </summary>
	Public Function SynchronizeGeneric(dr As Object, sTableName As String, sExternalIDFieldName As String, tableMap As TableMapping,
									 bCheckDataChanged As Boolean, conn As System.Data.Common.DbConnection, trans As System.Data.Common.DbTransaction, ByRef iNumChanged As Integer,
									   ByRef sErr As String, bContainsCreatedAt As Boolean, bContainsUpdatedAt As Boolean, bIsPictureImport As Boolean,
									   bIsPictureExport As Boolean, bForceJPG As Boolean, ByRef iInsertedID As Integer, bIsExport As Boolean, bUseImportedIDs As Boolean, sTablePrefix As String, iThumbnailSize As Integer, iThumbnailQuality As Integer, ByRef sExternalIDValue As String) As Boolean


		Dim iNumFound As Integer = 0
		Dim sSelectWhere As String = ""
		Dim bDoUpdate As Boolean = False
		Dim bDoInsert As Boolean = False
		Dim cmdSelect As System.Data.Common.DbCommand = Nothing
		Dim sSourceKeyForIDField As String = tableMap.getSourceFromDestination("id")
		Dim iId As Integer = -1
		' The id is read only when the map has a source for the destination id column; otherwise
		' iId stays -1, and the id lookup below is skipped.
		If Not String.IsNullOrEmpty(sSourceKeyForIDField) Then
			iId = IIf(dr(sSourceKeyForIDField) Is Nothing, -1, dr(tableMap.getSourceFromDestination("id")))
		End If

		Dim sSourceKeyForExternalID As String = ""
		If Not String.IsNullOrEmpty(sExternalIDFieldName) Then
			sExternalIDFieldName = sExternalIDFieldName
		Else
			' external_id is the matching column when no other is named.
			sExternalIDFieldName = "external_id"
		End If
		If sTablePrefix Is Nothing Then
			sTablePrefix = ""
		End If
		sSourceKeyForExternalID = tableMap.getSourceFromDestination(sExternalIDFieldName)

		If Not String.IsNullOrEmpty(sSourceKeyForExternalID) Then
			' The prefix keeps ids from different sources apart; for example, prefix HR_ and
			' source value 123 give HR_123, while a null source gives Nothing.
			sExternalIDValue = IIf((dr(sSourceKeyForExternalID) Is Nothing) Or (dr(sSourceKeyForExternalID) Is DBNull.Value), Nothing, sTablePrefix & dr(tableMap.getSourceFromDestination(sExternalIDFieldName)))
		End If
		iNumChanged = 0


		If bIsPictureExport = False Then
			'first, need to make sure we haven't added it once already as part of this import
			If tableMap.DestinationMappingExists("id") AndAlso iId > 0 Then
				Try
					cmdSelect = modDatabase.NewDbCommand("SELECT COUNT(id) FROM " & sTableName & " WHERE id=@id", conn, trans)
					Dim idParameterValue As Object = IIf(dr(tableMap.getSourceFromDestination("id")) Is Nothing, DBNull.Value, dr(tableMap.getSourceFromDestination("id")))
					modDatabase.AddNewDBParameter(cmdSelect, "@id", idParameterValue)
					If trans IsNot Nothing Then cmdSelect.Transaction = trans
					iNumFound = cmdSelect.ExecuteScalar()
				Catch ex As Exception

				Finally
					If cmdSelect IsNot Nothing Then
						cmdSelect.Dispose()
						cmdSelect = Nothing
					End If
				End Try
				sSelectWhere = " WHERE (id=@id) "
			ElseIf tableMap.DestinationMappingExists(sExternalIDFieldName) AndAlso Not String.IsNullOrEmpty(sExternalIDValue) Then
				Try
					cmdSelect = modDatabase.NewDbCommand("SELECT COUNT(*) FROM " & sTableName & " WHERE " & sExternalIDFieldName & "=@external_id", conn, trans)
					Dim idParameterValue As Object = IIf(dr(tableMap.getSourceFromDestination(sExternalIDFieldName)) Is Nothing, DBNull.Value, sTablePrefix & dr(tableMap.getSourceFromDestination(sExternalIDFieldName)))

					modDatabase.AddNewDBParameter(cmdSelect, "@external_id", idParameterValue)
					If trans IsNot Nothing Then cmdSelect.Transaction = trans
					iNumFound = cmdSelect.ExecuteScalar()
				Catch ex As Exception

				Finally
					If cmdSelect IsNot Nothing Then
						cmdSelect.Dispose()
						cmdSelect = Nothing
					End If
				End Try
				' Null-safe equality: a row matches when both sides are NULL or when the values
				' are equal.
				sSelectWhere = " WHERE ((" & sExternalIDFieldName & " IS NULL AND @" & sExternalIDFieldName & " IS NULL) OR (" & sExternalIDFieldName & "=@" & sExternalIDFieldName & ")) "
			Else
				Dim sIDFieldsToCheck As String() = Nothing
				sSelectWhere = " where (1=1) "
				If sIDFieldsToCheck IsNot Nothing Then
					For Each sIDField As String In sIDFieldsToCheck
						sSelectWhere &= " AND ((" & tableMap.getSourceFromDestination(sIDField) & " IS NULL AND @" & sIDField & " IS NULL) OR (" & tableMap.getSourceFromDestination(sIDField) & "=@" & sIDField & "))"
					Next
					iNumFound = modDatabase.ExecuteScalarQuery("SELECT count(id) from " & sTableName & sSelectWhere, modDatabase.g_sConn, conn, trans, "")
				Else
					sSelectWhere = ""
					iNumFound = 0
				End If
			End If
			' Found without change checking leads to a plain update; found with change checking
			' leads to an update limited to rows that differ; not found leads to an insert.
			If bCheckDataChanged = False And iNumFound > 0 Then
				bDoUpdate = True
				bDoInsert = False
			ElseIf bCheckDataChanged = True And iNumFound > 0 Then
				'build where clause - find records with fields that are not equal. [If ANY differences at all, we update the record]
				Dim sWhereAdd As String = "(1 <> 1) "
				For iColIndex As Integer = 0 To tableMap.getSize - 1
					If tableMap.getDestination(iColIndex) <> sExternalIDFieldName Then
						' On SQL Server connections, picture columns are compared after CONVERT to
						' VARBINARY; other columns use a plain <> with explicit NULL checks on
						' each side.
						If cSynchronizeGeneric.alPictureFields.Contains(tableMap.getDestination(iColIndex)) AndAlso conn IsNot Nothing AndAlso TypeOf conn Is System.Data.SqlClient.SqlConnection Then
							sWhereAdd = sWhereAdd & " OR (" &
										tableMap.getDestination(iColIndex) & " IS NULL AND @" & tableMap.getDestination(iColIndex) & " IS NOT NULL)  OR (" &
										tableMap.getDestination(iColIndex) & " IS NOT NULL AND @" & tableMap.getDestination(iColIndex) & " IS NULL)  OR (" &
									   "CONVERT(VARBINARY," & tableMap.getDestination(iColIndex) & ")<>CONVERT(VARBINARY,@" & tableMap.getDestination(iColIndex) & "))"
						Else
							sWhereAdd = sWhereAdd & " OR (" &
										tableMap.getDestination(iColIndex) & " IS NULL AND @" & tableMap.getDestination(iColIndex) & " IS NOT NULL)  OR (" &
										tableMap.getDestination(iColIndex) & " IS NOT NULL AND @" & tableMap.getDestination(iColIndex) & " IS NULL)  OR (" &
									   tableMap.getDestination(iColIndex) & "<>@" & tableMap.getDestination(iColIndex) & ")"
						End If
					End If

				Next

				' "(1 <> 1) " is 9 characters, so the clause is appended only when at least one
				' column term was added after it.
				If sWhereAdd.Length > 9 Then sSelectWhere = sSelectWhere & " AND (" & sWhereAdd & ")"

				' For picture imports, matching rows that differ are counted first, so an
				' unchanged picture is neither reread nor rewritten.
				If bIsPictureImport Then
					iNumFound = 0
					Try
						cmdSelect = modDatabase.NewDbCommand("SELECT COUNT(*) FROM " & sTableName & sSelectWhere, conn, trans)
						For iFieldIndex As Integer = 0 To tableMap.getSize - 1
							Dim paramValue As Object = IIf(dr(tableMap.getSource(iFieldIndex)) Is Nothing, DBNull.Value, dr(tableMap.getSource(iFieldIndex)))
							modDatabase.AddNewDBParameter(cmdSelect, "@" & tableMap.getDestination(iFieldIndex), paramValue)
						Next
						If trans IsNot Nothing Then cmdSelect.Transaction = trans
						iNumFound = cmdSelect.ExecuteScalar()
					Catch ex As Exception

					Finally
						If cmdSelect IsNot Nothing Then
							cmdSelect.Dispose()
							cmdSelect = Nothing
						End If
					End Try
					' Assigning the count to a Boolean makes any nonzero count True and zero
					' False.
					bDoUpdate = iNumFound
				Else
					bDoUpdate = True
				End If
				bDoInsert = False
			Else

				bDoInsert = True
				bDoUpdate = False
			End If
		Else
			iNumFound = 0
			bDoInsert = False
			bDoUpdate = False
		End If

		' A negative count is treated as a failed lookup, and no write is attempted.
		If iNumFound < 0 Then
			sErr = "Error finding " & sTableName & " : " & sErr
			Return False
		End If

		Dim bSaved As Boolean = False

		Try

			Dim sColumns As New List(Of String)
			Dim sValues As New List(Of Object)
			sColumns.Clear()
			sValues.Clear()

			' Picture imports read the file named by the row's FilePath and FileName and add the
			' picture, a thumbnail and a 50 pixel tiny version at quality 80 as extra columns.
			If bIsPictureImport And (bDoInsert Or bDoUpdate) Then
				Dim bPic As Byte() = Nothing
				Dim bThumbnail As Byte() = Nothing
				Dim bTiny As Byte() = Nothing
				Try
					bPic = IO.File.ReadAllBytes(dr("FilePath") & "\" & dr("FileName"))
					' Files that are not jpg or jpeg are re-encoded as JPEG when bForceJPG is set,
					' and FileType is changed to jpg to match.
					If bForceJPG And Not (dr("FileType").ToString.ToLower = "jpg" Or dr("FileType").ToString.ToLower = "jpeg") Then '!=jpg
						'convert to jpg
						Using ms As New IO.MemoryStream(bPic)
							Using bMap As New System.Drawing.Bitmap(ms)
								Using outputStream As New IO.MemoryStream()
									bMap.Save(outputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
									bPic = outputStream.ToArray()
								End Using
							End Using
						End Using
						dr("FileType") = "jpg"
					End If

					bThumbnail = ConvertPictureToThumbnail(bPic, iThumbnailSize, iThumbnailQuality, False, m_encParamsThumbnail, m_myImageCodecInfoThumbnail)
					bTiny = ConvertPictureToThumbnail(bPic, 50, 80, True, m_encParamsTiny, m_myImageCodecInfoTiny)

				Catch ex As Exception
					If bPic Is Nothing Then
						sErr = "Unable to read picture (" & dr("FilePath") & "\" & dr("FileName") & ")"
					Else
						sErr = "Unable to convert picture to thumbnail (" & dr("FilePath") & "\" & dr("FileName") & ")"
					End If
					Return True
				End Try

				sColumns.Add("picture")
				sValues.Add(bPic)
				sColumns.Add("thumbnail")
				sValues.Add(bThumbnail)
				sColumns.Add("tiny")
				sValues.Add(bTiny)
				sColumns.Add("thumbnails_created")
				sValues.Add(1)

			End If

			' sColumns and sValues are parallel lists: every column added here has its value at
			' the same index, and all later removals are by shared index to keep them aligned.
			If bIsPictureExport = False Then
				For iFieldIndex As Integer = 0 To tableMap.getSize - 1
					If Not String.IsNullOrEmpty(sTablePrefix) Then
						sColumns.Add(tableMap.getDestination(iFieldIndex))
						' Only the external id column receives the prefix; a null value becomes an
						' empty string instead of a prefixed null.
						If tableMap.getDestination(iFieldIndex) = sExternalIDFieldName Then
							If dr(tableMap.getSource(iFieldIndex)) Is Nothing OrElse dr(tableMap.getSource(iFieldIndex)) Is DBNull.Value Then
								'make sure we don't make the value null - needs to go to a datetime field type check
								sValues.Add(NullToString(dr(tableMap.getSource(iFieldIndex)), ""))
							Else
								sValues.Add(sTablePrefix & dr(tableMap.getSource(iFieldIndex)))
							End If
						Else
							sValues.Add(dr(tableMap.getSource(iFieldIndex)))
						End If
					Else
						sColumns.Add(tableMap.getDestination(iFieldIndex))
						sValues.Add(dr(tableMap.getSource(iFieldIndex)))
					End If
				Next

				If bContainsUpdatedAt Then
					sColumns.Add("updated_at")
					sValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
				End If
			End If

			' Picture exports write the picture to a file named folder + PictureFilePrefix +
			' external_id + PictureFileSuffix + "." + file_type, and no database row is written.
			If bIsPictureExport Then

				Dim bPic As Byte() = Nothing
				Dim sFolder As String = dr("external_data") & "\"
				Dim sFilenameToMatch As String = sFolder & dr("PictureFilePrefix") & dr("external_id") & dr("PictureFileSuffix")

				Try
					' Creates each parent folder in turn; for example, C:\pics\staff\ checks C:,
					' then C:\pics, then C:\pics\staff.
					Dim ipos As Integer = sFolder.IndexOf("\", 0)
					While ipos >= 0
						If Not IO.Directory.Exists(sFolder.Substring(0, ipos)) Then MkDir(sFolder.Substring(0, ipos))
						ipos = sFolder.IndexOf("\", ipos + 1)
					End While

					' A null picture writes no file and leaves iNumChanged at 0, yet still counts
					' as saved.
					If dr("picture") IsNot DBNull.Value Then
						bPic = dr("picture")

						If bForceJPG And Not (dr("file_type").ToString.ToLower = "jpg" Or dr("file_type").ToString.ToLower = "jpeg") Then '!=jpg
							'convert to jpg
							Dim ms As New IO.MemoryStream(bPic)
							Dim bMap As New System.Drawing.Bitmap(ms)
							Dim outputStream As New IO.MemoryStream
							bMap.Save(outputStream, System.Drawing.Imaging.ImageFormat.Jpeg)
							bPic = outputStream.ToArray()
							dr("file_type") = "jpg"
						End If


						'if the file already exists and differs, move the existing one aside and write the new one
						sFilenameToMatch = sFilenameToMatch & "." & dr("file_type")

						If IO.File.Exists(sFilenameToMatch) Then


							' The existing file is treated as changed when its length or its UTC
							' write time, formatted to milliseconds, differs from the row's
							' picture_size or file_timestamp.
							If dr("picture_size") <> FileLen(sFilenameToMatch) Or dr("file_timestamp") <> Strings.Format(IO.File.GetLastWriteTimeUtc(sFilenameToMatch), "yyyy-MM-dd HH:mm:ss.FFF") Then
								Dim iCount As Integer = 0
								Dim sRenameFilename As String = ""

								Do
									iCount = iCount + 1
									' Finds the first free backup name; for example, P123.jpg
									' becomes P123old1.jpg, or P123old2.jpg when the first already
									' exists.
									sRenameFilename = sFilenameToMatch.Substring(0, sFilenameToMatch.Length - dr("file_type").ToString.Length - 1) & "old" & iCount & "." & dr("file_type")
								Loop While IO.File.Exists(sRenameFilename)
								IO.File.Move(sFilenameToMatch, sRenameFilename)
								'rename existing, pull over new
								IO.File.WriteAllBytes(sFilenameToMatch, bPic)
								' The write time is set to the source timestamp so that the next
								' export sees the file as unchanged.
								IO.File.SetLastWriteTimeUtc(sFilenameToMatch, dr("file_timestamp"))
								iNumChanged = 1
							Else
								iNumChanged = 0 ' No changes. Don't overwrite existing file
							End If
						Else
							IO.File.WriteAllBytes(sFilenameToMatch, bPic)
							IO.File.SetLastWriteTimeUtc(sFilenameToMatch, dr("file_timestamp"))
							iNumChanged = 1
						End If

					End If
				Catch ex As Exception
					sErr = "Unable to write to file (" & sFilenameToMatch & "). " & ex.Message.ToString
					Return False
				End Try
				bSaved = True
			Else


				' For exports, blank date columns become DBNull, and parseable dates are given
				' Unspecified kind so that no time zone conversion is applied when they are
				' written.
				If bIsExport Then
					'convert any date fields to DBNULL if it's blank.
					For iColCounter As Integer = 0 To sColumns.Count - 1
						If cSynchronizeGeneric.alDateTimeFields.Contains(sColumns(iColCounter)) Then
							If sValues(iColCounter) Is DBNull.Value OrElse String.IsNullOrEmpty(sValues(iColCounter)) Then
								sValues(iColCounter) = DBNull.Value
							Else

								Dim sVal As String = sValues(iColCounter)
								Dim bIsDate As Boolean = DateTime.TryParse(sVal, sValues(iColCounter))
								If bIsDate Then
									sValues(iColCounter) = DateTime.SpecifyKind(sValues(iColCounter), DateTimeKind.Unspecified)
								End If
							End If
						End If
					Next
				End If

				' For logins_ntids, the external_id and external_data columns are removed before
				' the write.
				If sTableName = "logins_ntids" Then
					'strip out external_ids and external_data
					Dim iRemovePos As Integer = -1
					If sColumns.Contains("external_id") Then
						iRemovePos = sColumns.IndexOf("external_id")
						sColumns.RemoveAt(iRemovePos)
						sValues.RemoveAt(iRemovePos)
					End If
					If sColumns.Contains("external_data") Then
						iRemovePos = sColumns.IndexOf("external_data")
						sColumns.RemoveAt(iRemovePos)
						sValues.RemoveAt(iRemovePos)
					End If
				End If

				If bDoInsert Then

					If bContainsCreatedAt Then
						sColumns.Add("created_at")
						sValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
					End If

					' Unless bUseImportedIDs is set, the id column is removed so that the database
					' assigns a new id, which is returned through iInsertedID.
					If sColumns.Contains("id") AndAlso bUseImportedIDs = False Then
						Dim ipos As Integer = sColumns.IndexOf("id")
						sColumns.RemoveAt(ipos)
						sValues.RemoveAt(ipos)
					End If

					bSaved = cSynchronizeGeneric.InsertRecordDynamic(New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType)), sColumns, sValues, sTableName, modDatabase.g_sConn, iNumChanged, conn, trans, sErr, False, iInsertedID)
				ElseIf bDoUpdate Then

					' The update uses sSelectWhere from the lookup, so it targets the same row by
					' id or by external id, limited to changed rows when change checking added
					' that clause.
					bSaved = cSynchronizeGeneric.UpdateRecordDynamic(New cDb(modDatabase.g_sConn, cDb.GetDbConnNameType(modDatabase.g_iConnType)), sColumns, sValues, sTableName, modDatabase.g_sConn, sSelectWhere, iNumChanged, bCheckDataChanged, conn, trans, sErr, False)
				Else
					bSaved = True 'fake it - it's the same record and didn't need saving
					iNumChanged = 0
				End If

			End If

		Catch ex As Exception
			sErr = "Error while trying to save " & sTableName & " record: " & ex.Message.ToString
			Return False
		End Try

		Return bSaved
	End Function

End Module
