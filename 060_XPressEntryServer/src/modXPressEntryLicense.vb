''' <summary>
''' The licence state of the program (this file is also compiled into 036 and 061). No licence file
''' or key can be verified here, so every check fails and the program runs unlicensed.
''' </summary>
Module modXPressEntryLicense
    Public g_bLicenseValid As Boolean = False
    Public g_sLicenseFile As String = ""
    Public g_sLicenseInfo As String = ""
    Public g_sLicenseCompany As String = ""
    Public g_sFullLicenseInfo As String = ""
    ' Most API clients a licence allows at once; 0 while no licence sets it.
    Public g_iMaxNumberClients As Integer = 0
    ' The ID scanner keys and reader count a licence carries; empty while no licence sets them.
    Public g_sIDScanLicense As String = ""
    Public g_sIDScanMRZLicense As String = ""
    Public g_iIDScanLicenseCount As Integer = 0
    ' The licensed data managers that need their own licence; none while no licence sets them.
    Public g_bEnableDataManagerOnGuard As Boolean = False
    Public g_bEnableDataManagerGalaxy As Boolean = False

    Public Function LicenseCheck(sLicenseFile As String) As Boolean
        If String.IsNullOrEmpty(sLicenseFile) OrElse Not IO.File.Exists(sLicenseFile) Then
            SetUnlicensed("No license file at " & sLicenseFile)
        Else
            SetUnlicensed("The license in " & sLicenseFile & " could not be verified")
        End If
        Return False
    End Function

    Public Function LicenseDataCheck(sKey As String) As Boolean
        SetUnlicensed(If(String.IsNullOrWhiteSpace(sKey), "No license key given", "The license key could not be verified"))
        Return False
    End Function

    Private Sub SetUnlicensed(sInfo As String)
        g_bLicenseValid = False
        g_sLicenseInfo = sInfo
        g_sLicenseCompany = ""
        g_sFullLicenseInfo = ""
    End Sub
End Module
