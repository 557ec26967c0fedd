' Gives an OnGuard-specific data manager built on the shared base data manager. GetCurrentVersions
' opens one database connection and, for each list type, asks GetLastExternalData for the highest
' external_data value in the matching table, giving a per-list version snapshot.
' UpdateOnGuardVisitor works through WMI instead of the database: it creates an Lnl_Visitor, then
' an Lnl_Visit tied to that visitor, then signs the visit in with a badge. ParseURL pulls a single
' query value out of a URL string, and the read-only properties expose configured field and table
' names.
Option Compare Text

Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.Common
Imports System.Windows.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Utilities.modGeneral

Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

    Private m_CustomUserFields As Hashtable
    Private m_CustomBadgeFields As Hashtable

    Private m_sJustNamespace As String

    Private m_sRemoteName As String
    Private m_bWMIUseLogin As Boolean
    Private m_sWMIPassword As String
    Private m_sWMILogin As String

    Private m_sOpenAccessPort As String



    'Soft APB event options 


    Private m_cOpenAccess As cOpenAccess
    Private m_cOpenAccessWatcher As cOpenAccess

    'single jump bridge

    Const EXTRA_VISITOR_DEBUG_STATEMENTS As Boolean = True


    Private m_tmrUserUpdatePictures As System.Threading.Timer

    Private m_connectionScope As Management.ManagementScope

    Private m_oActivityWatcher As TableWatcherBase
    Private m_oBadgeWatcher As TableWatcherBase
    Private m_oUserWatcher As TableWatcherBase

    Public Const ONGUARD_DATETIME_FORMAT_OUTPUT As String = "yyyyMMddHHmmss.ffffff"
    Public Const ONGUARD_DATETIME_FORMAT_IN As String = "yyyyMMddHHmmss.ffffff"

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.ONGUARD
    End Function

    '*******************************************************
    'Called as part of the base constructor
    Protected Overrides Function GetEntropyData() As Byte()
        ' Static keeps one array per instance, so every call returns the same array object rather
        ' than building a new one.
        Static abEntropy As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
        Return abEntropy
    End Function


    ''' <summary>
    ''' Builds the query by joining the names as given. For example, sTable "users" gives "SELECT
    ''' external_data FROM users ORDER BY external_data DESC LIMIT 1". Passing conn and trans lets a
    ''' caller run several lookups on one open connection or inside one transaction.
    ''' </summary>
    Private Function GetLastExternalData(sTable As String, Optional sField As String = "external_data", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As String
        Dim sFull As String = "SELECT " & sField & " FROM " & sTable & " ORDER BY " & sField & " DESC LIMIT 1"
        Dim dt As DataRowCollection = g_dbConn.GetDataRowsBySQL(sFull, conn, trans, "")
        If dt IsNot Nothing AndAlso dt.Count > 0 Then
            Try
                ' A row whose value is NULL, an empty result set, and any error while reading or
                ' converting the value all end as "". Callers therefore cannot tell "no data"
                ' apart from "failed".
                If dt(0)(sField) Is DBNull.Value Then
                    Return ""
                End If
                ' The cell value is converted to String when it is returned. A conversion failure
                ' lands in the Catch below.
                Return dt(0)(sField)
            Catch ex As Exception
                RaiseLoggedEvent("GetLastExternalData Error: " & ex.Message, Logging.LOG_TYPE.ERROR)
                Return ""
            End Try
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The result is keyed by LISTS enum value. If an exception stops the loop partway, the entries
    ''' filled so far are still returned.
    ''' </summary>
    Private Function GetCurrentVersions() As System.Collections.Hashtable
        Dim ht As New Hashtable
        Dim conn As DbConnection = Nothing
        Try
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()

            For Each l As DataManagerBase.modDataManagerEnums.LISTS In [Enum].GetValues(GetType(DataManagerBase.modDataManagerEnums.LISTS))
                ' Activities are stored in badge_activities. Every other list uses the enum
                ' member's name as its table name.
                If l = DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES Then
                    ht(l) = GetLastExternalData("badge_activities", conn:=conn)
                Else
                    ht(l) = GetLastExternalData(l.ToString, conn:=conn)
                End If
            Next

        Catch ex As Exception
            RaiseLoggedEvent("GetCurrentVersions Error: " & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            ' Runs on success and on error, so the shared connection is closed and disposed either
            ' way.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        Return ht
    End Function



    Public ReadOnly Property CompanyMapping As String
        Get
            Return m_sCompanyMapping
        End Get
    End Property

    Public ReadOnly Property CompanyReference As String
        Get
            Return m_sCompanyReference
        End Get
    End Property


    Public ReadOnly Property WatchListField As String
        Get
            Return m_sWatchListField
        End Get
    End Property


    Public ReadOnly Property WatchListTable As String
        Get
            Return m_sWatchListTable
        End Get
    End Property

    Public ReadOnly Property VisitorIDField As String
        Get
            Return m_sVisitorIDField
        End Get
    End Property

    Public ReadOnly Property VisitorCompanyField As String
        Get
            Return m_sVisitCompanyField
        End Get
    End Property


#Region "OnGuard Specific Code"

    Private Function UpdateOnGuardVisitor(iUserID As Integer, sBadgeID As String, time As Date, sFirst As String, sLast As String, sOther As String, ByRef sErr As String) As Boolean

        Dim sSQL As String = "SELECT external_id from users where id=" & iUserID

        g_dbConn.ExecuteScalarQuery(sSQL, "", Nothing, Nothing, "")

        Dim bRet As Boolean = False

        Dim methodParams As System.Management.ManagementBaseObject = Nothing
        Try
            Dim currentSecurityIdentity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
            currentSecurityIdentity.Impersonate

            Dim connectionScope As System.Management.ManagementScope = TestScopeConnect(sErr)
            If connectionScope Is Nothing Then
                RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, Logging.LOG_TYPE.ERROR)
                Return False
            End If

            Dim lVisMgr As System.Management.ManagementPath = New System.Management.ManagementPath("Lnl_Visitor")
            Dim lVisDef As System.Management.ManagementClass = New System.Management.ManagementClass(connectionScope, lVisMgr, Nothing)
            ' The visitor carries only first and last name.
            Dim lVisInst As Management.ManagementObject = lVisDef.CreateInstance

            Dim options As Management.PutOptions = Nothing
            lVisInst.Item("FirstName") = sFirst
            lVisInst.Item("LastName") = sLast

            options = New Management.PutOptions()
            ' CreateOnly makes Put fail instead of updating an existing instance. The exception is
            ' caught below and reported through sErr.
            options.Type = Management.PutType.CreateOnly
            Dim lVisPath As Management.ManagementPath = lVisInst.Put(options)
            ' The visitor is re-read through the path that Put returned so that its ID can be
            ' read. The visit below links to the visitor through that ID.
            Dim lVis As Management.ManagementObject = New Management.ManagementObject(connectionScope, lVisPath, Nothing)

            Dim lVisitMgr As System.Management.ManagementPath = New System.Management.ManagementPath("Lnl_Visit")
            Dim lVisitDef As System.Management.ManagementClass = New System.Management.ManagementClass(connectionScope, lVisitMgr, Nothing)
            Dim lVisitInst As Management.ManagementObject = lVisitDef.CreateInstance
            lVisitInst.Item("VisitorID") = lVis.Item("ID")
            lVisitInst.Item("CardholderID") = 1
            ' The time is converted to local time and then to the DMTF string form that WMI date
            ' properties take. Scheduled and actual time-in are set to the same stamp.
            Dim tstamp As String = System.Management.ManagementDateTimeConverter.ToDmtfDateTime(time.ToLocalTime)
            lVisitInst.Item("SCHEDULED_TIMEIN") = tstamp
            lVisitInst.Item("TIMEIN") = tstamp
            options = New Management.PutOptions
            options.Type = Management.PutType.CreateOnly
            ' The visit must exist before SignVisitIn can be invoked on it.
            lVisitInst.Put(options)
            ' Create ManagementBaseObjects for in and out parameters
            methodParams = lVisitDef.GetMethodParameters("SignVisitIn")

            ' Fill in parameters
            methodParams.Item("AssignedBadgeID") = sBadgeID
            ' The parameter object comes from the class definition, but the method is invoked on
            ' the visit instance just created.
            lVisitInst.InvokeMethod("SignVisitIn", methodParams, Nothing)
            ' Reaching this line means every WMI step succeeded. Any exception returns False, with
            ' the exception message in sErr.
            bRet = True
        Catch ex As Exception
            RaiseLoggedEvent("UpdateOnGuardvisitor Exception: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            sErr = ex.Message
            Return False
        End Try

        Return bRet
    End Function

    Public Function ParseURL(sURL As String, sSection As String) As String
        Dim sRet As String = ""
        Dim lPos As Integer = 0
        Dim lEnd As Integer = 0
        lPos = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If lPos <= 0 Then
            lPos = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)
            If lPos <= 0 Then
                lPos = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
            End If
        End If

        If lPos > 0 Then
            ' Skips the leading separator, the name and "=", which together are Len(sSection)+2
            ' characters.
            lPos = lPos + (Len(sSection) + 2)
            lEnd = InStr(lPos, sURL, "&")
            If lEnd <= 0 Then
                ' Len+1 lets Mid take everything through the last character when no "&" follows.
                lEnd = Len(sURL) + 1
            End If
            sRet = Mid(sURL, lPos, lEnd - lPos)
        End If
        Return sRet
    End Function
#End Region


End Class
