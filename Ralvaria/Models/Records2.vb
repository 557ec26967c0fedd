' Record classes that each stand for one row of the table named by ParentTable; all inherit from
' BaseData and mark their serialized public fields with DataMember. Most classes declare two
' constructors: a parameterless one that leaves every field at its type default, and a DataRow one
' that calls Fill and then FillNotSynchronized when the caller asks for all fields. Classes that
' declare no constructor get only the implicit parameterless one. Fields tagged
' FieldNotSynchronized include child-record lists, such as an event's users and zones, and flags
' such as update_needed.
Imports System.Runtime.Serialization

Namespace Models

    ''' <summary>
    ''' last_synced_at is Date?, so it can hold Nothing; a plain Date left unset would read as
    ''' Date.MinValue.
    ''' </summary>
    <Serializable, DataContract, ParentTable("reader_status")>
    Public Class ReaderStatusData
        Inherits BaseData
        <DataMember> Public last_sync_version As String
        <DataMember> Public last_synced_at As Date?
        <DataMember> Public last_ip_address As String
        <DataMember> Public is_online As Boolean
        <DataMember, FieldNotSynchronized> Public update_needed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' bAllFields defaults to False, so New(dr) runs only Fill. New(dr, True) also runs
        ''' FillNotSynchronized on the same row, after Fill. Every other DataRow constructor in this
        ''' file follows this same pattern.
        ''' </summary>
        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("events")>
    Public Class EventData
        Inherits BaseData
        <DataMember> Public name As String
        ''' <summary>
        ''' start_time and end_time are plain Date, so an EventData made with New() has both at
        ''' Date.MinValue until they are assigned.
        ''' </summary>
        <DataMember> Public start_time As Date
        <DataMember> Public end_time As Date
        ''' <summary>
        ''' These four lists start out empty rather than Nothing, so code can Add to them on a new
        ''' EventData without a Nothing check.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public users As New List(Of UserData)
        <DataMember, FieldNotSynchronized> Public groups As New List(Of GroupData)
        <DataMember, FieldNotSynchronized> Public zones As New List(Of ZoneData)
        <DataMember, FieldNotSynchronized> Public companies As New List(Of CompanyData)

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("musters")>
    Public Class MusterData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public description As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' A muster site's readers and its two kinds of zone links are held as lists of the three link
    ''' classes that follow.
    ''' </summary>
    <Serializable, DataContract, ParentTable("muster_sites")>
    Public Class MusterSiteData
        Inherits BaseData
        <DataMember> Public name As String
        ''' <summary>
        ''' Unlike EventData's lists, these three have no initializer, so they stay Nothing until
        ''' assigned and must be checked before they are iterated.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public lMusterSitesReaders As List(Of MusterSitesReaderData)
        <DataMember, FieldNotSynchronized> Public lMusterSitesMusterToZones As List(Of MusterSitesMusterToZonesData)
        <DataMember, FieldNotSynchronized> Public lMusterSitesMonitoredZones As List(Of MusterSitesMonitoredZonesData)

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' Link row that pairs a muster site with a reader by their integer ids; lMusterSitesReaders
    ''' holds rows of this type.
    ''' </summary>
    <Serializable, DataContract, ParentTable("muster_sites_readers")>
    Public Class MusterSitesReaderData
        Inherits BaseData
        <DataMember> Public muster_site_id As Integer
        <DataMember> Public reader_id As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' Declares the same two ids as MusterSitesMonitoredZonesData; only the table and class name
    ''' tell the two kinds of zone link apart.
    ''' </summary>
    <Serializable, DataContract, ParentTable("muster_sites_muster_to_zones")>
    Public Class MusterSitesMusterToZonesData
        Inherits BaseData
        <DataMember> Public muster_site_id As Integer
        <DataMember> Public zone_id As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("muster_sites_monitored_zones")>
    Public Class MusterSitesMonitoredZonesData
        Inherits BaseData
        <DataMember> Public muster_site_id As Integer
        <DataMember> Public zone_id As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' timestamp is a plain Date, so an AlertData made with New() carries Date.MinValue until it is
    ''' set.
    ''' </summary>
    <Serializable, DataContract, ParentTable("alerts")>
    Public Class AlertData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public description As String
        <DataMember> Public alert_source As String
        <DataMember> Public alert_source_type As Integer
        <DataMember> Public acknowledged_flags As Integer
        <DataMember> Public timestamp As Date

        ''' <summary>Where an alert goes (the ids stored in the alert settings: 0 text/SMS, 1 e-mail, 3 both).</summary>
        Public Enum Alert_Types
            PHONE_EVENT_ONLY = 0
            EMAIL_EVENT_ONLY = 1
            EVENT_ONLY = 2
            EMAIL_PHONE_EVENT_ONLY = 3
            POPUP_EVENT_ONLY = 4
            POPUP_PHONE_EVENT_ONLY = 5
            EMAIL_POPUP_EVENT_ONLY = 6
            EMAIL_PHONE_POPUP_EVENT = 7
        End Enum
    End Class

    ''' <summary>
    ''' Declares no DataRow constructor, unlike most classes here. template and raw_data are byte
    ''' arrays that stay Nothing until assigned.
    ''' </summary>
    <Serializable, DataContract, ParentTable("fingerprints")>
    Public Class FingerprintData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public finger As Integer
        <DataMember> Public user_id As Integer
        <DataMember> Public template_type As String
        <DataMember> Public template As Byte()
        <DataMember> Public raw_data As Byte()
    End Class

    <Serializable, DataContract, ParentTable("vehicles")>
    Public Class VehicleData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public name As String
        <DataMember> Public vehicle_type_id As Integer
        <DataMember> Public license_plate As String
        <DataMember> Public tag_no As String
        ''' <summary>
        ''' invalid is declared String, not Boolean, so code that tests it has to compare text.
        ''' </summary>
        <DataMember> Public invalid As String
        <DataMember> Public company_name As String
        <DataMember> Public vehicle_id_number As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("vehicle_types")>
    Public Class VehicleTypeData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public name As String
    End Class

    ''' <summary>
    ''' vehicle_type_id appears here and in VehicleData, tying a user to the same vehicle type id
    ''' that a vehicle carries.
    ''' </summary>
    <Serializable, DataContract, ParentTable("users_vehicle_types")>
    Public Class UserVehicleTypeData
        Inherits BaseData
        <DataMember> Public external_data_2 As String
        <DataMember> Public user_id As Integer
        <DataMember> Public vehicle_type_id As Integer
    End Class

    <Serializable, DataContract, ParentTable("validation_messages")>
    Public Class ValidationMessageData
        Inherits BaseData
        ''' <summary>
        ''' message_id is a String, so lookups by it compare text rather than numbers.
        ''' </summary>
        <DataMember> Public message_id As String
        <DataMember> Public message As String
    End Class

    <Serializable, DataContract, ParentTable("roles")>
    Public Class RoleData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public is_admin As Boolean
        ''' <summary>
        ''' is_default is a plain flag here; nothing in this class limits it to a single role.
        ''' </summary>
        <DataMember> Public is_default As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("user_profiles")>
    Public Class UserProfileData
        Inherits BaseData
        <DataMember> Public name As String
        <DataMember> Public is_default As Boolean
    End Class

    ''' <summary>
    ''' Declares no DataRow constructor, so a LoginData comes either from New() or from BaseData.
    ''' </summary>
    <Serializable, DataContract, ParentTable("logins")>
    Public Class LoginData
        Inherits BaseData
        <DataMember> Public username As String
        ''' <summary>
        ''' The attributes put a 60-character limit on password and a 40-character limit on salt.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=60)> Public password As String
        <DataMember, MaxStringLength(iLength:=40)> Public salt As String
        <DataMember> Public encryption_method As Integer
        <DataMember> Public pw_creation_date As String
        ''' <summary>
        ''' new_password and update_password are tagged FieldNotSynchronized, unlike the stored
        ''' password and salt.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public new_password As String
        <DataMember, FieldNotSynchronized> Public update_password As Boolean
    End Class

    ''' <summary>
    ''' Declares no fields of its own, so a LoginsNTIDsData carries only what BaseData provides.
    ''' </summary>
    <Serializable, DataContract, ParentTable("logins_ntids")>
    Public Class LoginsNTIDsData
        Inherits BaseData
    End Class

    <Serializable, DataContract, ParentTable("activity_form_fields")>
    Public Class ActivityFormFieldData
        Inherits BaseData
        ''' <summary>
        ''' The attributes on name declare it required, not duplicated and at most 55 characters
        ''' long.
        ''' </summary>
        <DataMember, MaxStringLength(iLength:=55), NotEmpty, NotDuplicate> Public name As String
        <DataMember> Public prompt As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("map_views")>
    Public Class MapViewData
        Inherits BaseData
        <DataMember> Public name As String
    End Class

    <Serializable, DataContract, ParentTable("map_view_summaries")>
    Public Class MapViewSummaryData
        Inherits BaseData
        <DataMember> Public query_sql As String
        ''' <summary>
        ''' query_result_value is tagged FieldNotSynchronized and sits beside query_sql, the query
        ''' text.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public query_result_value As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>A query counting the rows the summary query returns.</summary>
        Public Shared Function GetCountFromSummaryQuery(sQuery As String) As String
            ' Wraps the query as a derived table with the alias summary_rows. For example, "SELECT
            ' id FROM users" becomes "SELECT COUNT(*) FROM (SELECT id FROM users) summary_rows".
            ' sQuery must be a single SELECT with no trailing semicolon, because it is placed
            ' inside the parentheses.
            Return "SELECT COUNT(*) FROM (" & sQuery & ") summary_rows"
        End Function
    End Class

    ''' <summary>
    ''' Reads the same users table as cXPE_DB.TABLE_USERS but declares only the two names, the two
    ''' nullable dates and host_id.
    ''' </summary>
    <Serializable, DataContract, ParentTable("users")>
    Public Class VisitorData
        Inherits BaseData
        <DataMember> Public first_name As String
        <DataMember> Public last_name As String
        <DataMember> Public start_date As Date?
        <DataMember> Public end_date As Date?
        <DataMember> Public host_id As Integer
        <DataMember, FieldNotSynchronized> Public picture As PictureData
        ''' <summary>
        ''' picture and badges have no initializer, so both are Nothing until assigned.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public badges As List(Of BadgeData)
    End Class

    <Serializable, DataContract, ParentTable("reader_locations")>
    Public Class ReaderLocationData
        Inherits BaseData
        <DataMember> Public reader_id As Integer
        ''' <summary>
        ''' location_lat_lng holds both coordinates in one String field.
        ''' </summary>
        <DataMember> Public location_lat_lng As String
        <DataMember> Public timestamp As Date

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' Declares no fields of its own; the class name differs from its table, badge_printers.
    ''' </summary>
    <Serializable, DataContract, ParentTable("badge_printers")>
    Public Class PrintStationData
        Inherits BaseData
    End Class
End Namespace
