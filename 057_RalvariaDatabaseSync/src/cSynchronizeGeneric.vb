' Synchronizes one source record into a destination table by matching it on id or an external id
' and then inserting or updating it. Picture rows take their own paths: an import reads an image
' file and stores it with a thumbnail and a tiny copy, and an export writes the stored picture out
' to disk. SynchronizeGeneric chooses the action and builds parallel field-name and value lists.
' It then passes them, along with the WHERE clause it built, to InsertRecordDynamic or
' UpdateRecordDynamic. Those two methods turn the lists into parameterized SQL on the caller's
' connection and transaction. The shared date-time and picture field lists decide how values are
' converted and how parameters are typed.
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Linq.Expressions
Imports System.Reflection
Imports Ralvaria.DatabaseSync.cSynchronizeDev2
Imports Ralvaria.Encryption
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.Models
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Public Class cSynchronizeGeneric
    Public Const S_PICTURE_IMPORT_PREFIX As String = "PICTURE IMPORT PARAMETERS: "
    ''' <summary>
    ''' Column names whose values are parsed into DateTime values on export before they are written.
    ''' </summary>
    Private Shared asDateTimeFields() As String = {"activation_date", "arrival_date", "booted_at", "checked_in_at", "created_at", "current_zone_timestamp", "last_seen_timestamp", "date_end", "date_start", "DateCreated", "DateSent", "DateUpdated", "deleted_at", "door_last_updated_at", "end_date", "end_time", "ends_at", "expiration_date", "file_timestamp", "last_run_at", "logged_in_at", "logged_out_at", "reader_last_active_at", "remember_token_expires_at", "start_date", "start_time", "starts_at", "timestamp", "update_interval", "update_time", "updated_at", "zone_updated_at", "last_synced_at"}
    Public Shared alDateTimeFields As New ArrayList(asDateTimeFields)
    ''' <summary>
    ''' Column names that are bound as SqlDbType.Image on SQL Server connections and compared
    ''' through CONVERT(VARBINARY) when checking for changed data.
    ''' </summary>
    Private Shared asPictureFields() As String = {"picture", "thumbnail", "tiny", "id_image", "fp1", "fp2", "header_image", "image", "template", "raw_data", "logo_file", "logo"}
    Public Shared alPictureFields As New ArrayList(asPictureFields)
    Private Shared m_encParamsThumbnail As EncoderParameters = Nothing
    Private Shared m_myImageCodecInfoThumbnail As ImageCodecInfo = Nothing
    Private Shared m_encParamsTiny As EncoderParameters = Nothing
    Private Shared m_myImageCodecInfoTiny As ImageCodecInfo = Nothing

    ''' <summary>
    ''' ClearDynamicCommands replaces both tables with new empty ones.
    ''' </summary>
    Public Shared htDynamicUpdateCommands As Hashtable = New Hashtable
    Public Shared htDynamicInsertCommands As Hashtable = New Hashtable
    ''' <summary>
    ''' Returns True when the row was written, found unchanged, or skipped with a message in sErr,
    ''' and False on a database or file failure. iNumChanged, iInsertedID and sExternalIDValue are
    ''' passed back to the caller. When bdObject is given and an id is known, that id is copied into
    ''' each of its dependencies.
    ''' </summary>
    Public Shared Function SynchronizeGeneric(dr As Object, sTableName As String, sExternalIDFieldName As String, tableMap As TableMapping, bCheckDataChanged As Boolean, conn As Common.DbConnection, trans As Common.DbTransaction, ByRef iNumChanged As Integer, ByRef sErr As String, bContainsCreatedAt As Boolean, bContainsUpdatedAt As Boolean, bIsPictureImport As Boolean, bIsPictureExport As Boolean, bForceJPG As Boolean, ByRef iInsertedID As Integer, bIsExport As Boolean, bUseImportedIDs As Boolean, sTablePrefix As String, ByRef sExternalIDValue As String, m_ThumbnailSize As Integer, m_ThumbnailQuality As Integer, m_dbConn As cDb, Optional ByRef bdObject As Models.BaseData = Nothing) As Boolean
        Dim iExistingID As Integer = 0
        Dim sFindWhere As String = ""
        Dim bNeedsUpdate As Boolean = False
        Dim bNeedsInsert As Boolean = False
        Dim cmdFindRecord As Common.DbCommand = Nothing

        ' iSourceID stays -1 when "id" has no source mapping, and that disables the id lookup
        ' below.
        Dim sSourceIDFieldName As String = tableMap.getSourceFromDestination("id")
        Dim iSourceID As Integer = -1
        If Not String.IsNullOrEmpty(sSourceIDFieldName) Then
            iSourceID = IIf(dr(sSourceIDFieldName) Is Nothing, -1, dr(tableMap.getSourceFromDestination("id")))
        End If

        Dim sFieldName As String = ""
        If Not String.IsNullOrEmpty(sExternalIDFieldName) Then
            sExternalIDFieldName = sExternalIDFieldName
        Else
            sExternalIDFieldName = "external_id"
        End If
        If sTablePrefix Is Nothing Then
            sTablePrefix = ""
        End If
        ' The external id is stored with sTablePrefix in front, so a prefix "A_" and a source
        ' value 17 give "A_17". A null or DBNull source gives Nothing. If the field is unmapped,
        ' sExternalIDValue keeps whatever the caller passed in.
        sFieldName = tableMap.getSourceFromDestination(sExternalIDFieldName)
        If Not String.IsNullOrEmpty(sFieldName) Then
            sExternalIDValue = IIf((dr(sFieldName) Is Nothing) Or (dr(sFieldName) Is DBNull.Value), Nothing, sTablePrefix & dr(tableMap.getSourceFromDestination(sExternalIDFieldName)))
        End If

        iNumChanged = 0

        ' The lookup order is by id when "id" is mapped and positive, then by the external id when
        ' it is mapped and has a value, and otherwise no lookup. Any sFindWhere built here becomes
        ' the WHERE clause of a later UPDATE.
        If Not bIsPictureExport Then
            'find
            If tableMap.DestinationMappingExists("id") AndAlso iSourceID > 0 Then
                Try
                    ' This query returns the row's id, or nothing (0) when no row has that id.
                    ' iExistingID is then compared with zero to choose update or insert.
                    cmdFindRecord = m_dbConn.NewDbCommand("SELECT id FROM " & sTableName & " WHERE id=@id", conn, trans)
                    Dim oID = IIf(dr(tableMap.getSourceFromDestination("id")) Is Nothing, DBNull.Value, dr(tableMap.getSourceFromDestination("id")))
                    m_dbConn.AddNewDBParameter(cmdFindRecord, "@id", oID)
                    If trans IsNot Nothing Then
                        cmdFindRecord.Transaction = trans
                    End If
                    iExistingID = cmdFindRecord.ExecuteScalar
                Catch ex As Exception
                Finally
                    If Not cmdFindRecord Is Nothing Then
                        cmdFindRecord.Dispose()
                        cmdFindRecord = Nothing
                    End If
                End Try
                ' The @id in this clause is bound during the update from the "id" entry in
                ' lsFields.
                sFindWhere = " WHERE (id=@id) "
            ElseIf tableMap.DestinationMappingExists(sExternalIDFieldName) AndAlso Not String.IsNullOrEmpty(sExternalIDValue) Then
                Try
                    cmdFindRecord = m_dbConn.NewDbCommand("SELECT id FROM " & sTableName & " WHERE " & sExternalIDFieldName & "=@external_id LIMIT 1", conn, trans)
                    Dim oID = IIf(dr(tableMap.getSourceFromDestination(sExternalIDFieldName)) Is Nothing, DBNull.Value, sTablePrefix & dr(tableMap.getSourceFromDestination(sExternalIDFieldName)))
                    m_dbConn.AddNewDBParameter(cmdFindRecord, "@external_id", oID)
                    If trans IsNot Nothing Then
                        cmdFindRecord.Transaction = trans
                    End If
                    iExistingID = cmdFindRecord.ExecuteScalar
                Catch ex As Exception
                Finally
                    If cmdFindRecord IsNot Nothing Then
                        cmdFindRecord.Dispose()
                        cmdFindRecord = Nothing
                    End If
                End Try
                ' A found row is targeted by its literal id. Otherwise the clause matches on the
                ' external id parameter, with NULL matching NULL, and that parameter is bound from
                ' lsFields during an update.
                If iExistingID > 0 Then
                    sFindWhere = " WHERE id=" & iExistingID & " "
                Else
                    sFindWhere = " WHERE ((" & sExternalIDFieldName & " IS NULL AND @" & sExternalIDFieldName & " IS NULL) OR (" & sExternalIDFieldName & "=@" & sExternalIDFieldName & ")) "
                End If
            Else
                ' With lsUnique left as Nothing, this branch clears sFindWhere and sets
                ' iExistingID to 0, so the record goes to the insert path.
                Dim lsUnique() As String = Nothing
                sFindWhere = " where (1=1) "
                If lsUnique IsNot Nothing Then
                    For Each s As String In lsUnique
                        sFindWhere += " AND ((" & tableMap.getSourceFromDestination(s) & " IS NULL AND @" & s & " IS NULL) OR (" & tableMap.getSourceFromDestination(s) & "=@" & s & "))"
                    Next
                    iExistingID = m_dbConn.ExecuteScalarQuery("SELECT id from " & sTableName & sFindWhere & " LIMIT 1", "", conn, trans, "")
                Else
                    sFindWhere = ""
                    iExistingID = 0
                End If
            End If

            ' The decision works as follows. If a row exists and there is no change check, update
            ' it. If a row exists and there is a change check, update it with a filter that
            ' matches only rows that differ. If no row exists, insert. iInsertedID takes the
            ' existing id so that dependencies can be filled in after an update.
            If bCheckDataChanged = False And iExistingID > 0 Then
                'already exists and we're not checking data, so update
                bNeedsUpdate = True
                bNeedsInsert = False
                iInsertedID = iExistingID
            ElseIf bCheckDataChanged = True And iExistingID > 0 Then
                'already exists and we are checking data, so see if we need to update
                iInsertedID = iExistingID
                ' The clause starts as a false term so that each column can add "OR ..."
                ' unconditionally. For a column named name it adds "(name IS NULL AND @name IS NOT
                ' NULL) OR (name IS NOT NULL AND @name IS NULL) OR (name<>@name)". The external id
                ' column is skipped.
                Dim sWhere As String = "(1 <> 1) "
                For i As Integer = 0 To tableMap.getSize - 1
                    If Not tableMap.getDestination(i) = sExternalIDFieldName Then
                        ' SQL Server cannot compare image columns with <>, so picture columns are
                        ' converted to VARBINARY on both sides first.
                        If alPictureFields.Contains(tableMap.getDestination(i)) AndAlso Not conn Is Nothing AndAlso TypeOf (conn) Is SqlClient.SqlConnection Then
                            sWhere += " OR (" & tableMap.getDestination(i) & " IS NULL AND @" & tableMap.getDestination(i) & " IS NOT NULL) " & " OR (" & tableMap.getDestination(i) & " IS NOT NULL AND @" & tableMap.getDestination(i) & " IS NULL) " & " OR (CONVERT(VARBINARY," & tableMap.getDestination(i) & ")<>CONVERT(VARBINARY,@" & tableMap.getDestination(i) & "))"
                        Else
                            sWhere += " OR (" & tableMap.getDestination(i) & " IS NULL AND @" & tableMap.getDestination(i) & " IS NOT NULL) " & " OR (" & tableMap.getDestination(i) & " IS NOT NULL AND @" & tableMap.getDestination(i) & " IS NULL) " & " OR (" & tableMap.getDestination(i) & "<>@" & tableMap.getDestination(i) & ")"
                        End If
                    End If
                Next
                ' "(1 <> 1) " is 9 characters long, so a length above 9 means at least one column
                ' term was added. Only then is the change filter ANDed onto sFindWhere. An
                ' unchanged row then matches nothing, and the UPDATE affects 0 rows.
                If sWhere.Length > 9 Then
                    sFindWhere += " AND (" & sWhere & ")"
                End If
                ' For picture imports the filtered WHERE is first run as a COUNT, with every
                ' mapped destination bound as a parameter. iExistingID now holds that count, and a
                ' count of 0 means nothing changed, so the image file is neither read nor written.
                If bIsPictureImport Then
                    iExistingID = 0
                    Try
                        cmdFindRecord = m_dbConn.NewDbCommand("SELECT COUNT(*) FROM " & sTableName & sFindWhere, conn, trans)
                        For i As Integer = 0 To tableMap.getSize - 1
                            Dim oData = IIf(dr(tableMap.getSource(i)) Is Nothing, DBNull.Value, dr(tableMap.getSource(i)))
                            m_dbConn.AddNewDBParameter(cmdFindRecord, "@" & tableMap.getDestination(i), oData)
                        Next
                        If trans IsNot Nothing Then
                            cmdFindRecord.Transaction = trans
                        End If
                        iExistingID = cmdFindRecord.ExecuteScalar
                    Catch ex As Exception
                    Finally
                        If cmdFindRecord IsNot Nothing Then
                            cmdFindRecord.Dispose()
                            cmdFindRecord = Nothing
                        End If
                    End Try
                    bNeedsUpdate = Not iExistingID = 0
                Else
                    ' Here no pre-check is run. The change filter inside the UPDATE's WHERE
                    ' decides whether any row is touched.
                    bNeedsUpdate = True

                End If
                bNeedsInsert = False
            Else
                bNeedsInsert = True
                bNeedsUpdate = False
            End If
        Else
            'ie export
            iExistingID = 0
            bNeedsInsert = False
            bNeedsUpdate = False
        End If

        ' A negative id from the lookup is reported as a failed find, with any earlier sErr text
        ' appended.
        If iExistingID < 0 Then
            sErr = "Error finding " & sTableName & " : " & sErr
            Return False
        End If

        Dim bSuccess As Boolean = False
        Try

            Dim lsFields As List(Of String) = New List(Of String)
            Dim loData As List(Of Object) = New List(Of Object)

            lsFields.Clear()
            loData.Clear()

            ' The image is read from FilePath\FileName in the source row. Its bytes, a thumbnail
            ' at the configured size and quality, and a 50-pixel copy at quality 80 go in front of
            ' the mapped fields.
            If bIsPictureImport And (bNeedsInsert Or bNeedsUpdate) Then
                Dim bData() As Byte = Nothing
                Dim bThumb() As Byte = Nothing
                Dim bTiny() As Byte = Nothing
                Try
                    bData = System.IO.File.ReadAllBytes(dr("FilePath") & "\" & dr("FileName"))
                    ' When bForceJPG is set, a non-JPEG source is re-encoded as JPEG, and FileType
                    ' in the source row is changed to "jpg" so that the caller sees the new type.
                    If bForceJPG And Not (dr("FileType").ToString.ToLower = "jpg" Or dr("FileType").ToString.ToLower = "jpeg") Then
                        Using ms As System.IO.MemoryStream = New System.IO.MemoryStream(bData)
                            Using img As System.Drawing.Bitmap = New System.Drawing.Bitmap(ms)
                                Using m As System.IO.MemoryStream = New System.IO.MemoryStream()
                                    img.Save(m, ImageFormat.Jpeg)
                                    bData = m.ToArray
                                End Using
                            End Using
                        End Using
                        dr("FileType") = "jpg"
                    End If

                    bThumb = ConvertPictureToThumbnail(bData, m_ThumbnailSize, m_ThumbnailQuality, False, m_encParamsThumbnail, m_myImageCodecInfoThumbnail)
                    bTiny = ConvertPictureToThumbnail(bData, 50, 80, True, m_encParamsTiny, m_myImageCodecInfoTiny)
                Catch ex As Exception
                    ' A null bData means the file read failed, and a non-null bData means the
                    ' conversion failed. In both cases the method returns True with the message in
                    ' sErr, so the row is skipped rather than treated as a database failure.
                    If bData Is Nothing Then
                        sErr = "Unable to read picture (" & dr("FilePath") & "\" & dr("FileName") & ")"
                    Else
                        sErr = "Unable to convert picture to thumbnail (" & dr("FilePath") & "\" & dr("FileName") & ")"

                    End If
                    Return True
                End Try
                lsFields.Add("picture")
                loData.Add(bData)
                lsFields.Add("thumbnail")
                loData.Add(bThumb)
                lsFields.Add("tiny")
                loData.Add(bTiny)
                ' thumbnails_created is set to 1 together with the generated images.
                lsFields.Add("thumbnails_created")
                loData.Add(1)
            End If

            'Fields to insert or update
            If Not bIsPictureExport Then
                ' lsFields and loData stay index-aligned, and both dynamic methods rely on that.
                ' The table prefix is applied only to the external id column. A null external id
                ' is passed through modGeneral.NullToString with an empty default instead of being
                ' prefixed.
                For i As Integer = 0 To tableMap.getSize - 1
                    'check if we need to prefix a field
                    If Not String.IsNullOrEmpty(sTablePrefix) Then
                        lsFields.Add(tableMap.getDestination(i))
                        If tableMap.getDestination(i) = sExternalIDFieldName Then
                            If dr(tableMap.getSource(i)) Is Nothing OrElse dr(tableMap.getSource(i)) Is DBNull.Value Then
                                loData.Add(modGeneral.NullToString(dr(tableMap.getSource(i)), ""))
                            Else
                                loData.Add(sTablePrefix & dr(tableMap.getSource(i)))
                            End If
                        Else
                            loData.Add(dr(tableMap.getSource(i)))
                        End If
                    Else
                        lsFields.Add(tableMap.getDestination(i))
                        loData.Add(dr(tableMap.getSource(i)))
                    End If
                Next
                ' updated_at is appended only when the table has the column and the mapping did
                ' not already supply it. The value is used for both inserts and updates.
                If bContainsUpdatedAt AndAlso Not lsFields.Contains("updated_at") Then
                    lsFields.Add("updated_at")
                    loData.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
                End If
            End If

            'Insert or update
            If bIsPictureExport Then
                Dim bData() As Byte = Nothing
                ' The file path is made of the root folder, PictureFilePrefix, a user value and
                ' PictureFileSuffix, followed by "." and file_type. For example, root "D:\pics",
                ' prefix "emp_", value "A17", an empty suffix and type "jpg" give
                ' "D:\pics\emp_A17.jpg".
                Dim sRootFolder As String = dr("PictureFileRootFolder")
                If Not sRootFolder.Trim.EndsWith("\") Then
                    sRootFolder = sRootFolder & "\"
                End If
                Dim sPictureUserField As String = dr("PictureUserField")
                Dim sPictureUserValue As String = ""
                ' The user value comes from the column named in PictureUserField, or from
                ' external_id when that setting is blank. An empty user value skips the row with a
                ' message and returns True.
                If String.IsNullOrWhiteSpace(sPictureUserField) Then
                    sPictureUserValue = modGeneral.NullToString(dr("external_id"), "")
                Else
                    sPictureUserValue = modGeneral.NullToString(dr(dr("PictureUserField")), "")
                End If
                If String.IsNullOrEmpty(sPictureUserValue) Then
                    sErr = "No picture file name. Skip"
                    Return True
                End If
                Dim sPictureFile As String = sRootFolder & dr("PictureFilePrefix") & sPictureUserValue & dr("PictureFileSuffix")
                Try
                    ' Each backslash in the root marks a parent folder, and missing folders are
                    ' created one level at a time. "D:\pics\2\" checks "D:", then "D:\pics", then
                    ' "D:\pics\2". Because the root always ends with "\", the last pass covers the
                    ' full root.
                    Dim pos As Integer = sRootFolder.IndexOf("\", 0)
                    Do While pos >= 0
                        If Not IO.Directory.Exists(sRootFolder.Substring(0, pos)) Then
                            MkDir(sRootFolder.Substring(0, pos))
                        End If
                        pos = sRootFolder.IndexOf("\", pos + 1)
                    Loop
                    ' A DBNull picture writes nothing and leaves iNumChanged at 0, and the row
                    ' still counts as a success.
                    If Not dr("picture") Is DBNull.Value Then
                        bData = dr("picture")

                        ' With bForceJPG set, the stored bytes are re-encoded to JPEG before
                        ' writing, and file_type becomes "jpg" so that the extension matches.
                        If bForceJPG And Not (dr("file_type").ToString.ToLower = "jpg" Or dr("file_type").ToString.ToLower = "jpeg") Then
                            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(bData)
                            Dim img As System.Drawing.Bitmap = New System.Drawing.Bitmap(ms)
                            Dim m As System.IO.MemoryStream = New System.IO.MemoryStream()
                            img.Save(m, ImageFormat.Jpeg)
                            bData = m.ToArray
                            dr("file_type") = "jpg"
                        End If
                        sPictureFile = sPictureFile & "." & dr("file_type")
                        ' The check runs after the extension is added, on the full resolved path.
                        ' A prefix, user value or suffix that leads outside the root folder makes
                        ' the row skip instead of writing.
                        If Not IsPathInsideFolder(sPictureFile, sRootFolder) Then
                            sErr = "Invalid picture file name (" & sPictureFile & "). Skip"
                            Return True
                        End If

                        If System.IO.File.Exists(sPictureFile) Then
                            ' The file is rewritten only when its length differs from picture_size
                            ' or its UTC last-write time differs from file_timestamp. The time is
                            ' formatted as "yyyy-MM-dd HH:mm:ss.FFF", where FFF drops trailing
                            ' zero fractions.
                            If dr("picture_size") <> FileLen(sPictureFile) Or Not modGeneral.NullToString(dr("file_timestamp"), "") = Format(System.IO.File.GetLastWriteTimeUtc(sPictureFile), "yyyy-MM-dd HH:mm:ss.FFF") Then
                                Dim i As Integer = 0
                                Dim sOldFile As String = ""
                                Do
                                    i += 1
                                    ' The existing file is kept under the first free numbered
                                    ' name: "emp_A17.jpg" becomes "emp_A17old1.jpg", or
                                    ' "emp_A17old2.jpg" if that name already exists.
                                    sOldFile = sPictureFile.Substring(0, sPictureFile.Length - dr("file_type").ToString.Length - 1) & "old" & i & "." & dr("file_type")
                                Loop Until Not System.IO.File.Exists(sOldFile)

                                System.IO.File.Move(sPictureFile, sOldFile)
                                System.IO.File.WriteAllBytes(sPictureFile, bData)
                                ' Setting the last-write time to file_timestamp means a later run
                                ' with the same data finds an equal timestamp and leaves the file
                                ' alone.
                                If Not (String.IsNullOrEmpty(modGeneral.NullToString(dr("file_timestamp"), ""))) Then
                                    System.IO.File.SetLastWriteTimeUtc(sPictureFile, dr("file_timestamp"))
                                End If
                                iNumChanged = 1
                            Else
                                ' A file with a matching size and timestamp counts as unchanged.
                                iNumChanged = 0
                            End If
                        Else
                            System.IO.File.WriteAllBytes(sPictureFile, bData)
                            If Not (String.IsNullOrEmpty(modGeneral.NullToString(dr("file_timestamp"), ""))) Then
                                System.IO.File.SetLastWriteTimeUtc(sPictureFile, modGeneral.NullToDate(dr("file_timestamp")))
                            End If
                            iNumChanged = 1
                        End If
                    End If
                Catch ex As Exception
                    ' Any folder, conversion or file error fails the row with the path in the
                    ' message.
                    sErr = "Unable to write to file (" & sPictureFile & "). " & ex.Message.ToString
                    Return False
                End Try
                bSuccess = True
            Else
                ' On export, date-time columns arrive as strings. Null or empty values become
                ' DBNull. Parsable strings are replaced in the list with a DateTime of Unspecified
                ' kind, so they bind as dates rather than text.
                If bIsExport Then
                    'convert datetimes
                    For i As Integer = 0 To lsFields.Count - 1
                        If alDateTimeFields.Contains(lsFields(i)) Then
                            If loData(i) Is System.DBNull.Value OrElse String.IsNullOrEmpty(loData(i)) Then
                                loData(i) = DBNull.Value
                            Else
                                Dim sConvert As String = loData(i)
                                If DateTime.TryParse(sConvert, loData(i)) Then
                                    loData(i) = DateTime.SpecifyKind(loData(i), DateTimeKind.Unspecified)

                                End If
                            End If
                        End If
                    Next
                End If
                If bNeedsInsert Then
                    ' created_at is added only for inserts, and only when the table has it and the
                    ' mapping did not supply it.
                    If bContainsCreatedAt AndAlso Not lsFields.Contains("created_at") Then
                        lsFields.Add("created_at")
                        loData.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
                    End If
                    ' Unless bUseImportedIDs is set, the source id is removed from both lists at
                    ' the same index so that the database assigns the key. The new key comes back
                    ' through iInsertedID.
                    If lsFields.Contains("id") AndAlso Not bUseImportedIDs Then
                        Dim i As Integer = lsFields.IndexOf("id")
                        lsFields.RemoveAt(i)
                        loData.RemoveAt(i)
                    End If
                    ' The connection is kept open (bCloseConn False) because it belongs to the
                    ' caller and may carry a transaction.
                    bSuccess = InsertRecordDynamic(m_dbConn, lsFields, loData, sTableName, m_dbConn.ConnectionString, iNumChanged, conn, trans, sErr, False, iInsertedID)
                ElseIf bNeedsUpdate Then
                    ' sFindWhere supplies the row filter, plus the change filter when
                    ' bCheckDataChanged is set. Its @parameters are bound from the matching names
                    ' in lsFields.
                    bSuccess = UpdateRecordDynamic(m_dbConn, lsFields, loData, sTableName, m_dbConn.ConnectionString, sFindWhere, iNumChanged, bCheckDataChanged, conn, trans, sErr, False)
                Else
                    ' This branch is reached only by a picture import whose COUNT found no
                    ' differences.
                    bSuccess = True
                    iNumChanged = 0
                End If
            End If

            ' Each dependency receives the id in the public field or property named by
            ' field_to_map, with fields looked up first. A name that matches neither is skipped
            ' without error.
            If bSuccess AndAlso iInsertedID > 0 AndAlso Not bdObject Is Nothing Then
                For Each dep As BaseDataDependency In bdObject.lstDependencies
                    Dim objType As Type = dep.data.GetType()
                    Dim fldInfo As FieldInfo = objType.GetField(dep.field_to_map)
                    If Not fldInfo Is Nothing Then
                        fldInfo.SetValue(dep.data, iInsertedID)
                    Else
                        Dim prop As System.Reflection.PropertyInfo = objType.GetProperty(dep.field_to_map)
                        If Not prop Is Nothing Then
                            prop.SetValue(dep.data, iInsertedID)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' Failures before or during the write are returned as False, with the table name in
            ' sErr.
            sErr = "Error while trying to save " & sTableName & " record: " & ex.Message.ToString
            Return False
        End Try

        Return bSuccess


    End Function

    ''' <summary>
    ''' Both paths are resolved with GetFullPath, so ".." segments are applied before comparing. A
    ''' separator is added to the folder, so "D:\pics" does not accept "D:\pics2\a.jpg". The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(sPath As String, sFolder As String) As Boolean
        Dim sBase As String = System.IO.Path.GetFullPath(sFolder)
        If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            sBase = sBase & System.IO.Path.DirectorySeparatorChar
        End If
        Dim sFull As String = System.IO.Path.GetFullPath(sPath)
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' This replaces the two shared tables with empty ones rather than clearing them in place.
    ''' </summary>
    Public Shared Sub ClearDynamicCommands()
        htDynamicUpdateCommands = New Hashtable
        htDynamicInsertCommands = New Hashtable

    End Sub
    ''' <summary>
    ''' Inserts one row built from index-aligned field and value lists. It returns True when at
    ''' least one row was affected and passes the new key back through iLastInsertedID. When conn is
    ''' Nothing, it opens its own connection, and with bCloseConn True the connection is closed,
    ''' disposed and returned to the caller as Nothing.
    ''' </summary>
    Public Shared Function InsertRecordDynamic(m_dbConn As cDb, lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As Common.DbConnection = Nothing, Optional ByRef trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Integer = -1) As Boolean
        Dim cmdInsert As Common.DbCommand = Nothing
        Dim iRes As Integer = 0
        Dim bIsODBC As Boolean = False
        If TypeOf (conn) Is Odbc.OdbcConnection Then
            bIsODBC = True
        End If
        'Test fields first
        If Not lsFields.Count = loData.Count AndAlso lsFields.Count > 0 Then
            sErr = "Data to insert is no good."
            Return False
        ElseIf lsFields.Count = 0 Then
            sErr = "No Defined Mappings"
            Return False
        End If
        Try
            'Build command to execute
            If conn Is Nothing Then
                conn = m_dbConn.CreateDbConnection("")
                conn.Open()
            End If
            cmdInsert = conn.CreateCommand

            'get required insert values
            Dim sFields As String = ""
            Dim sValues As String = ""
            For i As Integer = 0 To lsFields.Count - 1
                Dim sFieldName As String = lsFields(i)
                ' Nothing is bound as DBNull.
                Dim oData = IIf(loData(i) Is Nothing, DBNull.Value, loData(i))
                If TypeOf (loData(i)) Is DateTime Then
                    ' DateTimes before 1970-01-01 are stored as NULL. Other DateTimes are cut to
                    ' whole seconds, except updated_at, zone_updated_at and created_at, which keep
                    ' their fractions.
                    If loData(i) < New DateTime(1970, 1, 1) Then
                        oData = DBNull.Value
                    ElseIf Not sFieldName = "updated_at" AndAlso Not sFieldName = "zone_updated_at" AndAlso Not sFieldName = "created_at" Then
                        oData = New DateTime(loData(i).Year, loData(i).Month, loData(i).Day, loData(i).Hour, loData(i).Minute, loData(i).Second)

                    Else
                        oData = loData(i)
                    End If
                ElseIf TypeOf (conn) Is SqlClient.SqlConnection And lsFields(i).ToLower = "scan_time" Then
                    oData = DateTime.SpecifyKind(DateTime.Parse(loData(i)), DateTimeKind.Unspecified)
                End If
                ' Every DateTime is bound with Unspecified kind, so no time-zone conversion is
                ' applied to the stored value.
                If TypeOf oData Is DateTime Then
                    oData = DateTime.SpecifyKind(oData, DateTimeKind.Unspecified)
                End If

                sFields &= sFieldName & ","
                ' ODBC uses positional "?" markers, so the parameters must be added in the same
                ' order as the field list. Other providers use named @field markers.
                If Not bIsODBC Then
                    sValues &= "@" & sFieldName & ","
                Else
                    sValues &= "?,"
                End If
                If alPictureFields.Contains(sFieldName) AndAlso TypeOf (conn) Is SqlClient.SqlConnection Then
                    Dim dbParam As Common.DbParameter = New SqlParameter("@" & sFieldName, SqlDbType.Image)
                    dbParam.Value = oData
                    cmdInsert.Parameters.Add(dbParam)
                Else
                    If Not bIsODBC Then
                        m_dbConn.AddNewDBParameter(cmdInsert, "@" & sFieldName, oData)
                    Else
                        m_dbConn.AddNewDBParameter(cmdInsert, "?", oData)
                    End If


                End If
            Next
            ' Each loop pass leaves a trailing comma, so {name, created_at} becomes "INSERT INTO t
            ' (name,created_at) VALUES (@name,@created_at)", or "VALUES (?,?)" over ODBC.
            sFields = sFields.Substring(0, sFields.Length - 1)
            sValues = sValues.Substring(0, sValues.Length - 1)

            If trans IsNot Nothing Then
                cmdInsert.Transaction = trans
            End If
            cmdInsert.CommandText = "INSERT INTO " & sTable & " (" & sFields & ") VALUES (" & sValues & ")"
            iRowsAffected = cmdInsert.ExecuteNonQuery
            ' The identity query runs on the same connection and transaction as the insert, so it
            ' reads the key of this insert.
            iLastInsertedID = m_dbConn.ExecuteScalarQuery(m_dbConn.SQL_LAST_INSERTED_IDENTITY, sConnString, conn, trans, "")

        Catch ex As Exception
            ' On failure, iRowsAffected keeps its incoming value, and that value decides the
            ' result returned below.
            sErr = "Database insert failed: " & ex.Message
        Finally
            ' With bCloseConn False, the caller's connection stays open and only the command is
            ' disposed.
            If bCloseConn Then
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
                If cmdInsert IsNot Nothing Then
                    cmdInsert.Dispose()
                    cmdInsert = Nothing
                End If
            Else
                If cmdInsert IsNot Nothing Then
                    cmdInsert.Dispose()
                End If
            End If
        End Try
        Return iRowsAffected > 0
    End Function
    ''' <summary>
    ''' Updates the rows matched by sWhere, setting each listed field through a named parameter. It
    ''' returns True unless an exception occurred, so an update that matches 0 rows still succeeds
    ''' and reports 0 through iRowsAffected. Connection ownership follows the same bCloseConn rule
    ''' as InsertRecordDynamic.
    ''' </summary>
    Public Shared Function UpdateRecordDynamic(m_dbConn As cDb, lsFields As List(Of String), loData As List(Of Object), sTable As String, sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional bCheckDataChanged As Boolean = False, Optional ByRef conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Boolean
        Dim cmdUpdate As Common.DbCommand = Nothing


        'Test fields first
        If Not lsFields.Count = loData.Count AndAlso lsFields.Count > 0 Then
            sErr = "Data to update is no good."
            Return False

        End If
        Try
            'Build command to execute
            If conn Is Nothing Then
                conn = m_dbConn.CreateDbConnection("")
                conn.Open()
            End If
            'Build command to execute
            cmdUpdate = conn.CreateCommand
            If trans IsNot Nothing Then
                cmdUpdate.Transaction = trans
            End If

            'get required update values
            Dim sFields As String = ""
            For i As Integer = 0 To lsFields.Count - 1
                Dim sFieldName As String = lsFields(i)
                Dim oData = IIf(loData(i) Is Nothing, DBNull.Value, loData(i))
                ' The date cut-off, the second truncation and the scan_time parsing apply only to
                ' SQL Server connections here. Other providers get the values unchanged, apart
                ' from the Unspecified kind.
                If TypeOf (conn) Is SqlClient.SqlConnection Then
                    ' On SQL Server the id is bound as a parameter but left out of SET. This lets
                    ' a WHERE (id=@id) clause resolve without rewriting the key. On other
                    ' connections id falls through and is included in SET.
                    If sFieldName.ToLower = "id" Then
                        m_dbConn.AddNewDBParameter(cmdUpdate, "@" & sFieldName, oData)
                        Continue For
                    End If
                    If TypeOf (loData(i)) Is DateTime Then
                        If loData(i) < New DateTime(1970, 1, 1) Then
                            oData = DBNull.Value
                        ElseIf Not sFieldName = "updated_at" AndAlso Not sFieldName = "zone_updated_at" AndAlso Not sFieldName = "created_at" Then
                            oData = New DateTime(loData(i).Year, loData(i).Month, loData(i).Day, loData(i).Hour, loData(i).Minute, loData(i).Second)
                        Else
                            oData = loData(i)
                        End If
                    ElseIf TypeOf (conn) Is SqlClient.SqlConnection And lsFields(i).ToLower = "scan_time" Then
                        oData = DateTime.SpecifyKind(DateTime.Parse(loData(i)), DateTimeKind.Unspecified)
                    End If
                End If
                If TypeOf oData Is DateTime Then
                    oData = DateTime.SpecifyKind(oData, DateTimeKind.Unspecified)
                End If

                ' Picture columns on SQL Server are bound as Image parameters.
                If alPictureFields.Contains(sFieldName) AndAlso TypeOf (conn) Is SqlClient.SqlConnection Then
                    sFields &= sFieldName & "=@" & sFieldName & ","
                    Dim dbParam As Common.DbParameter = New SqlParameter("@" & sFieldName, SqlDbType.Image)
                    dbParam.Value = oData
                    cmdUpdate.Parameters.Add(dbParam)
                Else
                    If loData(i) Is Nothing Then
                        sFields &= sFieldName & "=@" & sFieldName & ","
                        m_dbConn.AddNewDBParameter(cmdUpdate, "@" & sFieldName, oData)
                    Else
                        sFields &= sFieldName & "=@" & sFieldName & ","
                        m_dbConn.AddNewDBParameter(cmdUpdate, "@" & sFieldName, oData)
                    End If
                End If
            Next
            sFields = sFields.Substring(0, sFields.Length - 1)

            ' sWhere is appended as given and must carry its own WHERE keyword. Every @name it
            ' uses has to match a field in lsFields, because only those fields are bound.
            cmdUpdate.CommandText = "UPDATE " & sTable & " SET " & sFields & " " & sWhere
            iRowsAffected = cmdUpdate.ExecuteNonQuery

        Catch ex As Exception
            sErr = "Database update failed: " & ex.Message
            ' -1 marks a failure, and the result test below relies on it.
            iRowsAffected = -1
        Finally
            If bCloseConn Then
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
                If cmdUpdate IsNot Nothing Then
                    cmdUpdate.Dispose()
                    cmdUpdate = Nothing
                End If
            Else
                If cmdUpdate IsNot Nothing Then
                    cmdUpdate.Dispose()
                End If
            End If

        End Try
        Return iRowsAffected >= 0

    End Function

    ''' <summary>
    ''' Callback shape that takes a BaseData by reference together with an inserted id.
    ''' </summary>
    Public Delegate Sub UpdateBaseDataDependencies(ByRef bdObject As BaseData, iInserted As Integer)
End Class
