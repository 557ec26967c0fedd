' Record types for the activity tables, read from rows of badge_activities, muster_activities,
' alarm_activities, verify_activities and reader_activities. Each subclass adds its own columns to
' the fields of ActivityData and names its own table through ParentTable. The DataRow constructors
' fill the column fields first, and fill the joined name fields marked FieldNotSynchronized only
' when bAllFields is True.
Imports System.Runtime.Serialization

Namespace Models

    <Serializable, DataContract, ParentTable("badge_activities")>
    Public Class ActivityData
        Inherits BaseData
        <DataMember> Public reader_id As Integer
        <DataMember> Public door_id As Integer
        <DataMember> Public user_id As Integer
        <DataMember> Public badge_id As Integer
        <DataMember> Public entry_granted As Boolean
        <DataMember> Public zone_start_id As Integer
        <DataMember> Public zone_end_id As Integer
        <DataMember> Public badge_no As String
        <DataMember> Public user_name As String
        ''' <summary>
        ''' Filled through BaseData's conversion: a numeric column value is read as ticks, and a
        ''' string is parsed with the invariant culture.
        ''' </summary>
        <DataMember> Public timestamp As Date
        <DataMember> Public notes As String
        <DataMember> Public full_text As String
        ''' <summary>
        ''' These names come from joined tables, so they stay Nothing unless the DataRow constructor
        ''' is called with bAllFields True.
        ''' </summary>
        <DataMember, FieldNotSynchronized> Public door_name As String
        <DataMember, FieldNotSynchronized> Public reader_name As String
        <DataMember, FieldNotSynchronized> Public zone_start_name As String
        <DataMember, FieldNotSynchronized> Public zone_end_name As String

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    ''' <summary>
    ''' Shares badge_activities with ActivityData and adds one Boolean column to it.
    ''' </summary>
    <Serializable, DataContract, ParentTable("badge_activities")>
    Public Class BadgeActivityData
        Inherits ActivityData
        <DataMember> Public ignore_occupancy_update As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("muster_activities")>
    Public Class MusterActivityData
        Inherits ActivityData
        <DataMember> Public muster_id As Integer
        <DataMember> Public muster_site_id As Integer
        <DataMember> Public status As String
        <DataMember, FieldNotSynchronized> Public user As UserData

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub

        ''' <summary>Sets user from the user columns of a row read for this activity.</summary>
        Public Sub FillUserBaseDataFromSelf(dr As DataRow)
            ' The UserData is built from the same row as the activity.
            user = New UserData(dr)
            ' The id is set after construction, so user points at user_id whatever id the row's
            ' columns gave the UserData.
            user.id = user_id
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("alarm_activities")>
    Public Class AlarmActivityData
        Inherits ActivityData
        <DataMember> Public description As String
        <DataMember> Public enter_exit As Integer

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("verify_activities")>
    Public Class VerifyActivityData
        Inherits ActivityData

        Public Sub New()
        End Sub

        Public Sub New(dr As DataRow, Optional bAllFields As Boolean = False)
            Fill(dr)
            If bAllFields Then FillNotSynchronized(dr)
        End Sub
    End Class

    <Serializable, DataContract, ParentTable("reader_activities")>
    Public Class ReaderActivityData
        Inherits ActivityData
        ''' <summary>
        ''' This class has no DataRow constructor, so rows are read by calling Fill. A NULL column
        ''' leaves logged_out_at as Nothing.
        ''' </summary>
        <DataMember> Public logged_out_at As Date?
    End Class
End Namespace
