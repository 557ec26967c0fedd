' Defines record classes for tables of users, badges, readers, doors, zones, groups, schedules,
' holidays and companies. Each class inherits BaseData and names its table through ParentTable.
' Public DataMember fields carry the columns and serialize through data contracts. Most classes
' have an empty constructor and a DataRow constructor. The DataRow constructor runs Fill and, only
' when bAllFields is True, FillNotSynchronized as well. UserData overrides Fill to gather numbered
' udf_ columns, UserLastZoneData can be built from an activity, and GroupUserData composes a text
' key for one membership.
Imports System.Runtime.Serialization

Namespace Models

    <Serializable, DataContract, ParentTable("users")>
    Public Class UserData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember, MaxStringLength(iLength:=55)> Public employee_no As String
        <DataMember> Public active As Boolean
        <DataMember> Public first_name As String
        <DataMember> Public last_name As String
        <DataMember> Public mi As String
        <DataMember> Public user_profile_id As Integer
        <DataMember> Public company_id As Integer
        <DataMember> Public email As String
        <DataMember> Public telephone As String
        <DataMember> Public picture_id As Integer
        <DataMember> Public telephone_cell As String
        <DataMember> Public address_zip As String
        <DataMember> Public address_city As String
        <DataMember> Public gender As String
        <DataMember> Public address_line_1 As String
        <DataMember> Public address_line_2 As String
        <DataMember, MaxStringLength(iLength:=25)> Public state As String
        ''' <summary>
        ''' These dates are nullable, so a user with no start or end date holds Nothing rather than
        ''' Date.MinValue.
        ''' </summary>
        <DataMember> Public start_date As Date?
        <DataMember> Public end_date As Date?
        <DataMember> Public watch_list_id As Integer
        <DataMember> Public is_visitor As Boolean
        <DataMember> Public is_host As Boolean
        <DataMember> Public host_id As Integer
        ''' <summary>
        ''' From here down the fields carry FieldNotSynchronized, which sets them apart from the
        ''' column fields above. htCustomFields is still filled by the overridden Fill, so it loads
        ''' even when bAllFields is False.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public htCustomFields As Hashtable
        <DataMember, FieldNotSynchronized> Public badge_no As String
        ''' <summary>
        ''' The New in the declaration creates this record before the constructor body runs, so a
        ''' new UserData starts with an empty occupancy record instead of Nothing.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public user_occupancy As New UserLastZoneData
        <DataMember, FieldNotSynchronized> Public lUsersUDFs As List(Of UsersUDFsData)
        <DataMember, FieldNotSynchronized> Public login As String
        <DataMember, FieldNotSynchronized> Public salt As String
        <DataMember, FieldNotSynchronized> Public crypted_password As String
        <DataMember, FieldNotSynchronized> Public new_password As String
        <DataMember, FieldNotSynchronized> Public update_password As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fill runs first and loads the columns and the udf_ map. The second pass runs only when
        ''' the caller passes bAllFields as True, so the one-argument call skips it.
        ''' </summary>
        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>The columns, and the udf_(id) columns of the row into htCustomFields.</summary>
        Public Overrides Sub Fill(dr As DataRow)
            ' The base pass runs before the Nothing check, so it sees the row first. This override
            ' then returns early and leaves htCustomFields untouched.
            MyBase.Fill(dr)
            If dr Is Nothing Then Exit Sub
            For Each c As DataColumn In dr.Table.Columns
                ' A column qualifies only when its name is udf_ followed by text that IsNumeric
                ' accepts, and its value is not DBNull. For example, column udf_7 holding 42
                ' stores the string "42" under key 7, while udf_name, or a udf_7 that is null, is
                ' skipped.
                If c.ColumnName.StartsWith("udf_") AndAlso IsNumeric(c.ColumnName.Substring(4)) AndAlso Not IsDBNull(dr(c)) Then
                    ' The table is created on the first qualifying column. A row with no such
                    ' column leaves htCustomFields as Nothing rather than empty, so readers must
                    ' check for Nothing.
                    If htCustomFields Is Nothing Then htCustomFields = New Hashtable
                    ' Keys are boxed Integers, so a lookup with the String "7" or the Long 7
                    ' misses the entry. Columns udf_7 and udf_07 both map to key 7, and the later
                    ' column in the table wins.
                    htCustomFields(CInt(c.ColumnName.Substring(4))) = dr(c).ToString
                End If
            Next
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("badges")>
    Public Class BadgeData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public user_id As Integer
        <DataMember> Public badge_no As String
        <DataMember> Public raw_badge_data As String
        <DataMember, MaxStringLength(iLength:=40)> Public facility_code As String
        <DataMember> Public badge_type_id As Integer
        <DataMember, MaxStringLength(iLength:=100)> Public invalid As String
        ''' <summary>
        ''' Both badge dates are nullable, so a badge without an activation or expiration date holds
        ''' Nothing.
        ''' </summary>
        <DataMember> Public activation_date As Date?
        <DataMember> Public expiration_date As Date?
        <DataMember, MaxStringLength(iLength:=40)> Public pin As String
        <DataMember> Public pin_exempt As Boolean
        <DataMember> Public badge_field_data_1 As String
        <DataMember> Public badge_field_data_2 As String
        <DataMember> Public badge_field_data_3 As String
        ''' <summary>
        ''' badge_type_name is the only FieldNotSynchronized member here. It is kept apart from the
        ''' badge's own columns, while badge_type_id holds the numeric link.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public badge_type_name As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("readers")>
    Public Class ReaderData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public external_data_3 As String
        <DataMember> Public name As String
        ''' <summary>
        ''' created_at is a plain Date, so an unset value is Date.MinValue, unlike the nullable
        ''' dates on users and badges.
        ''' </summary>
        <DataMember> Public created_at As Date
        <DataMember> Public external_muster_reader_id As Integer
        <DataMember> Public credential As String
        <DataMember> Public guid As String
        <DataMember> Public door_id As Integer
        <DataMember> Public zone_id As Integer
        <DataMember> Public group_id As Integer
        <DataMember> Public profile_id As Integer
        <DataMember> Public rfid_reader_id As Integer
        <DataMember, MaxStringLength(iLength:=16)> Public freedom_key As String
        ''' <summary>
        ''' The four fields below are FieldNotSynchronized. Through them, the DataRow constructor
        ''' touches these only through FillNotSynchronized.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public clear_credential As String
        <DataMember, FieldNotSynchronized> Public update_credential As Boolean
        <DataMember, FieldNotSynchronized> Public reader_status As ReaderStatusData
        <DataMember, FieldNotSynchronized> Public serial_number As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("doors")>
    Public Class DoorData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public paired_external_data As String
        <DataMember> Public name As String
        <DataMember> Public badge_id As Integer
        ''' <summary>
        ''' A door carries two zone ids, zone_1_id and zone_2_id, and a separate pair of reader ids
        ''' for entry and exit.
        ''' </summary>
        <DataMember> Public zone_1_id As Integer
        <DataMember> Public zone_2_id As Integer
        <DataMember> Public printer_id As Integer
        <DataMember> Public external_entry_reader_id As Integer
        <DataMember> Public external_exit_reader_id As Integer
        <DataMember, FieldNotSynchronized> Public zone_start_name As String
        <DataMember, FieldNotSynchronized> Public zone_end_name As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("groups")>
    Public Class GroupData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public name As String
        ''' <summary>
        ''' user_count is FieldNotSynchronized, so it sits apart from the group's name and external
        ''' data.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public user_count As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("zones")>
    Public Class ZoneData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public name As String
        <DataMember> Public zone_outside As Boolean
        <DataMember> Public is_muster_point As Boolean
        <DataMember> Public is_hazard_area As Boolean
        <DataMember> Public description As String
        ''' <summary>
        ''' zone_occupancy is FieldNotSynchronized, unlike the flags and description above it.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public zone_occupancy As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("pictures")>
    Public Class PictureData
        Inherits BaseData
        <DataMember> Public thumbnails_created As Boolean
        <DataMember> Public picture_size As Integer
        <DataMember> Public employee_no As String
        <DataMember> Public user_id As Integer
        <DataMember> Public picture As Byte()
        <DataMember> Public thumbnail As Byte()
        <DataMember> Public tiny As Byte()

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>
        ''' This constructor fills the row, then clears each byte array the caller did not ask for.
        ''' For example, True for bThumbnail only keeps thumbnail and sets picture and tiny to
        ''' Nothing. FillNotSynchronized is never called here.
        ''' </summary>
        Public Sub New(dr As DataRow, bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean)
            Fill(dr)
            If Not bPicture Then picture = Nothing
            If Not bThumbnail Then thumbnail = Nothing
            If Not bTiny Then tiny = Nothing
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("udfs")>
    Public Class UDFData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public display_index As Integer
        ''' <summary>
        ''' user_profile_ids is a single String, not a list of Integers, so several ids share one
        ''' column.
        ''' </summary>
        <DataMember> Public user_profile_ids As String
        <DataMember> Public udf_type As Integer
        <DataMember> Public show_globally As Boolean
        <DataMember> Public show_status As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("users_udfs")>
    Public Class UsersUDFsData
        Inherits BaseData
        ''' <summary>
        ''' Each row holds one user's value for one UDF, stored as text whatever udf_type is.
        ''' UserData.lUsersUDFs holds a list of these.
        ''' </summary>
        <DataMember> Public user_id As Integer
        <DataMember> Public udf_id As Integer
        <DataMember> Public value As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' The join pairs users.id with user_occupancy.id, so an occupancy record's id is the id of the
    ''' user it describes. The activity constructor below sets id the same way.
    ''' </summary>
    <Serializable, DataContract, ParentTable("user_occupancy"), JoinedTable(" INNER JOIN users ON users.id = user_occupancy.id")>
    Public Class UserLastZoneData
        Inherits BaseData
        <DataMember> Public current_zone_id As Integer
        <DataMember> Public current_zone_timestamp As Date?
        <DataMember> Public last_seen_reader_id As Integer
        <DataMember> Public last_seen_timestamp As Date?
        <DataMember, FieldNotSynchronized> Public ignore_occupancy_update As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>The user's place after an activity: a granted scan moves the user to its end zone, unless it is marked to leave the occupancy alone.</summary>
        Public Sub New(act As ActivityData)
            ' The id comes from act.user_id, which keeps this record aligned with the join on
            ' users.id.
            id = act.user_id
            last_seen_reader_id = act.reader_id
            last_seen_timestamp = act.timestamp
            ' Only BadgeActivityData carries this flag; any other activity leaves it False. It
            ' must be set before the test below reads it.
            If TypeOf act Is BadgeActivityData Then ignore_occupancy_update = CType(act, BadgeActivityData).ignore_occupancy_update
            ' For a granted badge scan at reader 12 into zone 4 with the flag False, the result is
            ' last_seen_reader_id 12 and current_zone_id 4, with both timestamps equal. A scan
            ' that is not granted, or is flagged, updates only the last-seen fields and leaves
            ' current_zone_id at 0 and current_zone_timestamp as Nothing.
            If act.entry_granted AndAlso Not ignore_occupancy_update Then
                current_zone_id = act.zone_end_id
                current_zone_timestamp = act.timestamp
            End If
        End Sub
    End Class

    ''' <summary>
    ''' There is no DataRow constructor here, and VB constructors are not inherited, so only the
    ''' default constructor exists. The same holds for the other classes without one.
    ''' </summary>
    <Serializable, DataContract, ParentTable("timezones")>
    Public Class TimezoneData
        Inherits BaseData
        <DataMember, NotEmpty> Public name As String
        <DataMember> Public description As String
    End Class

    <Serializable, DataContract, ParentTable("timezone_intervals")>
    Public Class TimezoneIntervalData
        Inherits BaseData
        <DataMember> Public timezone_id As Integer
        ''' <summary>
        ''' start_time and end_time are full Date values. Each of the seven day flags below stands
        ''' alone, so one interval can cover any set of weekdays.
        ''' </summary>
        <DataMember> Public start_time As Date
        <DataMember> Public end_time As Date
        <DataMember> Public monday As Boolean
        <DataMember> Public tuesday As Boolean
        <DataMember> Public wednesday As Boolean
        <DataMember> Public thursday As Boolean
        <DataMember> Public friday As Boolean
        <DataMember> Public saturday As Boolean
        <DataMember> Public sunday As Boolean
    End Class

    <Serializable, DataContract, ParentTable("groups_users")>
    Public Class GroupUserData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public group_id As Integer
        <DataMember> Public user_id As Integer
        ''' <summary>
        ''' Membership dates are nullable, like the badge dates, so an open-ended membership holds
        ''' Nothing.
        ''' </summary>
        <DataMember> Public activation_date As Date?
        <DataMember> Public expiration_date As Date?

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>Group and user together name one membership.</summary>
        Public Function GetUniqueKey() As String
            ' The & operator turns both Integers into text, and the underscore keeps keys
            ' distinct. Group 1 with user 23 gives "1_23", while group 12 with user 3 gives
            ' "12_3"; plain concatenation would yield "123" for both.
            Return group_id & "_" & user_id
        End Function
    End Class

    <Serializable, DataContract, ParentTable("groups_readers")>
    Public Class GroupReaderData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public external_data_3 As String
        <DataMember> Public group_id As Integer
        <DataMember> Public reader_id As Integer
        ''' <summary>
        ''' Each row ties one group to one reader and names a timezone_id. As with the zone links
        ''' below, the row has only the default constructor.
        ''' </summary>
        <DataMember> Public timezone_id As Integer
    End Class

    <Serializable, DataContract, ParentTable("groups_zones")>
    Public Class GroupZoneData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public group_id As Integer
        <DataMember> Public zone_id As Integer
        <DataMember> Public timezone_id As Integer
    End Class

    <Serializable, DataContract, ParentTable("users_zones")>
    Public Class UserZoneData
        Inherits BaseData
        ''' <summary>
        ''' This links a user directly to a zone with a timezone_id, in the same shape as
        ''' GroupZoneData but keyed by user_id.
        ''' </summary>
        <DataMember> Public user_id As Integer
        <DataMember> Public zone_id As Integer
        <DataMember> Public timezone_id As Integer
    End Class

    <Serializable, DataContract, ParentTable("watch_lists")>
    Public Class WatchListData
        Inherits BaseData
        <DataMember> Public name As String
    End Class

    <Serializable, DataContract, ParentTable("groups_holidays")>
    Public Class GroupHolidayData
        Inherits BaseData
        ''' <summary>
        ''' Three ids in one row tie a group, a timezone and a holiday together.
        ''' </summary>
        <DataMember> Public group_id As Integer
        <DataMember> Public timezone_id As Integer
        <DataMember> Public holiday_id As Integer
    End Class

    <Serializable, DataContract, ParentTable("holidays")>
    Public Class HolidayData
        Inherits BaseData
        <DataMember> Public name As String
        ''' <summary>
        ''' These are plain Dates, so an unset value is Date.MinValue rather than Nothing.
        ''' </summary>
        <DataMember> Public start_date As Date
        <DataMember> Public end_date As Date
        <DataMember> Public repeat_yearly As Boolean
        <DataMember> Public description As String
    End Class

    <Serializable, DataContract, ParentTable("badge_types")>
    Public Class BadgeTypeData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public description As String
        <DataMember> Public temporary As Boolean
        <DataMember> Public visitor As Boolean
        <DataMember> Public guest As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("companies")>
    Public Class CompanyData
        Inherits BaseData
        <DataMember, NotEmpty> Public name As String
        <DataMember> Public address As String
        ''' <summary>
        ''' Every field from city to fax carries the same 55-character limit, while address and
        ''' notes carry none.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=55)> Public city As String
        <DataMember, MaxStringLength(iLength:=55)> Public state As String
        <DataMember, MaxStringLength(iLength:=55)> Public zip As String
        <DataMember, MaxStringLength(iLength:=55)> Public telephone As String
        <DataMember, MaxStringLength(iLength:=55)> Public fax As String
        <DataMember> Public notes As String
        ''' <summary>
        ''' user_count is FieldNotSynchronized, as in GroupData, so it stays apart from the
        ''' company's own columns.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public user_count As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class
End Namespace
