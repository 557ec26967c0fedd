Imports System.Reflection
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Serialization

Imports XPressEntry

Imports Ralvaria.ScheduleTimer
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Alerts

Imports XPressReportsBackend

<System.ComponentModel.DesignerCategory("code")>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI

#Region "New SOAP calls"

    ''' <summary>
    ''' Function to Create or Update a record of type xxxData
    ''' </summary>
    ''' <param name="r">Data Object (xxxData) to change</param>
    ''' <param name="sErr">Error String</param>
    ''' <param name="iInsertedID">ID of the inserted record</param>
    ''' <param name="conn">Database Connection</param>
    ''' <param name="trans">Database Transaction</param>
    Private Shared Function UpdateOrCreate2(ByRef r As BaseData, ByRef sErr As String, Optional ByRef iInsertedID As Integer = -1, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        If r Is Nothing Then
            Return False
        End If
        Dim bOK As Boolean = False
        '*********************************************************************************************
        ' Do not save fields specified in commandColumnNamesPassedIn
        '*********************************************************************************************
        Dim commandColumnNamesPassedIn As New List(Of String)

        Dim bDonotThrowErrorIfSQLCommandsCouldNotBeRetrieved As Boolean = False '++ 4.0

        '++ 4.1

        If TypeOf r Is UserData Then


            Dim ud As UserData = CType(r, UserData)
            If ud.update_password Then

                Dim sSalt As String = CreateSalt(ud.login)
                If Not String.IsNullOrEmpty(ud.new_password) Then
                    ud.salt = sSalt
                    ud.crypted_password = CreateSaltedPass(sSalt, ud.new_password)
                Else
                    ud.salt = Nothing
                    ud.crypted_password = Nothing
                End If

            Else
                commandColumnNamesPassedIn.Add("salt")
                commandColumnNamesPassedIn.Add("crypted_password")
            End If

        ElseIf TypeOf r Is ReaderData Then

            Dim rr As ReaderData = CType(r, ReaderData)
            If rr.update_credential Then
                Dim randomBytes(15) As Byte
                Using rng As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create()
                    rng.GetBytes(randomBytes)
                End Using
                rr.credential = CreateSalt(Convert.ToBase64String(randomBytes) & Now.ToLongTimeString())
            ElseIf rr.clear_credential Then
                rr.credential = ""
            Else
                commandColumnNamesPassedIn.Add("credential")
            End If

        ElseIf TypeOf r Is BadgeData Then

            Dim br As BadgeData = CType(r, BadgeData)
            If br.badge_type_id > 0 Then
                Dim format As String = modXpressEntry.getFormatFromBadgeType(br.badge_type_id, conn, trans, sErr)
                If Not String.IsNullOrEmpty(format) Then
                    Dim raw_data As String = modXpressEntry.CalculateRawBadgeData(br.badge_no, br.facility_code, format, True)
                    br.raw_badge_data = raw_data
                End If
            End If

        ElseIf TypeOf r Is UserLastZoneData Then
            bDonotThrowErrorIfSQLCommandsCouldNotBeRetrieved = True ' Since this data row just have a field ID
        End If

        ' End of 4.1

        Dim aTypeString As String = r.GetType.ToString
        If Not m_HTGenericFieldInfo.Contains(aTypeString) Then
            m_HTGenericFieldInfo(aTypeString) = modDataManagerClasses.BuildFieldInfoFromObject(r.GetType)
        End If

        Dim arFieldInfo As List(Of FieldInfo) = CType(m_HTGenericFieldInfo(aTypeString), List(Of FieldInfo))

        Dim sTable As String = ""

        Dim pt As ParentTable = CType(Attribute.GetCustomAttribute(r.GetType, GetType(ParentTable)), ParentTable)
        If pt IsNot Nothing Then
            sTable = pt.table_name
        Else
            sErr = "No Attribute Table Name"
            Return False
        End If

        If sTable = "users_last_zone" Then
            sTable = "user_occupancy"
            bDonotThrowErrorIfSQLCommandsCouldNotBeRetrieved = True ' Since this data row just have a field ID
        End If

        Dim arColumns As New List(Of String)
        Dim arColumnsWithParam As New List(Of String)
        Dim dtAllSame As New DataTable
        '*********************************************************************************************

        '*********************************************************************************************
        For Each fldItem As FieldInfo In arFieldInfo
            Dim bSkipThisField As Boolean = False

            If fldItem.Name = "lstDependencies" Then Continue For   '++ 4.0
            If commandColumnNamesPassedIn.Contains(fldItem.Name) Then
                bSkipThisField = True
            Else
                For Each CustomAttributeItem As CustomAttributeData In fldItem.CustomAttributes

                    If CustomAttributeItem.AttributeType Is GetType(FieldNotSynchronized) Then
                        If CustomAttributeItem.NamedArguments IsNot Nothing AndAlso CustomAttributeItem.NamedArguments.Count > 0 Then
                            Dim bfound As Boolean = False
                            For i As Integer = 0 To CustomAttributeItem.NamedArguments.Count - 1

                                Dim cna As CustomAttributeNamedArgument = CustomAttributeItem.NamedArguments(i)

                                If cna.MemberName = "useInSDK" And CustomAttributeItem.NamedArguments(0).TypedValue.Value = True Then
                                    bSkipThisField = False
                                    bfound = True
                                    Exit For
                                End If

                            Next
                            If bfound Then Exit For
                        End If

                        bSkipThisField = True
                    End If
                Next
            End If
            '*********************************************************************************************
            '*** Do not save these fields in UpdateOrCreate ************************************************
            '*********************************************************************************************
            If bSkipThisField Then Continue For
            If ((TypeOf r Is EventData AndAlso (fldItem.Name = "users" OrElse fldItem.Name = "groups" OrElse fldItem.Name = "zones" OrElse fldItem.Name = "companies"))) Then Continue For
            If ((TypeOf r Is VisitorData AndAlso (fldItem.Name = "picture" OrElse fldItem.Name = "badges"))) Then Continue For
            If ((TypeOf r Is PictureData AndAlso fldItem.Name = "deleted_at")) Then Continue For
            If ((TypeOf r Is LoginsNTIDsData AndAlso (fldItem.Name = "external_data" OrElse fldItem.Name = "external_id"))) Then Continue For
            '*********************************************************************************************

            arColumns.Add(fldItem.Name)
            arColumnsWithParam.Add(fldItem.Name)


            Dim underlyingTypeOfNuable As Type = System.Nullable.GetUnderlyingType(fldItem.FieldType)
            If underlyingTypeOfNuable IsNot Nothing Then
                dtAllSame.Columns.Add(fldItem.Name, underlyingTypeOfNuable)
            Else
                dtAllSame.Columns.Add(fldItem.Name, fldItem.FieldType)
            End If


        Next
        Dim drAllSame As DataRow = dtAllSame.NewRow
        '*********************************************************************************************

        '*********************************************************************************************
        ' Create the parameter row
        '*********************************************************************************************
        For Each f As FieldInfo In arFieldInfo
            Dim bSkipThisField As Boolean = False
            If f.Name = "lstDependencies" Then Continue For   '++ 4.0
            If commandColumnNamesPassedIn.Contains(f.Name) Then
                bSkipThisField = True
            Else
                For Each CustomAttributeItem As CustomAttributeData In f.CustomAttributes

                    If CustomAttributeItem.AttributeType Is GetType(FieldNotSynchronized) Then

                        If CustomAttributeItem.NamedArguments IsNot Nothing AndAlso CustomAttributeItem.NamedArguments.Count > 0 Then
                            Dim bfound As Boolean = False
                            For i As Integer = 0 To CustomAttributeItem.NamedArguments.Count - 1

                                Dim cna As CustomAttributeNamedArgument = CustomAttributeItem.NamedArguments(i)

                                If cna.MemberName = "useInSDK" And CustomAttributeItem.NamedArguments(0).TypedValue.Value = True Then
                                    bSkipThisField = False
                                    bfound = True
                                    Exit For
                                End If

                            Next
                            If bfound Then Exit For
                        End If
                        bSkipThisField = True
                    End If

                Next
            End If

            '*********************************************************************************************
            '*** Do not save these fields in UpdateOrCreate ************************************************
            '*********************************************************************************************
            If bSkipThisField Then Continue For
            If ((TypeOf r Is EventData AndAlso (f.Name = "users" OrElse f.Name = "groups" OrElse f.Name = "zones" OrElse f.Name = "companies"))) Then Continue For
            If ((TypeOf r Is VisitorData AndAlso (f.Name = "picture" OrElse f.Name = "badges"))) Then Continue For
            If ((TypeOf r Is PictureData AndAlso f.Name = "deleted_at")) Then Continue For
            If ((TypeOf r Is LoginsNTIDsData AndAlso (f.Name = "external_data" OrElse f.Name = "external_id"))) Then Continue For
            '*********************************************************************************************

            If f.GetValue(r) Is Nothing Then
                drAllSame(f.Name) = DBNull.Value
            Else
                drAllSame(f.Name) = f.GetValue(r)
            End If
        Next
        '*********************************************************************************************

        Dim bDontClose As Boolean = conn IsNot Nothing

        Try
            If Not bDontClose Then

                conn = modDatabase.NewDBConnection(g_sConn)
                conn.Open()

                trans = conn.BeginTransaction()
            End If

            Dim sPKFields As New List(Of String)
            bOK = VerifyData(r, sTable, sPKFields, conn, trans, sErr)

            If bOK Then

                Dim iCount As Integer = 0
                Dim Ld As New TableMapping(arColumns, arColumnsWithParam)

                Dim iRecordCountCollection As Integer = 0 '++ 5.0

                Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands() '++ 4.0
                Dim ld_changed_fields As String = ""

                bOK = SynchronizeGeneric(drAllSame, sTable, "", Ld, Not bDonotThrowErrorIfSQLCommandsCouldNotBeRetrieved, conn, trans, iCount, sErr, True, True, False, False, False, iInsertedID, False, bDonotThrowErrorIfSQLCommandsCouldNotBeRetrieved, "", g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality, ld_changed_fields)
                If Not bOK Then
                    sErr = "Error Saving Record: " & sErr
                    Return False
                End If

                If iInsertedID > 0 Then
                    r.id = iInsertedID
                End If

                iRecordCountCollection += 1 '++ 5.0

                bOK = iRecordCountCollection >= 0

            End If

        Catch ex As Exception
            bOK = False
            sErr = "Error Saving Table: " & sTable & " : " & ex.Message

        Finally
            If Not bDontClose Then

                If trans IsNot Nothing Then
                    If bOK Then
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

        Return bOK
    End Function

    ''' <summary>
    ''' Function to Create or Update a record of type xxxData
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="r">Data Object (xxxData) to change</param>
    ''' <param name="sErr">Error String</param>
    ''' <param name="iInsertedID">ID of the inserted record</param>
    ''' <param name="conn">Database Connection</param>
    ''' <param name="trans">Database Transaction</param>
    Public Shared Function UpdateOrCreate(Of T As {BaseData, New})(ByRef r As BaseData, ByRef sErr As String, Optional ByRef iInsertedID As Integer = -1, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        If r Is Nothing Then
            Return False
        End If

        Dim aTypeString As String = r.GetType.ToString
        If Not m_HTGenericFieldInfo.Contains(aTypeString) Then
            m_HTGenericFieldInfo(aTypeString) = modDataManagerClasses.BuildFieldInfoFromObject(r.GetType)
        End If

        Dim arFieldInfo As List(Of FieldInfo) = CType(m_HTGenericFieldInfo(aTypeString), List(Of FieldInfo))

        Dim sTable As String = ""

        Dim pt As ParentTable = CType(Attribute.GetCustomAttribute(GetType(T), GetType(ParentTable)), ParentTable)
        If pt IsNot Nothing Then
            sTable = pt.table_name
        Else
            sErr = "No Attribute Table Name"
            Return False
        End If

        Dim bIdentifyByID As Boolean = True
        If sTable = "users_last_zone" Then
            sTable = "users"
            bIdentifyByID = False
        End If

        Dim arColumns As New List(Of String)
        Dim arColumnsWithParam As New List(Of String)
        Dim dtAllSame As New DataTable
        '*********************************************************************************************

        '*********************************************************************************************
        For Each fldItem As FieldInfo In arFieldInfo
            Dim bSkipThisField As Boolean = False

            If fldItem.Name = "lstDependencies" Then
                bSkipThisField = True
            Else
                For Each CustomAttributeItem As CustomAttributeData In fldItem.CustomAttributes
                    If CustomAttributeItem.AttributeType Is GetType(FieldNotSynchronized) Then
                        Dim fns As FieldNotSynchronized = CType(Attribute.GetCustomAttribute(GetType(T), GetType(FieldNotSynchronized)), FieldNotSynchronized)
                        If fns IsNot Nothing AndAlso Not fns.useInSDK Then
                            bSkipThisField = True
                            Exit For
                        End If
                    End If
                Next
            End If
            '*********************************************************************************************
            '*** Do not save these fields in UpdateOrCreate ************************************************
            '*********************************************************************************************
            If bSkipThisField Then Continue For
            If ((TypeOf r Is EventData AndAlso (fldItem.Name = "users" OrElse fldItem.Name = "groups" OrElse fldItem.Name = "zones" OrElse fldItem.Name = "companies"))) Then Continue For
            If ((TypeOf r Is VisitorData AndAlso (fldItem.Name = "picture" OrElse fldItem.Name = "badges"))) Then Continue For
            '*********************************************************************************************

            arColumns.Add(fldItem.Name)
            arColumnsWithParam.Add(fldItem.Name)
            dtAllSame.Columns.Add(fldItem.Name, fldItem.FieldType)
        Next
        Dim drAllSame As DataRow = dtAllSame.NewRow
        '*********************************************************************************************

        '*********************************************************************************************
        ' Create the parameter row
        '*********************************************************************************************
        For Each f As FieldInfo In arFieldInfo
            Dim bSkipThisField As Boolean = False

            If f.Name = "lstDependencies" Then
                bSkipThisField = True
            Else
                For Each CustomAttributeItem As CustomAttributeData In f.CustomAttributes
                    If CustomAttributeItem.AttributeType Is GetType(FieldNotSynchronized) Then
                        Dim fns As FieldNotSynchronized = CType(Attribute.GetCustomAttribute(GetType(T), GetType(FieldNotSynchronized)), FieldNotSynchronized)
                        If fns IsNot Nothing AndAlso Not fns.useInSDK Then
                            bSkipThisField = True
                            Exit For
                        End If
                    End If
                Next
            End If
            '*********************************************************************************************
            '*** Do not save these fields in UpdateOrCreate ************************************************
            '*********************************************************************************************
            If bSkipThisField Then Continue For
            If ((TypeOf r Is EventData AndAlso (f.Name = "users" OrElse f.Name = "groups" OrElse f.Name = "zones" OrElse f.Name = "companies"))) Then Continue For
            If ((TypeOf r Is VisitorData AndAlso (f.Name = "picture" OrElse f.Name = "badges"))) Then Continue For
            '*********************************************************************************************

            If f.GetValue(r) Is Nothing Then
                drAllSame(f.Name) = DBNull.Value
            Else
                drAllSame(f.Name) = f.GetValue(r)
            End If
        Next
        '*********************************************************************************************

        Dim bOK As Boolean = False
        Dim bDontClose As Boolean = conn IsNot Nothing

        Try
            If Not bDontClose Then

                conn = modDatabase.NewDBConnection(g_sConn)
                conn.Open()

                trans = conn.BeginTransaction()
            End If

            Dim iCount As Integer = 0
            Dim Ld As New TableMapping(arColumns, arColumnsWithParam)

            Dim iRecordCountCollection As Integer = 0
            Dim ld_changed_fields As String = ""

            Ralvaria.DatabaseSync.cSynchronizeGeneric.ClearDynamicCommands()

            bOK = SynchronizeGeneric(drAllSame, sTable, "", Ld, True, conn, trans, iCount, sErr, bIdentifyByID, bIdentifyByID, False, False, False, iInsertedID, False, False, "", g_Settings.ThumbnailSize, g_Settings.ThumbnailQuality, ld_changed_fields)
            If Not bOK Then
                sErr = "Error Saving Record: " & sErr
                Return False
            End If

            iRecordCountCollection += 1

            bOK = iRecordCountCollection >= 0

        Catch ex As Exception
            bOK = False
            sErr = "Error Saving Table: " & sTable & " : " & ex.Message

        Finally
            If Not bDontClose Then

                If trans IsNot Nothing Then
                    If bOK Then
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

        Return bOK
    End Function

    ''' <summary>
    ''' Function to get a xxxData record
    ''' </summary>
    ''' <param name="t1">Type of the record</param>
    ''' <param name="sWhere">Where clause</param>
    ''' <param name="sErr">Error String</param>
    ''' <param name="add">Additional Mapping (i.e. equivalent to Unique in User Table for TPN)</param>
    ''' <param name="conn">Database Connection</param>
    Public Shared Function GetRecord(t1 As Type, sWhere As String, ByRef sErr As String, Optional ByVal add As AdditionalFieldMapping = Nothing, Optional conn As DbConnection = Nothing) As BaseData

        Dim sColumns As String = ""
        Dim sTable As String = ""
        Dim sJoin As String = ""

        Dim pt As ParentTable = CType(Attribute.GetCustomAttribute(t1, GetType(ParentTable)), ParentTable)
        If pt Is Nothing Then
            sErr = "No ParentTable Attribute information."
            Return Nothing
        End If
        sTable = pt.table_name

        Dim sOrderBy As String = ""
        sOrderBy = pt.order_by

        Dim jt As JoinedTable = CType(Attribute.GetCustomAttribute(t1, GetType(JoinedTable)), JoinedTable)
        If jt IsNot Nothing Then
            sJoin = jt.join_name
        End If

        If sColumns = "" Then sColumns = "*"
        If add IsNot Nothing Then sColumns &= ", (" & add.sSubQuery & ") as " & add.query_alias

        Dim sSQL As String = "SELECT " & sColumns & " FROM " & sTable & sJoin
        If String.IsNullOrEmpty(sWhere) Then
            sErr = "WHERE clause is mandatory"
            Return Nothing
        End If

        If Not sWhere.TrimStart(Nothing).ToLower.StartsWith("where") Then
            sWhere = " WHERE " & sWhere
        End If

        If Not sWhere.StartsWith(" ") Then
            sWhere = " " & sWhere
        End If

        sSQL &= sWhere

        If sOrderBy <> "" Then sSQL &= " ORDER BY " & sOrderBy

        Dim rows As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, conn, Nothing, sErr, -1)
        If rows IsNot Nothing Then

            Dim subQueryField As FieldInfo = Nothing

            If add IsNot Nothing Then
                subQueryField = t1.GetField(add.field_name)
            End If

            If rows.Count > 0 Then
                Dim r1 As BaseData = CType(Activator.CreateInstance(t1), BaseData)
                r1.Fill(rows(0))

                If add IsNot Nothing Then
                    subQueryField.SetValue(r1, NullToInteger(rows(0)(add.query_alias), -1))
                End If

                Return r1
            Else
                sErr = "Record Not Found"
                Return Nothing
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Function to get a xxxData list
    ''' </summary>
    ''' <param name="t1">Type of the records</param>
    ''' <param name="sWhere">Where clause</param>
    ''' <param name="sOrder">Order by</param>
    ''' <param name="sErr">Error String</param>
    ''' <param name="iLimit">Limit of the number of rows to return</param>
    ''' <param name="iOffset">Offset to skip records from the beginning</param>
    ''' <param name="add">Additional Mapping (i.e. equivalent to Unique in User Table for TPN)</param>
    Public Shared Function GetList(t1 As Type, sWhere As String, sOrder As String, ByRef sErr As String, Optional iLimit As Integer = -1, Optional iOffset As Integer = -1, Optional ByVal add As AdditionalFieldMapping = Nothing, Optional conn As DbConnection = Nothing) As List(Of BaseData)

        Dim sColumns As String = ""
        Dim sTable As String = ""
        Dim sJoin As String = ""
        Dim sAdditionWhere As String = ""

        Dim pt As ParentTable = CType(Attribute.GetCustomAttribute(t1, GetType(ParentTable)), ParentTable)
        If pt Is Nothing Then
            sErr = "No ParentTable Attribute information."
            Return Nothing
        End If
        sTable = pt.table_name

        Dim sOrderBy As String = sOrder
        If String.IsNullOrEmpty(sOrder) Then
            sOrderBy = pt.order_by
        End If

        Dim jt As JoinedTable = CType(Attribute.GetCustomAttribute(t1, GetType(JoinedTable)), JoinedTable)
        If jt IsNot Nothing Then
            sJoin = jt.join_name
        End If

        Dim awAttribute As AdditionalWhere = CType(Attribute.GetCustomAttribute(t1, GetType(AdditionalWhere)), AdditionalWhere)
        If awAttribute IsNot Nothing Then
            sAdditionWhere = awAttribute.additional_where
        End If

        If sColumns = "" Then sColumns = "*"
        If add IsNot Nothing Then sColumns &= ", (" & add.sSubQuery & ") as " & add.query_alias

        If t1 Is GetType(UserData) Then
            SyncLock g_UDFLockObject
                sColumns &= "," & BuildUserUDFQueries(g_UDF)
            End SyncLock

            sColumns = sColumns.TrimEnd(","c)
        End If


        Dim sSQL As String = "SELECT " & sColumns & " FROM " & sTable & sJoin

        If Not String.IsNullOrEmpty(sWhere) Then

            If Not sWhere.TrimStart(Nothing).ToLower.StartsWith("where") Then
                sWhere = " WHERE " & sWhere
            End If

            If Not sWhere.StartsWith(" ") Then
                sWhere = " " & sWhere
            End If

            sSQL &= sWhere
            If Not String.IsNullOrWhiteSpace(sAdditionWhere) Then
                sSQL &= " AND " & sAdditionWhere
            End If
        ElseIf Not String.IsNullOrEmpty(sAdditionWhere) Then
            sSQL &= " WHERE " & sAdditionWhere
        End If

        If sOrderBy <> "" Then sSQL &= " ORDER BY " & sOrderBy

        If iLimit > 0 Then
            sSQL &= " LIMIT " & iLimit
        End If
        If iOffset > 0 Then sSQL &= " OFFSET " & iOffset

        Dim rows As DataRowCollection = modDatabase.GetDataRowsBySQL(sSQL, conn, Nothing, sErr, -1)
        If rows IsNot Nothing Then

            Dim subQueryField As FieldInfo = Nothing

            If add IsNot Nothing Then
                subQueryField = t1.GetField(add.field_name)
            End If

            Dim arr As New List(Of BaseData)

            For i As Integer = 0 To rows.Count - 1

                Dim r1 As BaseData = CType(Activator.CreateInstance(t1), BaseData)

                r1.Fill(rows(i))

                If add IsNot Nothing Then
                    subQueryField.SetValue(r1, NullToInteger(rows(i)(add.query_alias), -1))
                End If

                arr.Add(r1)

            Next

            Return arr

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Saves the User Occupancy Information (Last Zone) for a list of users
    ''' </summary>
    Sub SaveUserOccupancyHelper(lst As List(Of UserLastZoneData))

        If lst Is Nothing OrElse lst.Count = 0 Then Exit Sub
        ' Save the user Occupancy

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        ' 5.0 performance improvement.

        Try
            conn = modDatabase.NewDBConnection(g_sConn)
            conn.Open()

            trans = conn.BeginTransaction()
            For Each lz In lst
                SaveUserOccupancy(lz, conn, trans, "")
            Next


            If trans IsNot Nothing Then trans.Commit()

        Catch ex As Exception
            WriteLog("Error saving user occupancy: " & ex.Message)
            If trans IsNot Nothing Then trans.Rollback()

        Finally
            If conn IsNot Nothing Then
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        UserLastZoneHasChanged(lst)

    End Sub

    ''' <summary>
    ''' Triggers the User Moved Event
    ''' </summary>
    ''' <param name="lst">List of User with the zone they just moved to (zone can be zero if not inside any zone)</param>
    ''' <remarks></remarks>
    Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData)) Implements XPressEntry.IXPressEntryAPICallbacks.UserLastZoneHasChanged
        ' Callback
        RecordsAddedOrUpdatedHandler(New List(Of BaseData)(lst))
    End Sub


#End Region

End Class
