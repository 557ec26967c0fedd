Imports System.Runtime.Serialization

Namespace Models

    ''' <summary>A badge presented at a door, passed on at once to a data manager's panel.</summary>
    <Serializable, DataContract>
    Public Class LiveActivityRequest
        Public Enum LiveActivityType
            Entry = 0
            [Exit] = 1
        End Enum
        <DataMember> Public badge_no As String
        <DataMember> Public door_id As Integer = -1
        <DataMember> Public type As LiveActivityType
    End Class

    ''' <summary>The panel's answer; StatusCode follows the HTTP status codes.</summary>
    <Serializable, DataContract>
    Public Class LiveActivityResult
        Public Enum ResultCode
            SUCCESS = 200
            INVALID_REQUEST = 400
            PANEL_ERROR = 500
            BAD_GATEWAY = 502
            NO_PANEL_RESPONSE = 504
        End Enum
        <DataMember> Public StatusCode As ResultCode
        <DataMember> Public ResponseData As String
    End Class

End Namespace
