Imports Ralvaria.Utilities.Logging

''' <summary>The tool's start, and the globals that the server keeps in its modXpressEntry and modXPEFormHelpers.</summary>
Module modDatabaseTool
    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()
        ' File > Quit ends the window by its DialogResult.
        Call New frmMainDatabaseTool().ShowDialog()
    End Sub
End Module

Module modXpressEntry
    Public g_Settings As cProgramSettings = Nothing

    Public Sub AddToAppSpecificDatabaseLog(sMsg As String, Optional iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional iSource As LOG_SOURCE = LOG_SOURCE.DESKTOP)
        Ralvaria.DatabaseSync.modDatabase.AddToAppSpecificDatabaseLog(sMsg, iType, iSource)
    End Sub
End Module

Module modXPEFormHelpers
    Public g_frmMainReference As frmMainDatabaseTool = Nothing

    Public Function GetLocalizedResource(sInput As String) As String
        Return Ralvaria.Forms.frmRTLBase.GetLocalizedResource(sInput)
    End Function
End Module
