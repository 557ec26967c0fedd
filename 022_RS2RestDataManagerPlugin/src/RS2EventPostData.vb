''' <summary>
''' Holds one event's values in public, writable fields with no checks; unset strings stay Nothing
''' and unset integers stay zero.
''' </summary>
Public Class RS2EventPostData
    Public SiteId As String
    ''' <summary>
    ''' The date is kept as text, so this class does no date parsing or format checking.
    ''' </summary>
    Public EventDate As String
    Public SourceType As Integer
    Public EventType As Integer
    Public AnnunciationType As Integer
    Public Priority As Integer
    Public EventDescription As String
    Public EventLocation As String
    Public EventDetail As String
    Public CardholderId As String
    Public Cardholder As String
    Public CardId As String
    Public CardNumber As Integer
    Public FacilityCode As Integer
    Public AlarmMessage As String
End Class
