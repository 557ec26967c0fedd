' Plain data classes describe cardholders, card issues, permissions, roles, access levels, time
' zones, images and event or object type metadata. Each class with a constructor calls the base
' constructor and then sets TypeId to a fixed string naming its kind. The objects nest into a
' graph: a card issue points to its owning cardholder and a list of access level links, an access
' level holds items that pair a tree object with a time zone, and a time zone holds named
' intervals. Tree-shaped kinds get ParentId, Label and IsActive from TApParentedObject and
' TApTreeObject. The two methods that do more than hold data turn image data into text, and the
' event label map renders itself as JSON.
Namespace Evmeria.APACS.API
    Public Class TApLinkObject
        Inherits TApIdObject

        Public Sub New()
            MyBase.New()
            ' The tag is set after MyBase.New, so it is the value the object holds when the
            ' constructor returns.
            TypeId = "LinkObject"


        End Sub


        Public Property Label As String
    End Class


    Public Class TApBlobObject
        Inherits TApIdObject


        Public Sub New()
            MyBase.New()
            TypeId = "BlobObject"


        End Sub

        Public Property FType As String


        ''' <summary>
        ''' Nullable, so an unset image type can be told apart from zero.
        ''' </summary>
        Public Property FImgType As Nullable(Of UInt16)


    End Class

    Public Class TApRole
        Inherits TApBaseObject

        Public Property Id As UInteger

        Public Property Caption As String

        Public Property RoleName As String

        Public Property RoleResId As UInteger

    End Class

    Public Class TApRoleRecord
        Inherits TApBaseObject

        Public Property Enabled As Boolean

        Public Property Role As TApRole


        Public Property OwnerId As UInteger

    End Class

    Public Class TApPermission
        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "Permission"


        End Sub


        ''' <summary>
        ''' Role records keyed by UInteger; no constructor creates this dictionary, so it stays
        ''' Nothing until a caller assigns one.
        ''' </summary>
        Public Property Roles As Dictionary(Of UInteger, TApRoleRecord)
    End Class

    Public Class TApCardholderGroup
        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "CardholderGroup"


        End Sub

    End Class

    Public Class TApAdvancedFieldInfo
        Inherits TApIdObject
        Public Sub New()
            MyBase.New()
            TypeId = "AdvancedFieldInfo"


        End Sub

        Public Property Label As String

        Public Property FieldName As String

        Public Property Length As Integer

        Public Property IsRequired As Boolean

    End Class

    Public Class TApAdvancedFields
        Inherits TApIdObject

        Public Sub New()
            MyBase.New()
            TypeId = "AdvancedFields"

        End Sub


        ''' <summary>
        ''' Name-to-value pairs; like the other collections here it starts as Nothing, not empty.
        ''' </summary>
        Public Property Fields As Dictionary(Of String, String)

    End Class


    Public Class TApCardholder
        Inherits TApIdObject

        Public Sub New()
            MyBase.New()
            TypeId = "Cardholder"


        End Sub


        ''' <summary>
        ''' Nullable, so a cardholder without an identifier yet can still be built.
        ''' </summary>
        Public Property CardholderId As Nullable(Of UInteger)

        Public Property LastName As String

        Public Property FirstName As String

        Public Property MiddleName As String

        Public Property Department As String

        Public Property Title As String

        Public Property VacationStart As Nullable(Of DateTime)

        Public Property VacationEnd As Nullable(Of DateTime)

        ''' <summary>
        ''' Typed as the base tree class, so a TApCardholderGroup or any other tree object can be
        ''' assigned.
        ''' </summary>
        Public Property Group As TApTreeObject

        Public Property Photo As TApBlobObject

        Public Property AdvancedFields As TApAdvancedFields


    End Class


    Public Class TApImageData
        Inherits TApBaseObject

        Public Property Type As String
        Public Property Charset As String
        Public Property Base64 As String
        ''' <summary>
        ''' The "..." suffix is appended whether or not anything was cut, so a 10-character Base64
        ''' shows all 10 characters followed by "...".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Shows at most the first 32 characters; an unset Base64 shows as empty.
            Return $"Base64={If(Base64 Is Nothing, "", Base64.Substring(0, Math.Min(32, Base64.Length)))}..."
        End Function
        ''' <summary>
        ''' Builds a data URI: Type "image/png", Charset "utf-8" and Base64 "AAAA" give
        ''' "data:image/png;charset=utf-8;base64,AAAA"; an unset part becomes an empty string.
        ''' </summary>
        Public Function ToWebFriendly() As String
            Return $"data:{Type};charset={Charset};base64,{Base64}"
        End Function
    End Class

    Public Class TApImageDataWeb
        Inherits TApBaseObject

        Public Property data As String
    End Class

    Public Class TApCardIssue
        Inherits TApIdObject

        ''' <summary>
        ''' Visual Basic names ignore case, so inside this class this field hides the inherited
        ''' TypeId, which is why the constructor writes the base member through MyBase.
        ''' </summary>
        Public TYPEID As String

        Public Const ISSUE_PERMANENT As String = "Permanent"
        Public Const ISSUE_TEMPORARY As String = "Temporary"
        Public Const ISSUE_SINGLE As String = "Single"


        Public Sub New()
            MyBase.New()
            TYPEID = "CardIssue"
            MyBase.TypeId = TYPEID


            ' A new card issue defaults to permanent; callers switch it to one of the other two
            ' constants.
            IssueType = ISSUE_PERMANENT

        End Sub


        Public Property Owner As TApCardholder


        Public Property CardId As UInteger
        Public Property LongCardId As ULong
        Public Property PIN As String
        Public Property Active As Nullable(Of Boolean)
        Public Property APBCheck As Nullable(Of Boolean)
        Public Property ActivationDate As Nullable(Of DateTime)
        Public Property DeactivationDate As Nullable(Of DateTime)
        Public Property LongAccess As Nullable(Of Boolean)
        Public Property UUID As Byte()
        Public Property CertHash1 As Byte()
        Public Property CertHash2 As Byte()


        ''' <summary>
        ''' Links to access levels granted by this card; Nothing until assigned.
        ''' </summary>
        Public Property AccessLevels As List(Of TApAccessLevelLink)

        Public Property IssueType As String
    End Class

    Public Class TApParentedObject
        Inherits TApIdObject

        ''' <summary>
        ''' Overridable so subclasses can change how the parent link is stored; Nothing means no
        ''' parent value is set.
        ''' </summary>
        Public Overridable Property ParentId As Nullable(Of UInteger)

    End Class

    Public Class TApTreeObject
        Inherits TApParentedObject

        Public Overridable Property Label As String

        Public Overridable Property IsActive As Boolean


    End Class

    Public Class TApALItem

        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "AccessLevelItem"


        End Sub


        ''' <summary>
        ''' Typed as the base tree class, so an item can point at any tree-shaped object.
        ''' </summary>
        Public Property AccessObject As TApTreeObject


        ''' <summary>
        ''' The time zone is paired with the access object above, and together they make up one
        ''' grant within the access level.
        ''' </summary>
        Public Property TimeZone As TApTimeZone


    End Class

    Public Class TApAccessLevelLink
        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "AccessLevelLink"


        End Sub

    End Class

    Public Class TApAccessLevel
        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "AccessLevel"
        End Sub


        Public Property Items As List(Of TApALItem)

    End Class

    Public Class TApInterval
        Inherits TApBaseObject

        ''' <summary>
        ''' Each bound is nullable, so a missing hour or minute is distinct from zero.
        ''' </summary>
        Public Property StartHour As Nullable(Of UInteger)

        Public Property StartMinute As Nullable(Of UInteger)

        Public Property EndHour As Nullable(Of UInteger)

        Public Property EndMinute As Nullable(Of UInteger)

        Public Property DayWeek As List(Of Byte)

        Public Property Holiday1 As Nullable(Of Boolean)

        Public Property Holiday2 As Nullable(Of Boolean)

    End Class

    Public Class TApTimeZone
        Inherits TApTreeObject

        Public Sub New()
            MyBase.New()
            TypeId = "TimeZone"


        End Sub


        ''' <summary>
        ''' Intervals keyed by string rather than held in a list, so each one is looked up by its
        ''' key.
        ''' </summary>
        Public Property Intervals As Dictionary(Of String, TApInterval)
    End Class

    Public Class TApEventTypeInfo
        Inherits TApBaseObject

        Public Property Type As String

        Public Property Code As String

        Public Property Cause As String

        Public Property AlarmLevel As String

        Public Property Objects As List(Of String)
    End Class

    Public Class TApCommandGroup
        Inherits TApBaseObject

        Public Property Name As String

        Public Property Commands As List(Of String)
    End Class

    Public Class TApObjectTypeInfo
        Inherits TApBaseObject

        Public Property Name As String

        Public Property CommandGroups As List(Of TApCommandGroup)
    End Class

    ''' <summary>
    ''' Inherits the dictionary itself, so an instance is used directly as a string-to-string map.
    ''' </summary>
    Public Class TApEventLabels
        Inherits Dictionary(Of String, String)

        Public Overrides Function ToString() As String
            ' Serialized with Newtonsoft.Json in indented form, so the text is a JSON object with
            ' one key per line.
            Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented, New Newtonsoft.Json.JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore})
        End Function

    End Class
End Namespace
