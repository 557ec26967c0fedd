' Stands in for the Feenics Keep Web API wrapper's model (Feenics.Keep.WebApi.Model) that 030 FeenicsDataManager reads:
' the *Info records and *Item parts the Keep service hands out, kept in the service's JSON store (see Client.vb).
Imports System.Net

Namespace Feenics.Keep.WebApi.Model
    Public Class BaseInfo
        Public Property Key As String
        Public Property CommonName As String
        Public Property Href As String
        Public Property ObjectLinks As ObjectLinkItem() = {}
        ' An object named as a link of an event, by its kind (MercuryReaderInfo -> "Reader", PersonInfo -> "Person").
        Public Shared Widening Operator CType(o As BaseInfo) As ObjectLinkItem
            Return New ObjectLinkItem With {.LinkedObjectKey = o.Key, .CommonName = o.CommonName, .Relation = o.GetType().Name.Replace("Mercury", "").Replace("Info", "")}
        End Operator
    End Class
    Public Class ObjectLinkItem
        Public Property Relation As String
        Public Property CommonName As String
        Public Property LinkedObjectKey As String
    End Class
    Public Class FolderInfo
        Inherits BaseInfo
    End Class
    Public Class InstanceInfo
        Inherits FolderInfo
    End Class
    Public Class AppInfo
        Inherits BaseInfo
        Public Property ApiKey As String
    End Class
    Public Class EventTypeInfo
        Inherits BaseInfo
        Public Property AppKey As String
        Public Property Nickname As String
    End Class
    Public Class MonikerItem
        Public Property [Namespace] As String
        Public Property Nickname As String
    End Class
    Public Class AddressInfo
    End Class
    Public Class EmailAddressInfo
        Inherits AddressInfo
        Public Property MailTo As String
    End Class
    Public Class PhoneInfo
        Inherits AddressInfo
        Public Property Number As String
    End Class
    Public Class MailingAddressInfo
        Inherits AddressInfo
        Public Property Street As String
        Public Property City As String
        Public Property Province As String
        Public Property PostalCode As String
    End Class
    Public Class LastUsedItem
        Public Property LastUsedOn As Date
        Public Property Reader As String
    End Class
    Public Class CardAssignmentInfo
        Inherits BaseInfo
        Public Property EncodedCardNumber As Long
        Public Property DisplayCardNumber As String
        Public Property ActiveOn As Date
        Public Property ExpiresOn As Date
        Public Property IsDisabled As Boolean
        Public Property LastUsed As LastUsedItem
    End Class
    ' Links of a person: "BadgeType", "AccessLevel" and "LocalArea" (the area the person is in).
    Public Class PersonInfo
        Inherits BaseInfo
        Public Property GivenName As String
        Public Property Surname As String
        Public Property Addresses As AddressInfo() = {}
        Public Property CardAssignments As CardAssignmentInfo() = {}
    End Class
    Public Class AccessLevelEntryItem
        Public Property ReaderId As String
        Public Property ScheduleId As String
    End Class
    Public Class AccessLevelInfo
        Inherits BaseInfo
        Public Property AccessLevelEntries As AccessLevelEntryItem() = {}
    End Class
    Public Class BadgeTypeInfo
        Inherits BaseInfo
    End Class
    Public Class ControllerInfo
        Inherits BaseInfo
    End Class
    Public Class CardFormatInfo
        Inherits BaseInfo
        Public Property ControllerKey As String
    End Class
    Public Class MercuryReaderInfo
        Inherits BaseInfo
        Public Property ControllerKey As String
    End Class
    Public Class LocalAreaInfo
        Inherits BaseInfo
        Public Property ControllerKey As String
    End Class
    Public Class ImageInfo
        Inherits BaseInfo
        Public Property OwnerKey As String
        Public Property Category As String
        Public Property Image As Byte()
    End Class
    Public Class ScheduleDurationItem
        Public Property StartingAt As Date
        Public Property Duration As TimeSpan
        Public Property DayMask As Integer
    End Class
    Public Class ScheduleInfo
        Inherits BaseInfo
        Public Property ScheduleDurations As ScheduleDurationItem() = {}
    End Class
    Public Class HolidayDayInfo
        Inherits BaseInfo
        Public Property DayOfHoliday As Date
        Public Property ForDays As Integer
    End Class
    Public Class EventMessageData
        Public Property EventTypeKey As String
        Public Property MessageLong As String
        Public Property OccurredOn As Date
        Public Property EventDataBsonBase64 As String
        Public Property ObjectLinks As ObjectLinkItem() = {}
    End Class
End Namespace

Namespace Feenics.Keep.WebApi.Wrapper
    Public Class FailedOutcomeException
        Inherits Exception
        Public ReadOnly Property HttpStatus As HttpStatusCode?
        Public Sub New(eStatus As HttpStatusCode, sMessage As String)
            MyBase.New(sMessage)
            HttpStatus = eStatus
        End Sub
    End Class
End Namespace
