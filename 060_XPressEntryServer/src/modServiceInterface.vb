' Moves the database connection, license and culture settings between the module globals and a
' Hashtable, and can set the connection from this workstation's INI file. ReadGlobalSettingsToHT
' and SetXPEGlobalSettings are counterparts: the first writes the connection type as a numeric
' string, which the second converts back to DB_TYPES.
Imports System.Reflection
Imports System.AppDomain
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports XPressReports
Imports Ralvaria.Utilities
Public Module modServiceInterface
    Private Const WORKSTATION_SECTION As String = "" ' LoadGlobalINIValuesIntoHT's path: "" is this workstation's AppData INI
    Private Const INI_CONN_TYPE As String = "ConnectionType", INI_CONN_STRING As String = "ConnectionString"


    ''' <summary>
    ''' DatabaseName is included only when g_Settings is loaded; the other four keys are always
    ''' written.
    ''' </summary>
    Public Function ReadGlobalSettingsToHT() As Hashtable
        Dim ht As New Hashtable
        If g_Settings IsNot Nothing Then
            ht.Item("DatabaseName") = g_Settings.DatabaseName
        End If
        ht.Item("ConnectionString") = modDatabase.g_sConn
        ht.Item("ConnectionType") = CInt(modDatabase.g_iConnType).ToString
        ht.Item("LicenseData") = modDatabase.g_LicenseData
        ht.Item("SelectedAppCulture") = My.Settings.SelectedAppCulture
        Return ht
    End Function
    Public Sub SetXPEGlobalSettings(ht As Hashtable)

        ' Missing keys get defaults first, so culture falls back to "en-US" and the connection to
        ' an empty string with UNSPECIFIED type; the culture test below is therefore always true.
        If ht.Item("SelectedAppCulture") Is Nothing Then ht.Item("SelectedAppCulture") = "en-US"
        If ht.Item("ConnectionString") Is Nothing Then ht.Item("ConnectionString") = ""
        If ht.Item("ConnectionType") Is Nothing Then ht.Item("ConnectionType") = DB_TYPES.UNSPECIFIED
        If String.IsNullOrEmpty(ht.Item("ConnectionType")) Then ht.Item("ConnectionType") = DB_TYPES.UNSPECIFIED
        If ht.Item("SelectedAppCulture") IsNot Nothing Then
            My.Settings.SelectedAppCulture = ht.Item("SelectedAppCulture")
        End If
        If ht.Item("LicenseData") IsNot Nothing Then
            modDatabase.SetGlobalLicenseData(ht.Item("LicenseData"))
        End If
        modDatabase.SetGlobalConnString(ht.Item("ConnectionString"), CType(ht.Item("ConnectionType"), modDatabase.DB_TYPES))
    End Sub
    Public Function TryLoadDatabaseLocationFromGlobalINI(ByRef sErr As String) As Boolean

        'try the global DB location first
        Dim bRet As Boolean = False
        Dim sConn As String = ""
        Dim iDBType As DB_TYPES = DB_TYPES.UNSPECIFIED
        Dim ht = LoadGlobalINIValuesIntoHT(sErr, WORKSTATION_SECTION)

        If ht Is Nothing Then

            Return False

        End If

        Try
            iDBType = ht.Item(INI_CONN_TYPE)
            sConn = ht.Item(INI_CONN_STRING)
            ' An empty connection string or an UNSPECIFIED type returns False with sErr untouched;
            ' a value that cannot convert to DB_TYPES or String lands in the Catch.
            If Not String.IsNullOrEmpty(sConn) AndAlso iDBType <> DB_TYPES.UNSPECIFIED Then
                modDatabase.SetGlobalConnString(sConn, iDBType)
                bRet = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try

        Return bRet

    End Function


End Module
