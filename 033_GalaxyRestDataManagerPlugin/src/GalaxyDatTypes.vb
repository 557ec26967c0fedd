''' <summary>
''' Declares data holders with only public fields for a sign-on request, a door event post and a
''' card status request, plus a class of constant relative paths for the Galaxy REST API. The
''' holders carry no logic. Fields such as ActivityDateTime, SequenceNumber and
''' RequestedSessionTimeout are strings, so any formatting falls to the code that fills them.
''' </summary>
Public Class GalaxyRestPostDataLogin
    Public UserName As String
    Public Password As String
    Public ClientMachineName As String
    Public ClientIPAddress As String
    Public ApplicationName As String
    Public RequestedSessionTimeout As String
    Public SystemKey As String
End Class

Public Class GalaxyRestPostData
    Public ReaderId As String
    Public PersonId As String
    Public CardId As String
    Public ActivityDateTime As String
    Public EventTypeCode As String
    Public SequenceNumber As String
    ''' <summary>
    ''' Both the event and card status holders carry their own UserTokenGuid field.
    ''' </summary>
    Public UserTokenGuid As String
End Class

Public Class GalaxyRestPostCardStatus
    Public CardId As String
    ''' <summary>
    ''' Unset Boolean fields default to False.
    ''' </summary>
    Public DisabledStatus As Boolean
    Public PersonId As String
    Public IncludeCards As Boolean
    Public IncludePhoto As Boolean
    ''' <summary>
    ''' Unset ThumbnailWidth defaults to zero; in this file only this class has non-string fields.
    ''' </summary>
    Public ThumbnailWidth As Integer
    Public IncludeCardLoopDetails As Boolean
    Public IncludeNotes As Boolean
    Public UserTokenGuid As String

End Class

''' <summary>
''' Every path starts with a slash and has no host, so each must be appended to a base address.
''' </summary>
Public Class GalaxyRestAPI
    Public Const POST_EVENT As String = "/door/ralvariaevent"
    Public Const UPDATE_CARD_DISABLED_STATUS As String = "/person/setcarddisabledstatus"
    Public Const GET_STATUS As String = "/user/signon"
    Public Const GET_OCCUPANCY As String = "/area/getoccupancy"
    Public Const GET_ACTIVITIES As String = "/door/getactivitiespage"
    Public Const GET_CUSTOMERS As String = "/customer/getlist"
    Public Const GET_CARD_FORMATS As String = "/person/carddataformatlist"
    Public Const GET_AREAS As String = "/area/getlist"
    Public Const GET_ACCESS_GROUPS As String = "/accessgroup/get"
    Public Const GET_DOORS As String = "/door/getdoorlistbasic"
    Public Const GET_SCHEDULES As String = "/schedules/listwithdetails"
    Public Const GET_SPECIAL_DAYS As String = "/schedules/specialdates"
    Public Const GET_PERSONS As String = "/person/getpersonslist"
    Public Const GET_ACCESS_GROUPS_SUMMARY As String = "/accessgroup/getsummarylist"
    Public Const GET_CLUSTERS As String = "/cluster/get"
End Class
