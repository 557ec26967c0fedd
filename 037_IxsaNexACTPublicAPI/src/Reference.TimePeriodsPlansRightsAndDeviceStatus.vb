' Defines four serializable value types that carry schedule, door-plan, extra-rights and
' device-status data through the data contract serializer, each under a fixed contract name and
' namespace. Every public property wraps a private backing field. Its setter compares the incoming
' value with the stored one and, only when they differ, stores it and then calls
' RaisePropertyChanged with the property's name. Each type also keeps an ExtensionDataObject, so
' elements it does not declare survive a deserialize-then-serialize round trip. No setter checks
' ranges, so any value a caller supplies is stored exactly as given.
Option Strict On
Option Explicit On



''' <summary>
''' The Name and Namespace given to DataContractAttribute, not the VB type name, set the XML
''' identity. Renaming the structure therefore leaves the wire format unchanged, while editing
''' either argument breaks compatibility with existing peers. As a Structure, TimePeriod is copied
''' on assignment and when passed ByVal. Setting a property on a copy changes only that copy, yet
''' still notifies handlers attached before the copy was made, because the event's delegate field is
''' copied too.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="TimePeriod", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 Serializable()>  _
Public Structure TimePeriod
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' The data contract serializer fills this with any elements the contract does not declare.
    ''' NonSerialized keeps it out of field-based formatters that honour the Serializable attribute,
    ''' so on that path such unknown data is dropped.
    ''' </summary>
    <NonSerialized()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' The four hour and minute fields are plain integers with no checked range. A value such as 25
    ''' or -1 is stored and sent unchanged, so any validation must happen before the setter is
    ''' called.
    ''' </summary>
    Private FromHourField As Integer
    
    Private FromMinuteField As Integer
    
    ''' <summary>
    ''' Nothing relates the To values to the From values. A period from 22:00 to 06:00 is stored as
    ''' given, and the code gives no meaning to a range that wraps past midnight.
    ''' </summary>
    Private ToHourField As Integer
    
    Private ToMinuteField As Integer
    
    ''' <summary>
    ''' The seven weekday flags and nine holiday flags all default to False, so a new TimePeriod
    ''' selects no day at all until flags are set.
    ''' </summary>
    Private mondayField As Boolean
    
    Private tuesdayField As Boolean
    
    Private wednesdayField As Boolean
    
    Private thursdayField As Boolean
    
    Private fridayField As Boolean
    
    Private saturdayField As Boolean
    
    Private sundayField As Boolean
    
    ''' <summary>
    ''' holiday1 to holiday9 are independent flags, and the code gives their numbers no further
    ''' meaning.
    ''' </summary>
    Private holiday1Field As Boolean
    
    Private holiday2Field As Boolean
    
    Private holiday3Field As Boolean
    
    Private holiday4Field As Boolean
    
    Private holiday5Field As Boolean
    
    Private holiday6Field As Boolean
    
    Private holiday7Field As Boolean
    
    Private holiday8Field As Boolean
    
    Private holiday9Field As Boolean
    
    ''' <summary>
    ''' Exposes the extension store that IExtensibleDataObject requires. Unlike the data members,
    ''' replacing it raises no PropertyChanged.
    ''' </summary>
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    ''' <summary>
    ''' IsRequired:=true makes deserialization throw when the FromHour element is absent, even
    ''' though its default value would be 0. With no Order given, this member falls in the unordered
    ''' group, which the serializer writes before every member that has an Order.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property FromHour() As Integer
        Get
            Return Me.FromHourField
        End Get
        Set
            ' Integer.Equals compares values, so assigning the stored value again, for example 8
            ' over 8, skips both the store and the notification. Only a real change, such as 8 to
            ' 9, reaches RaisePropertyChanged. A fresh structure holds 0, so setting 0 on it
            ' raises nothing.
            If (Me.FromHourField.Equals(value) <> true) Then
                Me.FromHourField = value
                Me.RaisePropertyChanged("FromHour")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property FromMinute() As Integer
        Get
            Return Me.FromMinuteField
        End Get
        Set
            If (Me.FromMinuteField.Equals(value) <> true) Then
                Me.FromMinuteField = value
                Me.RaisePropertyChanged("FromMinute")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ToHour() As Integer
        Get
            Return Me.ToHourField
        End Get
        Set
            If (Me.ToHourField.Equals(value) <> true) Then
                Me.ToHourField = value
                Me.RaisePropertyChanged("ToHour")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ToMinute() As Integer
        Get
            Return Me.ToMinuteField
        End Get
        Set
            If (Me.ToMinuteField.Equals(value) <> true) Then
                Me.ToMinuteField = value
                Me.RaisePropertyChanged("ToMinute")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The data member name defaults to the property name, so the lower-case spelling monday is the
    ''' element name on the wire and must not be recased. This member has no Order, and neither do
    ''' FromHour, FromMinute, ToHour, ToMinute, tuesday and wednesday. These seven are written
    ''' first, sorted by ordinal name comparison, which puts the capitalised time members ahead of
    ''' the lower-case day members.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property monday() As Boolean
        Get
            Return Me.mondayField
        End Get
        Set
            If (Me.mondayField.Equals(value) <> true) Then
                Me.mondayField = value
                Me.RaisePropertyChanged("monday")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property tuesday() As Boolean
        Get
            Return Me.tuesdayField
        End Get
        Set
            If (Me.tuesdayField.Equals(value) <> true) Then
                Me.tuesdayField = value
                Me.RaisePropertyChanged("tuesday")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property wednesday() As Boolean
        Get
            Return Me.wednesdayField
        End Get
        Set
            If (Me.wednesdayField.Equals(value) <> true) Then
                Me.wednesdayField = value
                Me.RaisePropertyChanged("wednesday")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Order:=7 places thursday after every unordered member, and the explicit orders then rise by
    ''' one up to holiday9 at 19. The serializer reads members in this sequence, so an element
    ''' arriving out of place is treated as missing. Because every member here is required, that
    ''' makes deserialization throw.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property thursday() As Boolean
        Get
            Return Me.thursdayField
        End Get
        Set
            If (Me.thursdayField.Equals(value) <> true) Then
                Me.thursdayField = value
                Me.RaisePropertyChanged("thursday")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property friday() As Boolean
        Get
            Return Me.fridayField
        End Get
        Set
            If (Me.fridayField.Equals(value) <> true) Then
                Me.fridayField = value
                Me.RaisePropertyChanged("friday")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property saturday() As Boolean
        Get
            Return Me.saturdayField
        End Get
        Set
            If (Me.saturdayField.Equals(value) <> true) Then
                Me.saturdayField = value
                Me.RaisePropertyChanged("saturday")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
    Public Property sunday() As Boolean
        Get
            Return Me.sundayField
        End Get
        Set
            If (Me.sundayField.Equals(value) <> true) Then
                Me.sundayField = value
                Me.RaisePropertyChanged("sunday")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Follows the same pattern as the weekday flags: Boolean.Equals suppresses the notification
    ''' when True is assigned over True.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property holiday1() As Boolean
        Get
            Return Me.holiday1Field
        End Get
        Set
            If (Me.holiday1Field.Equals(value) <> true) Then
                Me.holiday1Field = value
                Me.RaisePropertyChanged("holiday1")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
    Public Property holiday2() As Boolean
        Get
            Return Me.holiday2Field
        End Get
        Set
            If (Me.holiday2Field.Equals(value) <> true) Then
                Me.holiday2Field = value
                Me.RaisePropertyChanged("holiday2")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=13)>  _
    Public Property holiday3() As Boolean
        Get
            Return Me.holiday3Field
        End Get
        Set
            If (Me.holiday3Field.Equals(value) <> true) Then
                Me.holiday3Field = value
                Me.RaisePropertyChanged("holiday3")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=14)>  _
    Public Property holiday4() As Boolean
        Get
            Return Me.holiday4Field
        End Get
        Set
            If (Me.holiday4Field.Equals(value) <> true) Then
                Me.holiday4Field = value
                Me.RaisePropertyChanged("holiday4")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=15)>  _
    Public Property holiday5() As Boolean
        Get
            Return Me.holiday5Field
        End Get
        Set
            If (Me.holiday5Field.Equals(value) <> true) Then
                Me.holiday5Field = value
                Me.RaisePropertyChanged("holiday5")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=16)>  _
    Public Property holiday6() As Boolean
        Get
            Return Me.holiday6Field
        End Get
        Set
            If (Me.holiday6Field.Equals(value) <> true) Then
                Me.holiday6Field = value
                Me.RaisePropertyChanged("holiday6")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=17)>  _
    Public Property holiday7() As Boolean
        Get
            Return Me.holiday7Field
        End Get
        Set
            If (Me.holiday7Field.Equals(value) <> true) Then
                Me.holiday7Field = value
                Me.RaisePropertyChanged("holiday7")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=18)>  _
    Public Property holiday8() As Boolean
        Get
            Return Me.holiday8Field
        End Get
        Set
            If (Me.holiday8Field.Equals(value) <> true) Then
                Me.holiday8Field = value
                Me.RaisePropertyChanged("holiday8")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=19)>  _
    Public Property holiday9() As Boolean
        Get
            Return Me.holiday9Field
        End Get
        Set
            If (Me.holiday9Field.Equals(value) <> true) Then
                Me.holiday9Field = value
                Me.RaisePropertyChanged("holiday9")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Handlers are held in the structure's own delegate field, which is copied along with every
    ''' other field whenever the structure is copied.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' This method is public, so a caller can raise a notification for any name, including one that
    ''' matches no property. Me is boxed when passed as the sender, so a handler receives a separate
    ''' copy taken at the moment of raising, and changes made through that sender never reach the
    ''' original. In VB, RaiseEvent with no subscribers does nothing, so no null check is needed.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure

''' <summary>
''' DoorPlan pairs a single byte-sized Timezone with an array of door numbers. It uses its own
''' contract name in the same namespace as TimePeriod.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="DoorPlan", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 Serializable()>  _
Public Structure DoorPlan
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <NonSerialized()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Byte limits Timezone to 0 through 255. Under Option Strict On a caller holding an Integer
    ''' must convert explicitly, and CByte(300) throws OverflowException before the setter is ever
    ''' reached.
    ''' </summary>
    Private TimezoneField As Byte
    
    ''' <summary>
    ''' The array is held by reference, and a new DoorPlan holds Nothing until one is assigned. The
    ''' getter returns the stored array itself, so a caller who changes an element alters this
    ''' DoorPlan's data without any notification.
    ''' </summary>
    Private doorsField As Integer()
    
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Timezone() As Byte
        Get
            Return Me.TimezoneField
        End Get
        Set
            If (Me.TimezoneField.Equals(value) <> true) Then
                Me.TimezoneField = value
                Me.RaisePropertyChanged("Timezone")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property doors() As Integer()
        Get
            Return Me.doorsField
        End Get
        Set
            ' The setter tests reference identity rather than contents. Assigning a new array with
            ' the same numbers, such as {1, 2} over another {1, 2}, still stores it and raises
            ' doors. Reassigning the same array after editing it in place raises nothing, and
            ' Nothing over Nothing is skipped.
            If (Object.ReferenceEquals(Me.doorsField, value) <> true) Then
                Me.doorsField = value
                Me.RaisePropertyChanged("doors")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure

