' A policy of the portal's policies list (GetPolicies): synced as a zone, offered as a muster policy on the setup form.
Public Class Policy
    Public policyId As String
    Public name As String
    Public locationId As String
    Public metricType As String
End Class
