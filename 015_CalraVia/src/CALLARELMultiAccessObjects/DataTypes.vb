Imports System.Collections.Generic
Imports Newtonsoft.Json

Imports System.Data
Namespace CALLARELMultiAccessObjects

    ''' <summary>
    ''' Request body for the panel login. Json.NET also serializes get-only properties, so every
    ''' body carries refresh_token False and grant_type "client_credentials". Only the ID and secret
    ''' differ between logins.
    ''' </summary>
    Public Class SCSMALoginPostData

        Sub New(clientId As String, clientSecret As String)
            Me.ClientId = clientId
            Me.ClientSecret = clientSecret
        End Sub

        ''' <summary>
        ''' A boolean value that determines if a refresh token should be requested.
        ''' CW Panel Refresh Tokens do not expire at this time.
        ''' </summary>
        <JsonProperty("refresh_token")>
        Public ReadOnly Property RefreshToken As Boolean = False

        ''' <summary>
        ''' The Client ID to be used as the CW Panel Username.
        ''' </summary>
        <JsonProperty("client_id")>
        Public Property ClientId As String

        ''' <summary>
        ''' Randomly generated string that is stored in the Client settings on the Panel.
        ''' Should not be stored unencrypted in the application. 
        ''' </summary>
        <JsonProperty("client_secret")>
        Public Property ClientSecret As String

        ''' <summary>
        ''' The Grant Type command for the CW Panel. 
        ''' </summary>
        <JsonProperty("grant_type")>
        Public ReadOnly Property GrantType As String = "client_credentials"

    End Class
    ''' <summary>
    ''' Paging details for list responses. Json.NET runs this constructor before it sets properties
    ''' from the JSON, so a field missing from the response keeps the default set here.
    ''' </summary>
    Public Class SCSMAPageInfo

        Sub New()
            Me.CurrentPage = 1
            ' -1 cannot be a real size or count, so a value still at -1 was never set from a
            ' response. Check for it before dividing by PageSize or looping up to TotalPages.
            Me.PageSize = -1
            Me.TotalPages = -1
            Me.TotalRecordCount = -1
        End Sub

        ''' <summary>
        ''' The current page number.
        ''' Starts from 1.
        ''' </summary>
        <JsonProperty("pageNo")>
        Public Property CurrentPage As Integer

        ''' <summary>
        ''' Displays how many entries are shown on each page on the Panel;
        ''' </summary>
        <JsonProperty("pageSize")>
        Public Property PageSize As Integer

        ''' <summary>
        ''' The total amount of pages of results;
        ''' </summary>
        <JsonProperty("pageCount")>
        Public Property TotalPages As Integer

        ''' <summary>
        ''' Displays total number of cardholder records stored in the DB.
        ''' </summary>
        <JsonProperty("totalRecordCount")>
        Public Property TotalRecordCount As Integer

    End Class
    ''' <summary>
    ''' Cardholder record. Property names differ from the wire names, for example Id is sent as
    ''' "userId". The JsonProperty strings are the contract with the panel: the properties can be
    ''' renamed, but those strings cannot.
    ''' </summary>
    Public Class SCSMACardholder

        ''' <summary>
        ''' The ID of the Cardholder record.
        ''' </summary>
        <JsonProperty("userId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The type of the Cardholder personnel.
        ''' Default Types are Base User, Employee, Guest.
        ''' Can be user-defined.
        ''' </summary>
        <JsonProperty("userType")>
        Public Property CardholderType As String

        ''' <summary>
        ''' The Cardholder first name.
        ''' </summary>
        <JsonProperty("firstName")>
        Public Property FirstName As String

        ''' <summary>
        ''' The Cardholder last name.
        ''' </summary>
        <JsonProperty("lastName")>
        Public Property LastName As String

        ''' <summary>
        ''' The company ID tied to the Cardholder.
        ''' Ignore if using the CW Edge device. 
        ''' </summary>
        <JsonProperty("companyId")>
        Public Property CompanyId As String

        ''' <summary>
        ''' The company name tied to the Cardholder.
        ''' </summary>
        <JsonProperty("companyName")>
        Public Property CompanyName As String

        ''' <summary>
        ''' Whether the Cardholder record is active or disabled.
        ''' </summary>
        <JsonProperty("activeStatus")>
        Public Property ActiveStatus As SCSMAActiveStatus

        ''' <summary>
        ''' If the Cardholder Record is disabled, this contains the reason for the status. 
        ''' </summary>
        <JsonProperty("disabledStatusMotivation")>
        Public Property DisabledStatusMotivation As String

    End Class
    ''' <summary>
    ''' Badge record. StartDate and EndDate stay strings, so no date parsing or time conversion
    ''' happens here, and any format check falls to the caller.
    ''' </summary>
    Public Class SCSMABadge

        ''' <summary>
        ''' The badge ID.
        ''' </summary>
        <JsonProperty("badgeId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The ID of the Cardholder assigned to this badge.
        ''' </summary>
        <JsonProperty("userId")>
        Public Property UserId As Integer

        ''' <summary>
        ''' The badge type, should be set to "default"
        ''' </summary>
        <JsonProperty("badgeType")>
        Public Property BadgeType As String

        ''' <summary>
        ''' The Badge Number, where far left is the Format ID and far right is the Slot number.
        ''' </summary>
        <JsonProperty("badgeNumber")>
        Public Property BadgeNumber As String

        ''' <summary>
        ''' Whether or not the badge is valid in the system or not.
        ''' </summary>
        <JsonProperty("status")>
        Public Property Status As SCSMAActiveStatus

        ''' <summary>
        ''' The starting date where the badge is valid.
        ''' </summary>
        <JsonProperty("startDate")>
        Public Property StartDate As String

        ''' <summary>
        ''' The end date where the badge will no longer work.
        ''' </summary>
        <JsonProperty("endDate")>
        Public Property EndDate As String

    End Class
    ''' <summary>
    ''' Reader record. DoorId and ZoneId hold the Id values of SCSMADoor and SCSMAZone, which use
    ''' the same "doorId" and "zoneId" wire names.
    ''' </summary>
    Public Class SCSMAReader

        ''' <summary>
        ''' The Reader ID.
        ''' </summary>
        <JsonProperty("readerId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The human-readable name of the Reader.
        ''' </summary>
        <JsonProperty("readerName")>
        Public Property Name As String

        ''' <summary>
        ''' A boolean value to denote whether the Reader is used as a Card Reader or RTE.
        ''' </summary>
        <JsonProperty("isExitReader")>
        Public Property IsExitReader As Boolean

        ''' <summary>
        ''' The Door ID that the Reader is controlling.
        ''' </summary>
        <JsonProperty("doorId")>
        Public Property DoorId As Integer

        ''' <summary>
        ''' THe Zone ID that the Reader is governing access.
        ''' </summary>
        <JsonProperty("zoneId")>
        Public Property ZoneId As Integer

    End Class
    Public Class SCSMAZone

        ''' <summary>
        ''' The Zone ID.
        ''' </summary>
        <JsonProperty("zoneId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The Zone Name.
        ''' </summary>
        <JsonProperty("zoneName")>
        Public Property Name As String

        ''' <summary>
        ''' A bool to denote whether the Zone is an outside Zone.
        ''' Ignore if using the CW Edge Device.
        ''' </summary>
        <JsonProperty("isOutsideZone")>
        Public Property IsOutsideZone As Boolean

    End Class
    ''' <summary>
    ''' Door record linking two zones. StartZoneId and EndZoneId hold SCSMAZone Id values.
    ''' </summary>
    Public Class SCSMADoor

        ''' <summary>
        ''' The Door ID.
        ''' </summary>
        <JsonProperty("doorId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The Door Name.
        ''' </summary>
        <JsonProperty("doorName")>
        Public Property Name As String

        ''' <summary>
        ''' Zone ID to determine from which zone the door controls access between.
        ''' </summary>
        <JsonProperty("startZoneId")>
        Public Property StartZoneId As Integer

        ''' <summary>
        ''' Zone ID to determine the zone that the door provides access to.
        ''' </summary>
        <JsonProperty("endZoneId")>
        Public Property EndZoneId As Integer

    End Class
    ''' <summary>
    ''' Weekly time window used by access rules: a start and end time, both kept as strings, plus
    ''' one flag per weekday. Every flag defaults to False when the JSON leaves it out.
    ''' </summary>
    Public Class SCSMATimezone

        ''' <summary>
        ''' The Timezone ID.
        ''' </summary>
        <JsonProperty("timezoneId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The Timezone Name.
        ''' </summary>
        <JsonProperty("timezoneName")>
        Public Property Name As String

        ''' <summary>
        ''' The start time at which the timezone takes affect for the applied days. 
        ''' </summary>
        <JsonProperty("startTime")>
        Public Property StartTime As String

        ''' <summary>
        ''' The end time at which the timezone takes affect for the applied days. 
        ''' </summary>
        <JsonProperty("endTime")>
        Public Property EndTime As String

        ''' <summary>
        ''' A boolean denoting whether to apply to Monday.
        ''' </summary>
        <JsonProperty("mon")>
        Public Property Monday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Tuesday.
        ''' </summary>
        <JsonProperty("tue")>
        Public Property Tuesday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Wednesday.
        ''' </summary>
        <JsonProperty("wed")>
        Public Property Wednesday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Thursday.
        ''' </summary>
        <JsonProperty("thu")>
        Public Property Thursday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Friday.
        ''' </summary>
        <JsonProperty("fri")>
        Public Property Friday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Saturday.
        ''' </summary>
        <JsonProperty("sat")>
        Public Property Saturday As Boolean

        ''' <summary>
        ''' A boolean denoting whether to apply to Sunday.
        ''' </summary>
        <JsonProperty("sun")>
        Public Property Sunday As Boolean

    End Class
    ''' <summary>
    ''' Access rule whose list maps to the singular wire name "rule". Rules has no initializer, so
    ''' it is Nothing when the JSON omits "rule", and callers must check before iterating.
    ''' </summary>
    Public Class SCSMAAccessRule

        ''' <summary>
        ''' The Access Rule ID.
        ''' </summary>
        <JsonProperty("ruleId")>
        Public Property Id As Integer

        ''' <summary>
        ''' The Access Rule Name.
        ''' </summary>
        <JsonProperty("ruleName")>
        Public Property Name As String

        ''' <summary>
        ''' The Access Rule.
        ''' </summary>
        <JsonProperty("rule")>
        Public Property Rules As List(Of SCSMARule)

    End Class
    ''' <summary>
    ''' One entry of an access rule. It holds the reader, zone and timezone IDs it applies to, using
    ''' the same wire names as SCSMAReader, SCSMAZone and SCSMATimezone.
    ''' </summary>
    Public Class SCSMARule

        ''' <summary>
        ''' The Reader ID where the rule applies.
        ''' </summary>
        <JsonProperty("readerId")>
        Public Property ReaderId As Integer

        ''' <summary>
        ''' The Zone ID where the rule applies.
        ''' </summary>
        <JsonProperty("zoneId")>
        Public Property ZoneId As Integer

        ''' <summary>
        ''' The Timezone ID where the rule applies.
        ''' </summary>
        <JsonProperty("timezoneId")>
        Public Property TimezoneId As Integer

    End Class
    ''' <summary>
    ''' Assigns an access rule to a badge for a date range. As on SCSMABadge, the dates are plain
    ''' strings.
    ''' </summary>
    Public Class SCSMABadgeRule

        ''' <summary>
        ''' The Badge ID.
        ''' </summary>
        <JsonProperty("badgeId")>
        Public Property BadgeId As Integer

        ''' <summary>
        ''' The Rule ID that the badge is applicable too.
        ''' </summary>
        <JsonProperty("ruleId")>
        Public Property RuleId As Integer

        ''' <summary>
        ''' The Start date that the rule is valid for the badge. 
        ''' </summary>
        <JsonProperty("startDate")>
        Public Property StartDate As String

        ''' <summary>
        ''' The End date that the rule is valid for the badge. 
        ''' </summary>
        <JsonProperty("endDate")>
        Public Property EndDate As String

    End Class

    ''' <summary>
    ''' Activity record. It has no parameterless constructor, so Json.NET builds it through the
    ''' constructor below and matches each parameter to a JSON name by its own name. Renaming a
    ''' parameter leaves the matching property at its default after deserialization.
    ''' </summary>
    Public Class SCSMAActivityData

        ''' <summary>
        ''' badgeId is nullable and optional, so an activity read without a badge ID keeps Nothing
        ''' rather than 0. BadgeNumber can still be filled in that case.
        ''' </summary>
        Sub New(activityId As Integer, activityTimestamp As String, badgeNumber As String, activityResult As Boolean,
                doorId As Integer, readerId As Integer, Optional badgeId As Integer? = Nothing, Optional activityNotes As String = Nothing)
            Me.ActivityId = activityId
            Me.ActivityTimestamp = activityTimestamp
            Me.BadgeNumber = badgeNumber
            Me.ActivityResult = activityResult
            Me.DoorId = doorId
            Me.ReaderId = readerId
            Me.BadgeId = badgeId
            Me.ActivityNotes = activityNotes
        End Sub

        ''' <summary>
        ''' The Activity ID.
        ''' </summary>
        <JsonProperty("activityId")>
        Public Property ActivityId As Integer

        ''' <summary>
        ''' The timestamp of the activity.
        ''' </summary>
        <JsonProperty("activityTimestamp")>
        Public Property ActivityTimestamp As String

        ''' <summary>
        ''' The badge ID that triggered the activity.
        ''' </summary>
        <JsonProperty("badgeId")>
        Public Property BadgeId As Integer?

        ''' <summary>
        ''' The badge number that triggered the activity.
        ''' </summary>
        <JsonProperty("badgeNumber")>
        Public Property BadgeNumber As String

        ''' <summary>
        ''' Whether the Activity was successful or failed.
        ''' </summary>
        <JsonProperty("activityResult")>
        Public Property ActivityResult As Boolean

        ''' <summary>
        ''' The Activity Notes.
        ''' </summary>
        <JsonProperty("activityNotes")>
        Public Property ActivityNotes As String

        ''' <summary>
        ''' The Door ID where the Activity triggered.
        ''' </summary>
        <JsonProperty("doorId")>
        Public Property DoorId As Integer

        ''' <summary>
        ''' The Reader ID where the Activity triggered.
        ''' </summary>
        <JsonProperty("readerId")>
        Public Property ReaderId As Integer

    End Class
    ''' <summary>
    ''' Pairs the data of an incoming event with the arguments of the event that delivered it. The
    ''' members are public fields, not properties. Binary serialization under Serializable needs
    ''' every field type to be serializable, SCSMAEventData included.
    ''' </summary>
    <Serializable>
    Public Class SCSMAEvent
        Public data As SCSMAEventData
        Public e As EventArgs
        Public Sub New(_data As SCSMAEventData, _e As EventArgs)
            data = _data
            e = _e
        End Sub
    End Class

End Namespace
