' Saves and loads data-model records generically by reflecting over their fields. Both save
' methods take the table name from the type's ParentTable attribute. They copy each synchronizable
' field into a one-row DataTable and pass it, with a TableMapping that maps every column to the
' same name, to modStartupImportHelpers.SynchronizeGeneric inside a transaction. UpdateOrCreate2
' first prepares type-specific values (password hashes, reader credentials, raw badge data) and
' runs VerifyData. Field lists are cached per runtime type name in the shared m_HTGenericFieldInfo
' table. GetRecord and GetList build a SELECT from the ParentTable, JoinedTable and
' AdditionalWhere attributes plus caller text, then fill new instances through BaseData.Fill.
Imports System.Data.Common
Imports System.Reflection

Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressReports

#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE1006 ' Naming Styles

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI, XPressEntry.IXPressEntryAPICallbacks, XPressEntry.IXPressEntryCommonAPI

#Region "Generic"

    ''' <summary>
    ''' Returns False without setting sErr when r is Nothing. The same object r is changed in place:
    ''' password fields, credential, raw_badge_data and, after an insert, id. A caller that passes
    ''' conn must also pass its transaction and commits or rolls back itself; otherwise a private
    ''' connection and transaction are opened and closed here.
    ''' </summary>
    Private Shared Function UpdateOrCreate2(ByRef r As BaseData, ByRef sErr As String, Optional ByRef iInsertedID As Integer = -1, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean

        If r Is Nothing Then
            Return False
        End If

        ' Names collected here are treated like FieldNotSynchronized fields by both passes below,
        ' so they are left out of the row and the mapping sent to the synchronizer.
        Dim lstNoUpdateFields As New List(Of String)
        Dim bIsUserLastZone As Boolean = False     '#806
        If TypeOf r Is LoginData Then
            Dim l As LoginData = r

            ' With update_password set and a non-empty new_password, a bcrypt salt is derived from
            ' the username and the new password is hashed with it. encryption_method becomes 1.
            ' With update_password set but an empty new_password, salt and password become Nothing
            ' and are still written, as DBNull.
            If l.update_password = True Then
                If Not String.IsNullOrEmpty(l.new_password) Then

                    l.salt = modDatabaseXPE.CreateSalt(modDatabaseXPE.eXPEEncryptionMethod.bcrypt, l.username)
                    l.password = modDatabaseXPE.GetCryptedPassword(l.salt, l.new_password, modDatabaseXPE.eXPEEncryptionMethod.bcrypt)
                    l.pw_creation_date = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
                    l.encryption_method = 1
                Else
                    l.salt = Nothing
                    l.password = Nothing
                End If
            Else
                ' Without update_password the three stored password columns are not sent at all,
                ' so an ordinary profile save carries no password data.
                lstNoUpdateFields.Add("salt")
                lstNoUpdateFields.Add("password")
                lstNoUpdateFields.Add("pw_creation_date")
            End If

            ' For logins the external identity fields are never part of the saved row, whatever
            ' the password flags are.
            lstNoUpdateFields.Add("external_id")
            lstNoUpdateFields.Add("external_data")

        ElseIf TypeOf r Is ReaderData Then
            Dim reader As ReaderData = r

            ' update_credential takes priority over clear_credential when both are set. Clearing
            ' writes an empty string rather than DBNull. With neither flag set, the credential
            ' column is excluded from the row.
            If reader.update_credential = True Then
                reader.credential = modDatabaseXPE.CreateSalt(modDatabaseXPE.eXPEEncryptionMethod.Undefined, Rnd().ToString())
            ElseIf reader.clear_credential = True Then
                reader.credential = ""
            Else
                lstNoUpdateFields.Add("credential")
            End If

        ElseIf TypeOf r Is BadgeData Then
            ' raw_badge_data is recomputed only when the badge has a positive badge_type_id and a
            ' non-empty format is found for it; otherwise the value already on the object is saved
            ' unchanged. The format lookup uses the caller's conn and trans, which can still be
            ' Nothing here. CInt(facility_code) runs before the Try block, so a conversion error
            ' is not caught by this method.
            Dim badge As BadgeData = r

            'Calculate the raw_badge_data 
            If badge.badge_type_id > 0 Then
                'Get the badge format
                Dim sFormat As String = modXpressEntry.getFormatFromBadgeType(badge.badge_type_id, conn, trans, sErr)

                If Not String.IsNullOrEmpty(sFormat) Then
                    Dim raw_badge_data As String = modXpressEntry.CalculateRawBadgeData(badge.badge_no, CInt(badge.facility_code), sFormat, True)

                    badge.raw_badge_data = raw_badge_data

                End If

            End If

        ElseIf TypeOf r Is UserLastZoneData Then                    '#806
            ' The flag changes two arguments of the SynchronizeGeneric call below.
            bIsUserLastZone = True
        ElseIf TypeOf r Is UserProfileData Then

            lstNoUpdateFields.Add("external_id")
            lstNoUpdateFields.Add("external_data")
        End If

        ' The full runtime type name is the cache key, so each concrete subclass of BaseData gets
        ' its own field list.
        Dim key As String = r.GetType.ToString

#Region "Create Generic record for quick usage"
        ' The field list is built only the first time a type is seen and then reused by both save
        ' methods.
        If Not m_HTGenericFieldInfo.Contains(key) Then
            m_HTGenericFieldInfo(key) = BuildFieldInfoFromObject(r.GetType)
        End If
        Dim lstFields As List(Of FieldInfo) = m_HTGenericFieldInfo(key)
#End Region

        Dim table As String = ""
        ' A type without ParentTable cannot be saved; sErr is set and nothing touches the
        ' database.
        Dim parent_table As ParentTable = Attribute.GetCustomAttribute(r.GetType, GetType(ParentTable))

        If parent_table IsNot Nothing Then
            table = parent_table.table_name
        Else
            sErr = "No Attribute Table Name"
            Return False
        End If

        '#806 Begin
        If table = "users_last_zone" Then
            ' users_last_zone records are written to user_occupancy, and the flag is set even when
            ' the runtime type was not UserLastZoneData.
            table = "user_occupancy"
            bIsUserLastZone = True
        End If
        '#806 End

        Dim lstFieldNames As New List(Of String)
        Dim lstFieldValues As New List(Of String)
        Dim dt As New DataTable

        ' The first pass builds the column schema. add_field = True means the field is skipped.
        ' lstDependencies and listed names are always skipped. A FieldNotSynchronized field is
        ' skipped unless one of its named arguments is useInSDK = True; for example,
        ' FieldNotSynchronized(useInSDK:=True) exits the attribute loop with add_field still
        ' False, so the field is kept.
        For Each f As FieldInfo In lstFields
            Dim add_field As Boolean = False

            If f.Name = "lstDependencies" Then
                add_field = True
            ElseIf lstNoUpdateFields.Contains(f.Name) Then
                add_field = True
            Else
                For Each attr As CustomAttributeData In f.CustomAttributes
                    If attr.AttributeType = GetType(FieldNotSynchronized) Then
                        If attr.NamedArguments IsNot Nothing AndAlso attr.NamedArguments.Count > 0 Then
                            Dim found_attribute_sdk As Boolean = False
                            For i As Integer = 0 To attr.NamedArguments.Count - 1
                                'Check if Include in SDK
                                If attr.NamedArguments(i).MemberName = "useInSDK" And attr.NamedArguments(i).TypedValue.Value = True Then
                                    add_field = False
                                    found_attribute_sdk = True
                                    Exit For
                                End If
                            Next
                            If found_attribute_sdk = True Then Exit For
                        End If
                        add_field = True
                    End If
                Next
            End If

            ' These per-type name lists also keep collection or related-object fields of events,
            ' visitors, pictures and NT login mappings out of the row.
            If Not add_field AndAlso Not (TypeOf r Is EventData And {"users", "groups", "zones", "companies"}.Contains(f.Name)) AndAlso Not (TypeOf r Is VisitorData And {"picture", "badges"}.Contains(f.Name)) AndAlso Not (TypeOf r Is PictureData And {"deleted_at"}.Contains(f.Name)) AndAlso Not (TypeOf r Is LoginsNTIDsData And {"external_data", "external_id"}.Contains(f.Name)) Then

                lstFieldNames.Add(f.Name)
                ' Names and values hold the same strings, so the TableMapping pairs each DataTable
                ' column with a database column of the same name.
                lstFieldValues.Add(f.Name)

                ' DataColumn cannot take a Nullable(Of T) type, so nullable fields use their
                ' underlying type and Nothing is stored as DBNull below.
                Dim tyType As Type = Nullable.GetUnderlyingType(f.FieldType)

                'Use the underlying type of nullable fields
                If tyType IsNot Nothing Then
                    dt.Columns.Add(f.Name, tyType)
                Else
                    dt.Columns.Add(f.Name, f.FieldType)
                End If

            End If

        Next

        ' The second pass must apply exactly the same filter as the first. A field that is kept
        ' here but has no column would make dr(f.Name) throw.
        Dim dr As DataRow = dt.NewRow

        For Each f As FieldInfo In lstFields

            Dim add_field As Boolean = False

            If f.Name = "lstDependencies" Then
                add_field = True
            ElseIf lstNoUpdateFields.Contains(f.Name) Then
                add_field = True
            Else
                For Each attr As CustomAttributeData In f.CustomAttributes
                    If attr.AttributeType = GetType(FieldNotSynchronized) Then
                        If attr.NamedArguments IsNot Nothing AndAlso attr.NamedArguments.Count > 0 Then
                            Dim found_attribute_sdk As Boolean = False
                            For i As Integer = 0 To attr.NamedArguments.Count - 1
                                'Check if Include in SDK
                                If attr.NamedArguments(i).MemberName = "useInSDK" And attr.NamedArguments(i).TypedValue.Value = True Then
                                    add_field = False
                                    found_attribute_sdk = True
                                    Exit For
                                End If
                            Next
                            If found_attribute_sdk = True Then Exit For
                        End If
                        add_field = True
                    End If
                Next
            End If

            If Not add_field AndAlso Not (TypeOf r Is EventData And {"users", "groups", "zones", "companies"}.Contains(f.Name)) AndAlso Not (TypeOf r Is VisitorData And {"picture", "badges"}.Contains(f.Name)) AndAlso Not (TypeOf r Is PictureData And {"deleted_at"}.Contains(f.Name)) AndAlso Not (TypeOf r Is LoginsNTIDsData And {"external_data", "external_id"}.Contains(f.Name)) Then

                ' A field that is Nothing becomes DBNull, because a DataRow cannot hold Nothing
                ' for a typed column.
                If f.GetValue(r) Is Nothing Then
                    dr(f.Name) = DBNull.Value
                Else
                    dr(f.Name) = f.GetValue(r)
                End If

            End If
        Next


        '#1900 Begin: Pass existing connection
        Dim bHandleConnInternally As Boolean = conn Is Nothing
        '#1900 End

        Dim bRes As Boolean = False
        ' When no connection was given, a new one is opened from g_sConn and all work below runs
        ' in one private transaction.
        Try
            '#1900 Begin: Pass existing connection to VerifyData()
            If bHandleConnInternally Then
                conn = modDatabase.NewDBConnection(g_sConn)
                conn.Open()

                trans = conn.BeginTransaction
            End If

            '#1061: Add verify data method for queries
            'SDK Users: Check if e-mail already exists for SDK Users
            Dim lstData As New List(Of String)
            ' VerifyData runs on the same connection and transaction before any write. If it
            ' returns False, the save is skipped, bRes stays False and a private transaction is
            ' rolled back.
            bRes = VerifyData(r, table, lstData, conn, trans, sErr)

            If bRes Then

                'Performing checks before running generic synchronization
                Dim rows_changed As Integer = 0

                Dim oMap As New TableMapping(lstFieldNames, lstFieldValues)
                Dim iCounter As Integer = 0
                ' Dynamic commands held by cSynchronizeGeneric are cleared before every save, so
                ' commands left from an earlier table shape are not reused for this row.
                Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands()

                Dim lastClock As String = ""
                ' The fifth argument is False only for last-zone records, which also pass True in
                ' the seventeenth position. Thumbnail size and quality come from the global
                ' settings.
                bRes = modStartupImportHelpers.SynchronizeGeneric(dr, table, "", oMap, Not bIsUserLastZone, conn, trans, rows_changed, sErr, True, True, False, False, False, iInsertedID, False, bIsUserLastZone, "", modXpressEntry.g_Settings.ThumbnailSize, modXpressEntry.g_Settings.ThumbnailQuality, lastClock)

                ' Returning from inside the Try still runs the Finally block; because bRes is
                ' False, a private transaction is rolled back.
                If Not bRes Then
                    sErr = "Error Saving Record: " & sErr
                    Return False
                End If


                ' Only a positive id is copied back, so an update that reports no new id keeps the
                ' record's existing id.
                If iInsertedID > 0 Then
                    r.id = iInsertedID
                End If

                iCounter += 1

                bRes = (iCounter >= 0)
            End If
        Catch ex As Exception
            ' Any exception becomes a False result with the table name in sErr. A transaction
            ' owned by the caller is left for the caller to roll back.
            bRes = False
            sErr = "Error Saving Table: " & table & " : " & ex.Message

        Finally
            ' Commit or rollback and disposal happen only for the connection opened here. A
            ' caller's connection stays open and its transaction stays pending.
            If bHandleConnInternally Then
                If trans IsNot Nothing Then
                    If bRes Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                    End If
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then conn.Close()
                    conn.Dispose()
                End If
            End If
            '#1900 End
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Reduced variant of UpdateOrCreate2 with no type-specific preparation, no VerifyData and no
    ''' list of excluded names. The table comes from the attribute on T, while the cached field list
    ''' comes from r's runtime type. users_last_zone is written to users, with bIsUpdate False in
    ''' both of its argument positions.
    ''' </summary>
    Public Shared Function UpdateOrCreate(Of T As {BaseData, New})(ByRef r As BaseData, ByRef sErr As String, Optional ByRef iInsertedID As Integer = -1, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean

        If r Is Nothing Then
            Return False
        End If

        Dim key As String = r.GetType.ToString

#Region "Create Generic record for quick usage"
        If Not m_HTGenericFieldInfo.Contains(key) Then
            m_HTGenericFieldInfo(key) = BuildFieldInfoFromObject(r.GetType)
        End If
        Dim lstFields As List(Of FieldInfo) = m_HTGenericFieldInfo(key)
#End Region

        Dim table As String = ""
        Dim parent_table As ParentTable = Attribute.GetCustomAttribute(GetType(T), GetType(ParentTable))

        If parent_table IsNot Nothing Then
            table = parent_table.table_name
        Else
            sErr = "No Attribute Table Name"
            Return False
        End If

        Dim bIsUpdate As Boolean = True
        If table = "users_last_zone" Then
            table = "users"
            bIsUpdate = False
        End If

        Dim lstFieldNames As New List(Of String)
        Dim lstFieldValues As New List(Of String)
        Dim dt As New DataTable

        For Each f As FieldInfo In lstFields
            Dim add_field As Boolean = False

            If f.Name = "lstDependencies" Then
                add_field = True
            Else
                For Each attr As CustomAttributeData In f.CustomAttributes
                    ' Here the attribute instance is read, and the field is skipped only when
                    ' useInSDK is False; a FieldNotSynchronized field with useInSDK True is still
                    ' saved.
                    If attr.AttributeType Is GetType(FieldNotSynchronized) Then
                        Dim oNotSynchronized As FieldNotSynchronized = Attribute.GetCustomAttribute(f, GetType(FieldNotSynchronized))
                        If oNotSynchronized IsNot Nothing AndAlso oNotSynchronized.useInSDK = False Then
                            add_field = True
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Only the event and visitor exclusions apply here; picture and NT login fields that
            ' UpdateOrCreate2 drops are kept.
            If Not add_field AndAlso Not (TypeOf r Is EventData And {"users", "groups", "zones", "companies"}.Contains(f.Name)) AndAlso Not (TypeOf r Is VisitorData And {"picture", "badges"}.Contains(f.Name)) Then

                lstFieldNames.Add(f.Name)
                lstFieldValues.Add(f.Name)

                ' Same unwrapping of nullable field types as in UpdateOrCreate2, written as a
                ' single If.
                dt.Columns.Add(f.Name, If(Nullable.GetUnderlyingType(f.FieldType), f.FieldType))

            End If

        Next

        Dim dr As DataRow = dt.NewRow

        ' This filter must stay identical to the one above so that every value written has a
        ' matching column.
        For Each f As FieldInfo In lstFields

            Dim add_field As Boolean = False

            If f.Name = "lstDependencies" Then
                add_field = True
            Else
                For Each attr As CustomAttributeData In f.CustomAttributes
                    If attr.AttributeType Is GetType(FieldNotSynchronized) Then
                        Dim oNotSynchronized As FieldNotSynchronized = Attribute.GetCustomAttribute(f, GetType(FieldNotSynchronized))
                        If oNotSynchronized IsNot Nothing AndAlso oNotSynchronized.useInSDK = False Then
                            add_field = True
                            Exit For
                        End If
                    End If
                Next
            End If

            If Not add_field AndAlso Not (TypeOf r Is EventData And {"users", "groups", "zones", "companies"}.Contains(f.Name)) AndAlso Not (TypeOf r Is VisitorData And {"picture", "badges"}.Contains(f.Name)) Then

                If f.GetValue(r) Is Nothing Then
                    dr(f.Name) = DBNull.Value
                Else
                    dr(f.Name) = f.GetValue(r)
                End If

            End If
        Next


        Dim bRes As Boolean = False
        Dim bHandleConnInternally As Boolean = conn Is Nothing

        Try
            If bHandleConnInternally Then
                conn = modDatabase.NewDBConnection(g_sConn)
                conn.Open()

                trans = conn.BeginTransaction
            End If

            Dim rows_changed As Integer = 0
            Dim oMap As New TableMapping(lstFieldNames, lstFieldValues)
            Dim iCounter As Integer = 0
            Dim lastClock As String = ""
            Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands()
            ' Unlike UpdateOrCreate2, the fifth argument is always True and the returned id is not
            ' copied back to r.
            bRes = modStartupImportHelpers.SynchronizeGeneric(dr, table, "", oMap, True, conn, trans, rows_changed, sErr, bIsUpdate, bIsUpdate, False, False, False, iInsertedID, False, False, "", modXpressEntry.g_Settings.ThumbnailSize, modXpressEntry.g_Settings.ThumbnailQuality, lastClock)

            If Not bRes Then
                sErr = "Error Saving Record: " & sErr
                Return False
            End If

            iCounter += 1

            bRes = (iCounter >= 0)
        Catch ex As Exception
            bRes = False
            sErr = "Error Saving Table: " & table & " : " & ex.Message

        Finally
            If bHandleConnInternally Then
                If trans IsNot Nothing Then
                    If bRes Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                    End If
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then conn.Close()
                    conn.Dispose()
                End If
            End If
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Returns only the first matching row, filled into a new instance of t1. A missing ParentTable
    ''' or an empty sWhere returns Nothing with a message. No rows returns Nothing with "Record Not
    ''' Found". A failed query returns Nothing with whatever sErr GetDataRowsBySQL left. The query
    ''' runs without a transaction.
    ''' </summary>
    Public Shared Function GetRecord(ByVal t1 As System.Type, ByVal sWhere As String, ByRef sErr As String, Optional ByVal add As AdditionalFieldMapping = Nothing, Optional ByVal conn As DbConnection = Nothing) As BaseData

        Dim sTable As String = ""
        Dim join As String = ""

        Dim parent_table As ParentTable = Attribute.GetCustomAttribute(t1, GetType(ParentTable))
        If parent_table Is Nothing Then
            sErr = "No ParentTable Attribute information."
            Return Nothing
        End If

        sTable = parent_table.table_name

        Dim orderBy As String = ""
        orderBy = parent_table.order_by

        Dim join_table As JoinedTable = Attribute.GetCustomAttribute(t1, GetType(JoinedTable))
        If join_table IsNot Nothing Then
            join = join_table.join_name
        End If

        Dim sCols As String = "*"

        'Add additional fields - Except for sSubQuery which can come from the Attribute
        If Not add Is Nothing Then
            ' The optional subquery becomes one extra column named by query_alias, which is later
            ' copied into the field named by add.field_name.
            sCols = sCols & ", (" & add.sSubQuery & ") as " & add.query_alias
        End If

        Dim sSQL As String = "SELECT " & sCols & " FROM " & sTable & join

        If String.IsNullOrEmpty(sWhere) Then
            sErr = "WHERE clause is mandatory"
            Return Nothing
        End If

        ' sWhere may come with or without the keyword. For example, "id = 5" becomes " WHERE id =
        ' 5", and "where id = 5" only gains a leading space, so it does not run into the table or
        ' join text.
        If Not sWhere.TrimStart.ToLower.StartsWith("where") Then
            sWhere = " WHERE " & sWhere
        End If

        If Not sWhere.StartsWith(" ") Then
            sWhere = " " & sWhere
        End If

        sSQL = sSQL & sWhere

        ' Ordering comes only from the ParentTable attribute here; GetRecord has no order
        ' parameter.
        If Not String.IsNullOrEmpty(orderBy) Then
            sSQL = sSQL & " ORDER BY " & orderBy
        End If


        Dim dr As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, conn, Nothing, sErr)

        If dr IsNot Nothing Then

            Dim add_field As System.Reflection.FieldInfo = Nothing

            If Not add Is Nothing Then
                add_field = t1.GetField(add.field_name)
            End If

            If dr.Count > 0 Then
                Dim rec As BaseData = Activator.CreateInstance(t1)
                rec.Fill(dr(0))

                If Not add Is Nothing Then
                    ' The extra column is converted with NullToInteger using -1 as the fallback,
                    ' so the target field is expected to take an integer.
                    add_field.SetValue(rec, NullToInteger(dr(0)(add.query_alias), -1))
                End If

                Return rec

            Else
                sErr = "Record Not Found"
                Return Nothing
            End If

        Else
            Return Nothing
        End If

    End Function

#End Region

    ''' <summary>
    ''' Returns an empty list when nothing matches and Nothing when the query fails or ParentTable
    ''' is missing. sOrder falls back to the attribute's order_by. Example: sWhere "active = 1",
    ''' AdditionalWhere "deleted_at IS NULL", empty sOrder and iLimit 10 gives "SELECT * FROM t
    ''' WHERE active = 1 AND deleted_at IS NULL ORDER BY &lt;order_by&gt; LIMIT 10".
    ''' </summary>
    Public Shared Function GetList(ByVal t1 As System.Type, ByVal sWhere As String, ByVal sOrder As String, ByRef sErr As String, Optional ByVal iLimit As Integer = -1, Optional ByVal iOffset As Integer = -1, Optional ByVal add As AdditionalFieldMapping = Nothing, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As List(Of BaseData)
        Dim sTable As String = ""
        Dim join As String = ""
        Dim additional_where As String = ""

        Dim parent_table As ParentTable = Attribute.GetCustomAttribute(t1, GetType(ParentTable))
        If parent_table Is Nothing Then
            sErr = "No ParentTable Attribute information."
            Return Nothing
        End If

        sTable = parent_table.table_name

        If String.IsNullOrEmpty(sOrder) Then
            sOrder = parent_table.order_by
        End If

        Dim join_table As JoinedTable = Attribute.GetCustomAttribute(t1, GetType(JoinedTable))
        If join_table IsNot Nothing Then
            join = join_table.join_name
        End If

        ' The type-level AdditionalWhere condition is always applied, either joined to the
        ' caller's filter with AND or as the only WHERE condition.
        Dim add_where As AdditionalWhere = Attribute.GetCustomAttribute(t1, GetType(AdditionalWhere))
        If add_where IsNot Nothing Then
            additional_where = add_where.additional_where
        End If

        Dim sCols As String = "*"

        'Add additional fields - Except for sSubQuery which can come from the Attribute
        If Not add Is Nothing Then
            sCols = sCols & ", (" & add.sSubQuery & ") as " & add.query_alias
        End If

        ' UserData lists also select the user-defined field columns. The shared g_UDF definition
        ' is read under g_UDFLockObject. TrimEnd removes a trailing comma, for example turning
        ' "*," into "*" when the builder returns no columns.
        If t1 Is GetType(UserData) Then
            SyncLock g_UDFLockObject
                sCols += "," + BuildUserUDFQueries(g_UDF)
            End SyncLock
            sCols = sCols.TrimEnd(","c)
        End If


        Dim sSQL As String = "SELECT " & sCols & " FROM " & sTable & join


        If Not String.IsNullOrEmpty(sWhere) Then

            If Not sWhere.TrimStart.ToLower.StartsWith("where") Then
                sWhere = " WHERE " & sWhere
            End If
            If Not sWhere.StartsWith(" ") Then
                sWhere = " " & sWhere
            End If
            sSQL += sWhere

            'Add the Additional Where if any
            If Not String.IsNullOrWhiteSpace(additional_where) Then
                ' The attribute condition is appended after the caller's text as it stands, so it
                ' binds to whatever expression sWhere ends with.
                sSQL = sSQL & " AND " & additional_where
            End If
        ElseIf Not String.IsNullOrEmpty(additional_where) Then
            'Add the Additional Where if any
            sSQL += " WHERE " & additional_where
        End If

        If Not String.IsNullOrEmpty(sOrder) Then sSQL += " ORDER BY " & sOrder

        ' Limit and offset are added only for positive values; the default -1 and 0 both leave the
        ' result unbounded and unshifted.
        If iLimit > 0 Then sSQL += " LIMIT " & iLimit

        If iOffset > 0 Then sSQL += " OFFSET " & iOffset

        Dim dr As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, conn, trans, sErr)

        If dr IsNot Nothing Then

            Dim add_field As System.Reflection.FieldInfo = Nothing

            If Not add Is Nothing Then
                add_field = t1.GetField(add.field_name)
            End If

            Dim lst As New List(Of BaseData)

            ' Each row becomes a new t1 instance in query order, so the list follows the ORDER BY
            ' applied above.
            For i As Integer = 0 To dr.Count - 1
                Dim rec As BaseData = Activator.CreateInstance(t1)
                rec.Fill(dr(i))

                If Not add Is Nothing Then
                    add_field.SetValue(rec, NullToInteger(dr(i)(add.query_alias), -1))
                End If

                lst.Add(rec)
            Next

            Return lst

        Else
            Return Nothing
        End If

    End Function

End Class
