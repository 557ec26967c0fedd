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


#End Region

End Class
