' A plug-in as the server finds them: a class built on cBaseDataManager in a *DataManagerPlugin*.dll
' beside the program (061 cDataManagePlugin). Its outside system is the SAMPLE type: always reachable.
Imports DataManagerBase

Public Class SampleDataManager
    Inherits cBaseDataManager

    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.SAMPLE
    End Function

    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Return True
    End Function

    Public Overrides Function ShowSettingsForm() As DialogResult
        Return DialogResult.OK
    End Function
End Class