''' <summary>
''' ExtraRights ties a door group to a timezone and to a validity window given by two dates. The
''' code here does not check that ValidityFrom comes before ValidityTo.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="ExtraRights", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 Serializable()>  _
Public Structure ExtraRights
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <NonSerialized()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' DoorGroup is required on the wire, but any Integer is accepted, including the default 0.
    ''' </summary>
    Private DoorGroupField As Integer
    
    ''' <summary>
    ''' Unlike DoorPlan.Timezone, this is an Integer, so values above 255 are accepted here. Code
    ''' that copies between the two types must convert explicitly.
    ''' </summary>
    Private TimezoneField As Integer
    
    ''' <summary>
    ''' A default ExtraRights holds Date.MinValue in both validity fields, and that is what the
    ''' serializer sends if they are never set.
    ''' </summary>
    Private ValidityFromField As Date
    
    Private ValidityToField As Date
    
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DoorGroup() As Integer
        Get
            Return Me.DoorGroupField
        End Get
        Set
            If (Me.DoorGroupField.Equals(value) <> true) Then
                Me.DoorGroupField = value
                Me.RaisePropertyChanged("DoorGroup")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Timezone() As Integer
        Get
            Return Me.TimezoneField
        End Get
        Set
            If (Me.TimezoneField.Equals(value) <> true) Then
                Me.TimezoneField = value
                Me.RaisePropertyChanged("Timezone")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ValidityFrom() As Date
        Get
            Return Me.ValidityFromField
        End Get
        Set
            ' DateTime.Equals compares only ticks and ignores Kind. Assigning a value with the
            ' same tick count but a different Kind, for example Utc over Local, therefore neither
            ' stores the new Kind nor raises ValidityFrom. The earlier Kind stays, and it decides
            ' how the serializer writes the time zone part.
            If (Me.ValidityFromField.Equals(value) <> true) Then
                Me.ValidityFromField = value
                Me.RaisePropertyChanged("ValidityFrom")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ValidityTo() As Date
        Get
            Return Me.ValidityToField
        End Get
        Set
            If (Me.ValidityToField.Equals(value) <> true) Then
                Me.ValidityToField = value
                Me.RaisePropertyChanged("ValidityTo")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Every ExtraRights setter calls this only after assigning its field, so a handler that
        ' reads the boxed sender already sees the new value.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure

