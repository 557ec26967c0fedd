' Bundles one value from each of twenty enumerations into a single data contract, so that all of
' them travel to and from the service together as one object. Each enumeration has a private
' backing field and a public property. The serializer reads and writes each value through its
' property. Each setter stores a changed value and then calls RaisePropertyChanged. The members
' share no state and depend on no call order; each property stands alone. Because every member is
' required, a payload that lacks any one element fails to deserialize.
Imports System.Runtime.Serialization

''' <summary>
''' Carries one value of each listed enumeration. Every member is required and none has an Order, so
''' all are written in alphabetical order by name. The declaration order matches that order. A new
''' member lands wherever its name sorts, not at the end.
''' </summary>
<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="EnumDescriptorValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class EnumDescriptorValue
    Inherits BaseValue

    ''' <summary>
    ''' The lowercase property names are the element names on the wire, and each backing field
    ''' appends Field to that name. Capitalising a property renames its element and breaks the
    ''' exchange with the service.
    ''' </summary>
    Private actcommandtypeField As ACTCommandType

    ''' <summary>
    ''' The Serializable attribute lets formatters that work on fields store each backing field
    ''' under its own name. Renaming a field therefore breaks payloads stored that way, even though
    ''' the data contract element names stay the same.
    ''' </summary>
    Private actontimeusersettingField As ACTontimeUserSetting

    Private cardtypesField As CardTypes

    Private databasestateField As DatabaseState

    Private devicecommandsField As DeviceCommands

    Private devicetypeField As DeviceType

    Private doorcommandsField As DoorCommands

    Private enabledfieldField As EnabledField

    Private establishsessionresultField As EstablishSessionResult

    Private eventlocationField As EventLocation

    Private externalmodificationField As ExternalModification

    Private extracardtypeField As ExtraCardType

    Private iomodulecommandsField As IOModuleCommands

    Private lockfaultField As LockFault

    Private logeventcategoryField As LogEventCategory

    Private logeventtypeField As LogEventType

    Private memoryfailureField As MemoryFailure

    Private replycodeField As ReplyCode

    Private signalqualityField As SignalQuality

    Private usertrackingreporttypeField As UserTrackingReportType

    ''' <summary>
    ''' An enumeration value is written by its member name. A value that matches no member of its
    ''' enumeration cannot be serialized. A freshly created descriptor holds 0 in every field, so it
    ''' serializes only where 0 is a named member.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property actcommandtype As ACTCommandType
        Get
            ' Returns the stored value as is, without checking it. A number cast into the field
            ' that matches no member comes back unchanged and only fails once the object is
            ' serialized.
            Return Me.actcommandtypeField
        End Get
        Set
            ' Equals on an enumeration compares both type and number. Reassigning the current
            ' value therefore raises no event.
            If (Me.actcommandtypeField.Equals(value) <> true) Then
                ' The field is assigned before the event is raised. A listener that reads the
                ' property inside its handler therefore sees the new value; in the reverse order
                ' it would read the old one.
                Me.actcommandtypeField = value
                ' The string must match the property name exactly, lowercase included. Listeners
                ' that filter by name compare it with the property name.
                Me.RaisePropertyChanged("actcommandtype")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sorts second because names are compared character by character: actc and acto share three
    ''' letters, and c comes before o.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property actontimeusersetting As ACTontimeUserSetting
        Get
            Return Me.actontimeusersettingField
        End Get
        Set
            If (Me.actontimeusersettingField.Equals(value) <> true) Then
                Me.actontimeusersettingField = value
                Me.RaisePropertyChanged("actontimeusersetting")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The serializer assigns through this setter too. Reading a payload therefore raises the event
    ''' for each member whose incoming value differs from the zeroed field. A payload with no
    ''' cardtypes element throws instead of leaving the field at 0.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property cardtypes As CardTypes
        Get
            Return Me.cardtypesField
        End Get
        Set
            If (Me.cardtypesField.Equals(value) <> true) Then
                Me.cardtypesField = value
                Me.RaisePropertyChanged("cardtypes")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property databasestate As DatabaseState
        Get
            Return Me.databasestateField
        End Get
        Set
            If (Me.databasestateField.Equals(value) <> true) Then
                Me.databasestateField = value
                Me.RaisePropertyChanged("databasestate")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property devicecommands As DeviceCommands
        Get
            Return Me.devicecommandsField
        End Get
        Set
            If (Me.devicecommandsField.Equals(value) <> true) Then
                Me.devicecommandsField = value
                Me.RaisePropertyChanged("devicecommands")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows devicecommands because the names differ first at their seventh letter, and c comes
    ''' before t.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property devicetype As DeviceType
        Get
            Return Me.devicetypeField
        End Get
        Set
            If (Me.devicetypeField.Equals(value) <> true) Then
                Me.devicetypeField = value
                Me.RaisePropertyChanged("devicetype")
            End If
        End Set
    End Property

    ''' <summary>
    ''' doorcommands comes after both device members because do sorts after de. A new member
    ''' beginning with di would land between devicetype and doorcommands.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property doorcommands As DoorCommands
        Get
            Return Me.doorcommandsField
        End Get
        Set
            If (Me.doorcommandsField.Equals(value) <> true) Then
                Me.doorcommandsField = value
                Me.RaisePropertyChanged("doorcommands")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property name itself ends in field, so its backing field carries the suffix twice. Only
    ''' the property name reaches the wire.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property enabledfield As EnabledField
        Get
            Return Me.enabledfieldField
        End Get
        Set
            If (Me.enabledfieldField.Equals(value) <> true) Then
                Me.enabledfieldField = value
                Me.RaisePropertyChanged("enabledfield")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows enabledfield because the second letters n and s decide the order. The suffix field
    ''' on enabledfield plays no part in sorting.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property establishsessionresult As EstablishSessionResult
        Get
            Return Me.establishsessionresultField
        End Get
        Set
            If (Me.establishsessionresultField.Equals(value) <> true) Then
                Me.establishsessionresultField = value
                Me.RaisePropertyChanged("establishsessionresult")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sorts after establishsessionresult because v comes after s in the second letter. It sorts
    ''' before externalmodification because v comes before x.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property eventlocation As EventLocation
        Get
            Return Me.eventlocationField
        End Get
        Set
            If (Me.eventlocationField.Equals(value) <> true) Then
                Me.eventlocationField = value
                Me.RaisePropertyChanged("eventlocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Precedes extracardtype because the two names first differ at their fourth letter, where e
    ''' comes before r.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property externalmodification As ExternalModification
        Get
            Return Me.externalmodificationField
        End Get
        Set
            If (Me.externalmodificationField.Equals(value) <> true) Then
                Me.externalmodificationField = value
                Me.RaisePropertyChanged("externalmodification")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property extracardtype As ExtraCardType
        Get
            Return Me.extracardtypeField
        End Get
        Set
            If (Me.extracardtypeField.Equals(value) <> true) Then
                Me.extracardtypeField = value
                Me.RaisePropertyChanged("extracardtype")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only member beginning with i. It sits between extracardtype and lockfault, and a new
    ''' name starting with f, g or h would be written before it.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property iomodulecommands As IOModuleCommands
        Get
            Return Me.iomodulecommandsField
        End Get
        Set
            If (Me.iomodulecommandsField.Equals(value) <> true) Then
                Me.iomodulecommandsField = value
                Me.RaisePropertyChanged("iomodulecommands")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property lockfault As LockFault
        Get
            Return Me.lockfaultField
        End Get
        Set
            If (Me.lockfaultField.Equals(value) <> true) Then
                Me.lockfaultField = value
                Me.RaisePropertyChanged("lockfault")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Precedes logeventtype because the two names share logevent and then c comes before t.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property logeventcategory As LogEventCategory
        Get
            Return Me.logeventcategoryField
        End Get
        Set
            If (Me.logeventcategoryField.Equals(value) <> true) Then
                Me.logeventcategoryField = value
                Me.RaisePropertyChanged("logeventcategory")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property logeventtype As LogEventType
        Get
            Return Me.logeventtypeField
        End Get
        Set
            If (Me.logeventtypeField.Equals(value) <> true) Then
                Me.logeventtypeField = value
                Me.RaisePropertyChanged("logeventtype")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new member whose name starts with n, o, p or q would be written between memoryfailure and
    ''' replycode, and would shift the position of every later element.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property memoryfailure As MemoryFailure
        Get
            Return Me.memoryfailureField
        End Get
        Set
            If (Me.memoryfailureField.Equals(value) <> true) Then
                Me.memoryfailureField = value
                Me.RaisePropertyChanged("memoryfailure")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This member and the ones before it are read in the order shown. A payload that lists
    ''' replycode ahead of memoryfailure does not match this order, so the deserializer does not
    ''' accept it as written.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property replycode As ReplyCode
        Get
            Return Me.replycodeField
        End Get
        Set
            If (Me.replycodeField.Equals(value) <> true) Then
                Me.replycodeField = value
                Me.RaisePropertyChanged("replycode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Falls between replycode and usertrackingreporttype on its first letter alone.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property signalquality As SignalQuality
        Get
            Return Me.signalqualityField
        End Get
        Set
            If (Me.signalqualityField.Equals(value) <> true) Then
                Me.signalqualityField = value
                Me.RaisePropertyChanged("signalquality")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The last element written, because u sorts after every other first letter used here. Only a
    ''' new name that sorts after usertrackingreporttype would be appended after it; any other new
    ''' name shifts this element further down.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property usertrackingreporttype As UserTrackingReportType
        Get
            Return Me.usertrackingreporttypeField
        End Get
        Set
            If (Me.usertrackingreporttypeField.Equals(value) <> true) Then
                Me.usertrackingreporttypeField = value
                Me.RaisePropertyChanged("usertrackingreporttype")
            End If
        End Set
    End Property
End Class
