Imports System.Reflection
Imports System.Runtime.Serialization
Imports Ralvaria.Models.modXPEModelDataTypes

Namespace Models

    ''' <summary>The table a record is read from and written to (and its default order).</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class ParentTable
        Inherits Attribute
        Public table_name As String
        Public order_by As String = ""
        Public Sub New(sTable As String, Optional sOrderBy As String = "")
            table_name = sTable
            order_by = sOrderBy
        End Sub
    End Class

    ''' <summary>A JOIN clause appended after the table name when a record is read.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class JoinedTable
        Inherits Attribute
        Public join_name As String
        Public Sub New(sJoin As String)
            join_name = sJoin
        End Sub
    End Class

    ''' <summary>A condition added to every list query of a record type.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class AdditionalWhere
        Inherits Attribute
        Public additional_where As String
        Public Sub New(sWhere As String)
            additional_where = sWhere
        End Sub
    End Class

    ''' <summary>A field that is not a column of the record's table: it is never synchronized.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class FieldNotSynchronized
        Inherits Attribute
        Public Property useInSDK As Boolean = False
    End Class

    ''' <summary>The column's length: longer strings are cut before they are stored.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class MaxStringLength
        Inherits Attribute
        Public Property iLength As Integer
    End Class

    ''' <summary>A field a record is not saved without (an Integer above 0, a string not blank).</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class NotEmpty
        Inherits Attribute
    End Class

    ''' <summary>A field whose value no other row of the table may hold.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class NotDuplicate
        Inherits Attribute
    End Class

    ''' <summary>An extra sub query read into one Integer field of a record.</summary>
    Public Class AdditionalFieldMapping
        Public sSubQuery As String
        Public query_alias As String
        Public field_name As String
    End Class

    ''' <summary>A record that takes the id of its owner (field_to_map) once the owner is saved.</summary>
    <Serializable, DataContract>
    Public Class BaseDataDependency
        <DataMember> Public field_to_map As String
        <DataMember> Public data As BaseData
        Public Sub New()
        End Sub
        Public Sub New(sFieldToMap As String, oData As BaseData, Optional sTable As String = "")
            field_to_map = sFieldToMap
            data = oData
        End Sub
    End Class

    ''' <summary>Records of applicationDataType whose sDestinationColumn equals the owner's sSourceColumn.</summary>
    Public Class TableDependencyInfo
        Public sSourceColumn As String
        Public sDestinationColumn As String
        Public applicationDataType As ApplicationDataTypes
        Public Sub New(sSource As String, eType As ApplicationDataTypes, sDestination As String)
            sSourceColumn = sSource
            applicationDataType = eType
            sDestinationColumn = sDestination
        End Sub
    End Class

    ''' <summary>
    ''' A row of a table: public fields named as the table's columns (see ParentTable). Fields marked
    ''' FieldNotSynchronized are not columns. Records cross WCF as data contracts.
    ''' </summary>
    <Serializable, DataContract, KnownType("GetKnownTypes")>
    Public Class BaseData
        <DataMember> Public id As Integer = -1
        <DataMember> Public external_id As String
        <DataMember> Public external_data As String
        <DataMember> Public deleted_at As String
        <DataMember> Public lstDependencies As New List(Of BaseDataDependency)

        ''' <summary>Sets each column field from the column of the same name; NULL and missing columns leave the field as it is.</summary>
        Public Overridable Sub Fill(dr As DataRow)
            FillFields(dr, False)
        End Sub

        ''' <summary>Sets the fields that are not columns (names and values a query joins in) the same way.</summary>
        Public Sub FillNotSynchronized(dr As DataRow)
            FillFields(dr, True)
        End Sub

        Private Sub FillFields(dr As DataRow, bNotSynchronized As Boolean)
            If dr Is Nothing Then Exit Sub
            For Each f As FieldInfo In Me.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If f.IsDefined(GetType(FieldNotSynchronized), False) <> bNotSynchronized Then Continue For
                If dr.Table.Columns.Contains(f.Name) AndAlso Not IsDBNull(dr(f.Name)) Then
                    f.SetValue(Me, ToFieldType(dr(f.Name), f.FieldType))
                End If
            Next
        End Sub

        Private Shared Function ToFieldType(o As Object, t As Type) As Object
            Dim tBase As Type = If(Nullable.GetUnderlyingType(t), t)
            If tBase.IsInstanceOfType(o) Then Return o
            If tBase Is GetType(Date) Then
                If TypeOf o Is Long OrElse TypeOf o Is Integer Then Return New Date(CLng(o))
                Return Date.Parse(o.ToString, Globalization.CultureInfo.InvariantCulture)
            End If
            If tBase Is GetType(String) Then
                If TypeOf o Is Date Then Return CDate(o).ToString("yyyy-MM-dd HH:mm:ss")
                If TypeOf o Is Byte() Then Return Text.Encoding.UTF8.GetString(o)
                Return o.ToString
            End If
            If tBase Is GetType(Boolean) Then
                If TypeOf o Is String Then Return o = "1" OrElse String.Equals(o, "true", StringComparison.OrdinalIgnoreCase)
                Return CBool(o)
            End If
            If tBase Is GetType(Guid) Then Return New Guid(o.ToString)
            If tBase.IsEnum Then Return [Enum].ToObject(tBase, CInt(o))
            Return Convert.ChangeType(o, tBase, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>What a data manager is to do with a record changed here: a record deleted here goes from the outside system too when it came from there.</summary>
        Public Function GetUpdateType() As UpdateType
            If Not String.IsNullOrEmpty(deleted_at) Then Return If(String.IsNullOrEmpty(external_id), UpdateType.DELETE_LOCAL, UpdateType.DELETE_EXTERNAL)
            Return If(String.IsNullOrEmpty(external_id), UpdateType.CREATE, UpdateType.UPDATE)
        End Function

        ''' <summary>Gives each dependent record the id of this (already stored) record.</summary>
        Public Sub MapBaseDataDependencies()
            For Each dep As BaseDataDependency In lstDependencies
                Dim f As FieldInfo = dep.data.GetType.GetField(dep.field_to_map)
                If f IsNot Nothing Then f.SetValue(dep.data, id)
            Next
        End Sub

        ''' <summary>Equal when every column field holds the same value (Nothing and "" count as the same).</summary>
        Public Shared Operator =(a As BaseData, b As BaseData) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            If a.GetType IsNot b.GetType Then Return False
            For Each f As FieldInfo In a.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If f.IsDefined(GetType(FieldNotSynchronized), False) OrElse f.Name = "lstDependencies" Then Continue For
                Dim oA As Object = f.GetValue(a), oB As Object = f.GetValue(b)
                If TypeOf oA Is String AndAlso oA = "" Then oA = Nothing
                If TypeOf oB Is String AndAlso oB = "" Then oB = Nothing
                If TypeOf oA Is Byte() AndAlso TypeOf oB Is Byte() Then
                    If Not CType(oA, Byte()).SequenceEqual(CType(oB, Byte())) Then Return False
                ElseIf Not Object.Equals(oA, oB) Then
                    Return False
                End If
            Next
            Return True
        End Operator

        Public Shared Operator <>(a As BaseData, b As BaseData) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>Every field and its value, one per line (for logs).</summary>
        Public Function PrintFieldValues() As String
            Dim sb As New Text.StringBuilder(Me.GetType.Name)
            For Each f As FieldInfo In Me.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                If f.Name <> "lstDependencies" Then sb.Append(vbCrLf & f.Name & "=" & If(f.GetValue(Me), "").ToString)
            Next
            Return sb.ToString
        End Function

        Public Shared Function GetKnownTypes() As IEnumerable(Of Type)
            Return GetType(BaseData).Assembly.GetTypes.Where(Function(t) t.IsSubclassOf(GetType(BaseData)) AndAlso Not t.IsGenericTypeDefinition)
        End Function

        Public Shared Function GetTypeFromApplicationDataType(eType As ApplicationDataTypes) As Type
            Return If(CType(m_htTypes(eType), Type), GetType(BaseData))
        End Function

        ''' <summary>The data type of the record kept in a table; TYPE_UNKNOWN_KEY when none is.</summary>
        Public Shared Function GetXPETypeFromTableName(sTable As String) As ApplicationDataTypes
            For Each de As DictionaryEntry In m_htTypes
                Dim pt As ParentTable = Attribute.GetCustomAttribute(CType(de.Value, Type), GetType(ParentTable))
                If pt IsNot Nothing AndAlso String.Equals(pt.table_name, sTable, StringComparison.OrdinalIgnoreCase) Then Return de.Key
            Next
            Return ApplicationDataTypes.TYPE_UNKNOWN_KEY
        End Function

        ''' <summary>The records that belong to a record of eType, read along with it.</summary>
        Public Shared Function GetDependentTableList(eType As ApplicationDataTypes) As List(Of TableDependencyInfo)
            Dim lst As New List(Of TableDependencyInfo)
            Select Case eType
                Case ApplicationDataTypes.user
                    lst.Add(New TableDependencyInfo("id", ApplicationDataTypes.badges, "user_id"))
                    lst.Add(New TableDependencyInfo("id", ApplicationDataTypes.groups_users, "user_id"))
                    lst.Add(New TableDependencyInfo("picture_id", ApplicationDataTypes.pictures, "id"))
                Case ApplicationDataTypes.badges
                    lst.Add(New TableDependencyInfo("user_id", ApplicationDataTypes.user, "id"))
                Case ApplicationDataTypes.doors
                    lst.Add(New TableDependencyInfo("printer_id", ApplicationDataTypes.print_station, "id"))
            End Select
            Return lst
        End Function

        Private Shared ReadOnly m_htTypes As New Hashtable From {
            {ApplicationDataTypes.user, GetType(UserData)}, {ApplicationDataTypes.badges, GetType(BadgeData)},
            {ApplicationDataTypes.readers, GetType(ReaderData)}, {ApplicationDataTypes.doors, GetType(DoorData)},
            {ApplicationDataTypes.groups, GetType(GroupData)}, {ApplicationDataTypes.xpe_zones, GetType(ZoneData)},
            {ApplicationDataTypes.pictures, GetType(PictureData)}, {ApplicationDataTypes.UDFs, GetType(UDFData)},
            {ApplicationDataTypes.xpe_users_last_zone, GetType(UserLastZoneData)}, {ApplicationDataTypes.readerprofiles, GetType(ReaderProfileData)},
            {ApplicationDataTypes.timezones, GetType(TimezoneData)}, {ApplicationDataTypes.timezone_intervals, GetType(TimezoneIntervalData)},
            {ApplicationDataTypes.groups_users, GetType(GroupUserData)}, {ApplicationDataTypes.groups_readers, GetType(GroupReaderData)},
            {ApplicationDataTypes.groups_zones, GetType(GroupZoneData)}, {ApplicationDataTypes.holidays, GetType(HolidayData)},
            {ApplicationDataTypes.badge_types, GetType(BadgeTypeData)}, {ApplicationDataTypes.companies, GetType(CompanyData)},
            {ApplicationDataTypes.badge_activities, GetType(BadgeActivityData)}, {ApplicationDataTypes.muster_activities, GetType(MusterActivityData)},
            {ApplicationDataTypes.muster_sites, GetType(MusterSiteData)},
            {ApplicationDataTypes.MusterDashboards, GetType(MapViewData)}, {ApplicationDataTypes.adtMapViewSummaries, GetType(MapViewSummaryData)},
            {ApplicationDataTypes.fingerprints, GetType(FingerprintData)}, {ApplicationDataTypes.print_station, GetType(PrintStationData)}}
    End Class

End Namespace