''' <summary>
''' DeviceStatus is a snapshot of a device's condition flags together with the time the snapshot was
''' taken.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="DeviceStatus", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 Serializable()>  _
Public Structure DeviceStatus
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <NonSerialized()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Like the other dates, this field is compared by ticks only in its setter, so a value that
    ''' differs only in Kind does not replace the stored one.
    ''' </summary>
    Private TimeStatusTakenField As Date
    
    Private TamperOpenField As Boolean
    
    Private MainsFaultField As Boolean
    
    Private AuxInputActiveField As Boolean
    
    Private AuxOutputActiveField As Boolean
    
    Private AuxOutput2ActiveField As Boolean
    
    Private AuxOutput3ActiveField As Boolean
    
    Private LogInfoField As Boolean
    
    Private VoltageProblemField As Boolean
    
    Private InCoughModeField As Boolean
    
    Private DeviceProblemField As Boolean
    
    Private StatusUnknownField As Boolean
    
    Private DeviceOfflineField As Boolean
    
    ''' <summary>
    ''' OptionalField lets field-based formatters read older serialized data that lacks these four
    ''' fields, leaving them False instead of failing. It has no effect on the data contract
    ''' serializer, whose handling of these members is set on the properties.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DeviceNeedsDownloadField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ActLockControllerInputField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ActLockControllerOutputField As Boolean
    
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ActLockFireInputField As Boolean
    
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            Me.extensionDataField = value
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property TimeStatusTaken() As Date
        Get
            Return Me.TimeStatusTakenField
        End Get
        Set
            If (Me.TimeStatusTakenField.Equals(value) <> true) Then
                Me.TimeStatusTakenField = value
                Me.RaisePropertyChanged("TimeStatusTaken")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Order starts at 1 here, while TimeStatusTaken has no Order and so is written first. The
    ''' remaining members follow in numeric order up to 16, and a reader that meets one out of this
    ''' sequence treats it as absent.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Public Property TamperOpen() As Boolean
        Get
            Return Me.TamperOpenField
        End Get
        Set
            If (Me.TamperOpenField.Equals(value) <> true) Then
                Me.TamperOpenField = value
                Me.RaisePropertyChanged("TamperOpen")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Public Property MainsFault() As Boolean
        Get
            Return Me.MainsFaultField
        End Get
        Set
            If (Me.MainsFaultField.Equals(value) <> true) Then
                Me.MainsFaultField = value
                Me.RaisePropertyChanged("MainsFault")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property AuxInputActive() As Boolean
        Get
            Return Me.AuxInputActiveField
        End Get
        Set
            If (Me.AuxInputActiveField.Equals(value) <> true) Then
                Me.AuxInputActiveField = value
                Me.RaisePropertyChanged("AuxInputActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property AuxOutputActive() As Boolean
        Get
            Return Me.AuxOutputActiveField
        End Get
        Set
            If (Me.AuxOutputActiveField.Equals(value) <> true) Then
                Me.AuxOutputActiveField = value
                Me.RaisePropertyChanged("AuxOutputActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property AuxOutput2Active() As Boolean
        Get
            Return Me.AuxOutput2ActiveField
        End Get
        Set
            If (Me.AuxOutput2ActiveField.Equals(value) <> true) Then
                Me.AuxOutput2ActiveField = value
                Me.RaisePropertyChanged("AuxOutput2Active")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property AuxOutput3Active() As Boolean
        Get
            Return Me.AuxOutput3ActiveField
        End Get
        Set
            If (Me.AuxOutput3ActiveField.Equals(value) <> true) Then
                Me.AuxOutput3ActiveField = value
                Me.RaisePropertyChanged("AuxOutput3Active")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property LogInfo() As Boolean
        Get
            Return Me.LogInfoField
        End Get
        Set
            If (Me.LogInfoField.Equals(value) <> true) Then
                Me.LogInfoField = value
                Me.RaisePropertyChanged("LogInfo")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property VoltageProblem() As Boolean
        Get
            Return Me.VoltageProblemField
        End Get
        Set
            If (Me.VoltageProblemField.Equals(value) <> true) Then
                Me.VoltageProblemField = value
                Me.RaisePropertyChanged("VoltageProblem")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property InCoughMode() As Boolean
        Get
            Return Me.InCoughModeField
        End Get
        Set
            If (Me.InCoughModeField.Equals(value) <> true) Then
                Me.InCoughModeField = value
                Me.RaisePropertyChanged("InCoughMode")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
    Public Property DeviceProblem() As Boolean
        Get
            Return Me.DeviceProblemField
        End Get
        Set
            If (Me.DeviceProblemField.Equals(value) <> true) Then
                Me.DeviceProblemField = value
                Me.RaisePropertyChanged("DeviceProblem")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property StatusUnknown() As Boolean
        Get
            Return Me.StatusUnknownField
        End Get
        Set
            If (Me.StatusUnknownField.Equals(value) <> true) Then
                Me.StatusUnknownField = value
                Me.RaisePropertyChanged("StatusUnknown")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
    Public Property DeviceOffline() As Boolean
        Get
            Return Me.DeviceOfflineField
        End Get
        Set
            If (Me.DeviceOfflineField.Equals(value) <> true) Then
                Me.DeviceOfflineField = value
                Me.RaisePropertyChanged("DeviceOffline")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This member has no IsRequired, and neither do the three ActLock members that follow. A
    ''' message that omits any of them still deserializes, with the missing property left False, so
    ''' a message carrying only the first thirteen members can still be read.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
    Public Property DeviceNeedsDownload() As Boolean
        Get
            Return Me.DeviceNeedsDownloadField
        End Get
        Set
            If (Me.DeviceNeedsDownloadField.Equals(value) <> true) Then
                Me.DeviceNeedsDownloadField = value
                Me.RaisePropertyChanged("DeviceNeedsDownload")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
    Public Property ActLockControllerInput() As Boolean
        Get
            Return Me.ActLockControllerInputField
        End Get
        Set
            If (Me.ActLockControllerInputField.Equals(value) <> true) Then
                Me.ActLockControllerInputField = value
                Me.RaisePropertyChanged("ActLockControllerInput")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
    Public Property ActLockControllerOutput() As Boolean
        Get
            Return Me.ActLockControllerOutputField
        End Get
        Set
            If (Me.ActLockControllerOutputField.Equals(value) <> true) Then
                Me.ActLockControllerOutputField = value
                Me.RaisePropertyChanged("ActLockControllerOutput")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=16)>  _
    Public Property ActLockFireInput() As Boolean
        Get
            Return Me.ActLockFireInputField
        End Get
        Set
            If (Me.ActLockFireInputField.Equals(value) <> true) Then
                Me.ActLockFireInputField = value
                Me.RaisePropertyChanged("ActLockFireInput")
            End If
        End Set
    End Property
    
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' Each DeviceStatus setter calls this only after storing the new value, so handlers see the
    ''' updated state on the sender copy they receive.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure
