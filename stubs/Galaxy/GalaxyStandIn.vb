' Stand-in for the Galaxy API WCF service (contract IGalaxyAPIService of 023_GalaxyDataManagerPlugin, linked here) that
' 023 calls over net.tcp. It keeps a store of tables (CARDHOLDERS, CARDS, ACCESS_GROUPS, AREAS, SCHEDULES, READERS,
' READER_TYPES, ACCESS_GROUP_READERS, ACCESS_GROUP_AREAS, CARDHOLDER_ACCESS_GROUPS, LAST_ACCESS, LOOPS, ACTIVITIES),
' seeded through the service's own stored procedures or a DataSet XML seed file, and answers every call from it.
' Mono's WCF has no Windows transport security on net.tcp: both sides use NetTcpBinding(SecurityMode.None).
Imports System.ServiceModel

Public Class cGalaxyStandIn
    ''' <summary>
    ''' The whole store lives only in this in-memory DataSet and is never written back to the seed
    ''' file, so anything added through the service is lost when the process ends; the real service
    ''' keeps its data in the Galaxy database that its stored procedures run on.
    ''' </summary>
    Public ReadOnly Store As New DataSet("Galaxy")
    Private m_host As ServiceHost

    Private Shared ReadOnly s_Tables As String() = {
        "CARDHOLDERS:EMPLOYEE_ID/i,COMMON_ID,FIRST_NAME,LAST_NAME,MIDDLE_NAME,PHONE,POSTAL_CODE,STATE,CITY,ADDRESS1,ADDRESS2,EMAIL,CARD_DISABLED/b,MODIFIED_DATE/d,IMAGE/x,WHEN_SAVED/d",
        "CARDS:CARD_ID/i,EMPLOYEE_ID/i,ID_CODE_26W,FACILITY_CODE/i,FULL_CARD_CODE,CARD_DISABLED/b,ACTIVE_DATE/d,EXPIRE_DATE/d,ACCESS_PROFILE,MODIFIED_DATE/d",
        "LOOPS:LOOP_ID/i,LOOP_NAME",
        "ACCESS_GROUPS:ACCESS_GROUP_NUMBER/i,LOOP_ID/i,NAME,LOOP_NAME",
        "AREAS:LOOP_ID/i,AREA_NUMBER/i,AREA_NAME,LOOP_NAME",
        "SCHEDULES:LOOP_ID/i,SCHEDULE_NUMBER/i,NAME,SUNDAY/x,MONDAY/x,TUESDAY/x,WEDNESDAY/x,THURSDAY/x,FRIDAY/x,SATURDAY/x",
        "READERS:READER_ID/i,READER_NAME,READER_TYPE_ID/i",
        "READER_TYPES:READER_TYPE_ID/i,NAME",
        "ACCESS_GROUP_READERS:ACCESS_GROUP_NUMBER/i,ACCESS_GROUP_LOOP_ID/i,READER_ID/i,SCHEDULE_NUMBER/i",
        "ACCESS_GROUP_AREAS:ACCESS_GROUP_NUMBER/i,ACCESS_GROUP_LOOP_ID/i,WHOS_IN_AREA_LOOP_ID/i,WHOS_IN_AREA_NUMBER/i",
        "CARDHOLDER_ACCESS_GROUPS:EMPLOYEE_ID/i,ACCESS_GROUP_NUMBER/i,LOOP_ID/i,LAST_MODIFIED_DT/d",
        "LAST_ACCESS:EMPLOYEE_ID/i,DT_LAST_ACCESS/d,AREA_LOOP_ID/i,AREA_NUMBER/i",
        "ACTIVITIES:EMPLOYEE_ID/i,CARD_ID/i,READER_ID/i,TIMESTAMP/d,TRANSACTION_CODE/i,SEQUENCE_NUMBER/i",
        "SETTINGS:NAME,VALUE"}

    Public Sub New(Optional sSeedFile As String = "")
        For Each sTable In s_Tables
            Dim dt = Store.Tables.Add(sTable.Split(":"c)(0))
            For Each sCol In sTable.Split(":"c)(1).Split(","c)
                Dim a = sCol.Split("/"c)
                dt.Columns.Add(a(0), If(a.Length = 1, GetType(String), If(a(1) = "i", GetType(Integer), If(a(1) = "b", GetType(Boolean), If(a(1) = "d", GetType(Date), GetType(Byte()))))))
            Next
        Next
        If sSeedFile <> "" Then Store.ReadXml(sSeedFile, XmlReadMode.IgnoreSchema)
    End Sub

    Public Sub Start(iPort As Integer)
        m_host = New ServiceHost(New cGalaxyService(Store))
        m_host.AddServiceEndpoint(GetType(IGalaxyAPIService), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Int32.MaxValue}, "net.tcp://localhost:" & iPort & "/galaxy_api")
        m_host.Open()
    End Sub

    Public Sub [Stop]()
        m_host.Close(TimeSpan.FromSeconds(2))
    End Sub

    Public Shared Sub Main(args As String())
        Dim host As New cGalaxyStandIn(If(args.Length > 1, args(1), ""))
        host.Start(CInt(args(0)))
        Console.WriteLine("Galaxy stand-in on net.tcp://localhost:" & args(0) & "/galaxy_api; Enter stops it.")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class cGalaxyService
    Implements IGalaxyAPIService
    Private ReadOnly m_ds As DataSet

    Public Sub New(ds As DataSet)
        m_ds = ds
    End Sub

    ' The rows of a table that pass the filter, at most iLimit of them (-1: all), from the 1-based iStart on.
    Private Function Rows(sTable As String, Optional fnKeep As Func(Of DataRow, Boolean) = Nothing, Optional iLimit As Integer = -1, Optional iStart As Integer = 1) As DataTable
        Dim dt = m_ds.Tables(sTable).Clone()
        For Each r In m_ds.Tables(sTable).Rows.Cast(Of DataRow)().Where(Function(x) fnKeep Is Nothing OrElse fnKeep(x)).Skip(iStart - 1).Take(If(iLimit < 0, Integer.MaxValue, iLimit))
            dt.ImportRow(r)
        Next
        Return dt
    End Function

    ' Rows changed after sSince ("" for all).
    Private Shared Function Since(sSince As String, sField As String) As Func(Of DataRow, Boolean)
        Return Function(r) sSince = "" OrElse (Not IsDBNull(r(sField)) AndAlso CDate(r(sField)) > Date.Parse(sSince))
    End Function

    Private Shared Function OfTypes(sReaderTypeIDs As String, r As DataRow) As Boolean
        Return sReaderTypeIDs = "" OrElse sReaderTypeIDs.Split(","c).Select(Function(s) s.Trim()).Contains(CStr(r("READER_TYPE_ID")))
    End Function

    Public Function GetActivities(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetActivities
        Return Rows("ACTIVITIES", Since(MODIFIED_DATE, "TIMESTAMP"), iLimit)
    End Function

    Public Function GetAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAreas
        Return Rows("AREAS")
    End Function

    Public Function GetLoops(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetLoops
        Return Rows("LOOPS")
    End Function

    Public Function GetCardholderAccessGroups(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderAccessGroups
        Return Rows("CARDHOLDER_ACCESS_GROUPS", Since(sLastModified, "LAST_MODIFIED_DT"), iLimit)
    End Function

    Public Function GetCardholderLastAccess(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderLastAccess
        Return Rows("LAST_ACCESS", Since(sLastModified, "DT_LAST_ACCESS"), iLimit)
    End Function

    Public Function GetAccessGroups(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroups
        Return Rows("ACCESS_GROUPS")
    End Function

    Public Function GetAccessGroupsAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsAreas
        Return Rows("ACCESS_GROUP_AREAS")
    End Function

    Public Function GetAccessGroupsReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsReaders
        Dim lstReaders = Rows("READERS", Function(r) OfTypes(sReaderTypeIDs, r)).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("READER_ID"))).ToList()
        Return Rows("ACCESS_GROUP_READERS", Function(r) lstReaders.Contains(CInt(r("READER_ID"))))
    End Function

    Public Function GetTimeZones(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetTimeZones
        Return Rows("SCHEDULES")
    End Function

    Public Function GetCardholderImages(WHEN_SAVED As String, iLimit As Integer, iStartRow As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderImages
        Dim dt = Rows("CARDHOLDERS", Function(r) Not IsDBNull(r("IMAGE")) AndAlso Since(WHEN_SAVED, "WHEN_SAVED")(r), iLimit, iStartRow)
        Return dt.DefaultView.ToTable("CARDHOLDER_IMAGES", False, "EMPLOYEE_ID", "IMAGE", "WHEN_SAVED")
    End Function

    Public Function GetTotalPictures(WHEN_SAVED As String, ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.GetTotalPictures
        Return Rows("CARDHOLDERS", Function(r) Not IsDBNull(r("IMAGE")) AndAlso Since(WHEN_SAVED, "WHEN_SAVED")(r)).Rows.Count
    End Function

    Public Function GetCards(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCards
        Return Rows("CARDS", Since(MODIFIED_DATE, "MODIFIED_DATE"), iLimit)
    End Function

    Public Function GetCardholders(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholders
        Return Rows("CARDHOLDERS", Since(MODIFIED_DATE, "MODIFIED_DATE"), iLimit)
    End Function

    Public Function GetReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaders
        Return Rows("READERS", Function(r) OfTypes(sReaderTypeIDs, r))
    End Function

    Public Function GetReaderTypes(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaderTypes
        Return Rows("READER_TYPES")
    End Function

    ''' <summary>
    ''' In this stub the string is only stored under the name db and handed back by GetDBConnString;
    ''' no connection is ever opened with it, and every call answers True.
    ''' </summary>
    Public Function SetDBConnString(SETUP_STRING As String, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SetDBConnString
        m_ds.Tables("SETTINGS").Select("NAME = 'db'").ToList().ForEach(Sub(r) r.Delete())
        m_ds.Tables("SETTINGS").Rows.Add("db", SETUP_STRING)
        sErrorInfo = "Connection string set."
        Return True
    End Function

    Public Function GetDBConnString() As String Implements IGalaxyAPIService.GetDBConnString
        Return m_ds.Tables("SETTINGS").Select("NAME = 'db'").Select(Function(r) CStr(r("VALUE"))).FirstOrDefault()
    End Function

    ' Kept in ACTIVITIES; a sequence number already sent is refused.
    Public Function SendActivity(EMPLOYEE_ID As Integer, CARD_ID As Integer, READER_ID As Integer, TIMESTAMP As Date, TRANSACTION_CODE As Integer, SEQUENCE_NUMBER As Integer, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SendActivity
        If m_ds.Tables("ACTIVITIES").Select("SEQUENCE_NUMBER = " & SEQUENCE_NUMBER).Length > 0 Then
            sErrorInfo = "Duplicate sequence number " & SEQUENCE_NUMBER
            Return False
        End If
        m_ds.Tables("ACTIVITIES").Rows.Add(EMPLOYEE_ID, CARD_ID, READER_ID, TIMESTAMP, TRANSACTION_CODE, SEQUENCE_NUMBER)
        sErrorInfo = "Activity " & SEQUENCE_NUMBER & " stored."
        Return True
    End Function

    ' The Ralvaria procedures of the Galaxy database, run on the store; the result is the number of rows they touched.
    Public Function ExecuteStoredProcedure(sProcName As String, ByRef paramColl As List(Of GalaxyAPIDBParameter), ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.ExecuteStoredProcedure
        Dim p = paramColl.ToDictionary(Function(x) x.parameterName, Function(x) x)
        Dim dtHolders = m_ds.Tables("CARDHOLDERS"), dtCards = m_ds.Tables("CARDS")
        Dim holder = dtHolders.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CStr(r("COMMON_ID")) = CStr(p("@COMMON_ID").value))
        Select Case sProcName.Replace("[dbo].", "").Trim("["c, "]"c)
            Case "SP_RalvariaCREATEORUPDATECARDHOLDER"
                If holder Is Nothing Then
                    holder = dtHolders.Rows.Add()
                    holder("EMPLOYEE_ID") = dtHolders.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("EMPLOYEE_ID")), 0, CInt(r("EMPLOYEE_ID")))).Max() + 1
                    holder("COMMON_ID") = p("@COMMON_ID").value
                End If
                holder("LAST_NAME") = p("@LAST_NAME").value : holder("FIRST_NAME") = p("@FIRST_NAME").value : holder("MIDDLE_NAME") = p("@MIDDLE_NAME").value
                holder("CARD_DISABLED") = CBool(p("@INACTIVE").value) : holder("MODIFIED_DATE") = Date.Now
                Dim img = CType(p("@IMAGE").value, Byte())
                If img IsNot Nothing AndAlso img.Length > 0 Then holder("IMAGE") = img : holder("WHEN_SAVED") = Date.Now
                p("@USER_ID_OUT").value = holder("EMPLOYEE_ID")
                Return 1
            Case "SP_RalvariaINACTIVATE_CARDHOLDER"
                If holder Is Nothing Then Return 0
                holder("CARD_DISABLED") = CBool(p("@INACTIVE").value) : holder("MODIFIED_DATE") = Date.Now
                Return 1
            Case "SP_RalvariaCREATEORUPDATECARD"
                If holder Is Nothing Then
                    sErrorInfo = "No cardholder with COMMON_ID " & CStr(p("@COMMON_ID").value)
                    Return 0
                End If
                Dim card = dtCards.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) r("EMPLOYEE_ID") = holder("EMPLOYEE_ID") AndAlso CStr(r("ID_CODE_26W")) = CStr(p("@ID_CODE").value) AndAlso r("FACILITY_CODE") = CInt(p("@FACILITY_CODE").value))
                If card Is Nothing Then
                    card = dtCards.Rows.Add()
                    card("CARD_ID") = dtCards.Rows.Cast(Of DataRow)().Select(Function(r) If(IsDBNull(r("CARD_ID")), 0, CInt(r("CARD_ID")))).Max() + 1
                    card("EMPLOYEE_ID") = holder("EMPLOYEE_ID") : card("ID_CODE_26W") = CStr(p("@ID_CODE").value) : card("FACILITY_CODE") = CInt(p("@FACILITY_CODE").value)
                End If
                card("CARD_DISABLED") = CBool(p("@CARD_DISABLED").value) : card("ACTIVE_DATE") = p("@ACTIVE_DATE").value : card("EXPIRE_DATE") = p("@EXPIRE_DATE").value
                card("ACCESS_PROFILE") = p("@ACCESS_PROFILE").value : card("MODIFIED_DATE") = Date.Now
                p("@CARD_ID_OUT").value = card("CARD_ID") & "_" & card("EMPLOYEE_ID")
                Return 1
            Case "SP_RalvariaDELETE_CARD"
                If holder Is Nothing Then Return 0
                Dim lst = dtCards.Rows.Cast(Of DataRow)().Where(Function(r) r("EMPLOYEE_ID") = holder("EMPLOYEE_ID") AndAlso CStr(r("ID_CODE_26W")) = CStr(p("@CARD_ID").value) AndAlso r("FACILITY_CODE") = CInt(p("@FACILITY_CODE").value)).ToList()
                lst.ForEach(Sub(r) dtCards.Rows.Remove(r))
                Return lst.Count
        End Select
        sErrorInfo = "Could not find stored procedure '" & sProcName & "'."
        Return -1
    End Function
End Class
