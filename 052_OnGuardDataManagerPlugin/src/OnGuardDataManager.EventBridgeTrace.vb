Imports Ralvaria.Utilities.Logging

Partial Public Class OnGuardDataManager

    ' Trace text of the OpenAccess event bridge (trace_software_events_openaccess) goes to the log.
    Private Sub RaiseTraceChanged(sTrace As String)
        RaiseLoggedEvent(sTrace, LOG_TYPE.DEBUG)
    End Sub

End Class
