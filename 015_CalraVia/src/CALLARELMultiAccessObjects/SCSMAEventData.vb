Namespace CALLARELMultiAccessObjects

    ' A cardholder's or badge's state on the panel ("activeStatus"/"status": 0/1 or "Inactive"/"Active").
    Public Enum SCSMAActiveStatus
        Inactive = 0
        Active = 1
    End Enum

    ' The panel's change notice sent through the hub's "RalvariaEvents" (JSON), kept in the message queue.
    <Serializable>
    Public Class SCSMAEventData
        Public Property EventType As String
        Public Property Entity As String
        Public Property UserId As Integer?
        Public Property BadgeId As Integer?
        Public Property RuleId As Integer?
    End Class

End Namespace
