' Stands in for the access-control vendor's event and audit data contracts (PwEvent with its badge and card,
' AuditLog, DataServiceSubscriptionFilter) and its event text helper, as the live event feeds deliver them.
Imports System.Runtime.Serialization

Namespace Global.HoneywellAccess.ProWatch.PWDataModel.DataContracts
    ''' <summary>
    ''' Plain data-contract classes for a badge, a card, an event and an audit log entry.
    ''' EventToString joins an event's id, code, time and hardware, then adds the badge holder and
    ''' card only when they are set.
    ''' </summary>
    <DataContract> Public Class PwEventBadge
        <DataMember> Public Property BadgeID As String
        <DataMember> Public Property FirstName As String
        <DataMember> Public Property LastName As String
    End Class

    <DataContract> Public Class PwEventCard
        <DataMember> Public Property CardNumber As String
    End Class

    <DataContract> Public Class PwEvent
        <DataMember> Public Property EventID As String
        <DataMember> Public Property EventCode As Integer
        <DataMember> Public Property EventDate As Date
        <DataMember> Public Property HardwareID As String
        <DataMember> Public Property Badge As PwEventBadge
        <DataMember> Public Property Card As PwEventCard
    End Class
End Namespace

Namespace Global.HoneywellAccess.ProWatch.PWCommon
    Public Module EventHelper
        Public Function EventToString(p As PWDataModel.DataContracts.PwEvent) As String
            Dim s = "Event " & p.EventID & " code " & p.EventCode & " at " & p.EventDate.ToString("yyyy-MM-dd HH:mm:ss") & " hardware " & p.HardwareID
            If p.Badge IsNot Nothing Then s &= " badge " & p.Badge.BadgeID & " " & p.Badge.LastName & ", " & p.Badge.FirstName
            If p.Card IsNot Nothing Then s &= " card " & p.Card.CardNumber
            Return s
        End Function
    End Module
End Namespace

Namespace Global.Honeywell.ProWatch.Audit.Common
    Public Enum OperationType
        Update = 2
        Remove = 4
    End Enum
End Namespace

Namespace Global.Honeywell.ProWatch.Audit.DataModels
    <DataContract> Public Class AuditLog
        <DataMember> Public Property TableName As String
        <DataMember> Public Property Key1 As String
        <DataMember> Public Property Key2 As String
        <DataMember> Public Property Key3 As String
        <DataMember> Public Property Operation As Common.OperationType
        <DataMember> Public Property AuditTime As String
    End Class
End Namespace

Namespace Global.Honeywell.ProWatch.DataService
    Public Class DataServiceSubscriptionFilter
        Public Property UserName As String
        Public Property Tables As String()
        Public Sub New(sUserName As String, sTables As String())
            UserName = sUserName
            Tables = sTables
        End Sub
    End Class
End Namespace
