' Data-contract classes for channel, time-zone, schedule, workstation and asset records that
' DataContractSerializer reads from and writes to a remote service. Each class takes its contract
' name and namespace from its DataContract attribute. Every class follows one pattern: private
' backing fields, public properties whose setters store a value and raise PropertyChanged only
' when it differs from the stored one, and an ExtensionData slot that keeps unknown XML members so
' they survive a read-then-write round trip. The classes link only by data: a PwChannel holds a
' PwSite reference, a PwTimeZone holds an array of PwSchedule, and each PwSchedule repeats a
' TimeZoneID string. No Shared fields exist, so instances share no state.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwChannel", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class PwChannel
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML elements the serializer found on input but could not map to a data member, and
        ''' hands them back on output so extra data from a newer contract is not dropped.
        ''' NonSerialized keeps it out of binary formatter streams, where only the data fields
        ''' travel.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a binary formatter stream that lacks this field still deserialize,
        ''' leaving the field at its default (Nothing here). The XML contract is governed by the
        ''' DataMember attributes on the properties instead.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChannelIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' Defaults to 0 when never set or absent from the input. Because the Address member uses
        ''' EmitDefaultValue:=false, a 0 here looks the same on the wire as a missing element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AddressField As Integer
        
        ''' <summary>
        ''' Starts as the enum's underlying 0, which is not a named pwChannelType member. It stays
        ''' serializable only because the ChannelType member skips default values on output.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChannelTypeField As PwChannel.pwChannelType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InstalledField As Boolean
        
        ''' <summary>
        ''' Holds the PwSite instance it is given. Later changes made through that instance show
        ''' here without any PropertyChanged from this object.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SiteField As PwSite
        
        ''' <summary>
        ''' Browsable(false) hides this serializer slot from property grids. Unlike every other
        ''' property in these classes, its setter raises no PropertyChanged.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No Order is set, so ChannelID and Description are written before all ordered members,
        ''' alphabetically between themselves. The full element order is ChannelID, Description,
        ''' Address, ChannelType, Installed, Site. On reading, an element that arrives out of this
        ''' order is not bound to its property.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ChannelID() As String
            Get
                Return Me.ChannelIDField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a new String with
                ' the same text as the stored one still counts as a change and raises
                ' PropertyChanged, while assigning the same instance does nothing.
                If (Object.ReferenceEquals(Me.ChannelIDField, value) <> true) Then
                    Me.ChannelIDField = value
                    Me.RaisePropertyChanged("ChannelID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue:=false, an Address of 0 is left out of the output entirely:
        ''' Address = 0 writes no element, while Address = 5 writes one. Order numbering starts at
        ''' 2; gaps are allowed because only the relative order of the numbers matters.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public Property Address() As Integer
            Get
                Return Me.AddressField
            End Get
            Set
                ' Value types go through Equals, so setting 5 over a stored 5 raises no event;
                ' only a real change of value is reported.
                If (Me.AddressField.Equals(value) <> true) Then
                    Me.AddressField = value
                    Me.RaisePropertyChanged("Address")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' An unset ChannelType (0) is omitted. A value that is neither 0 nor a declared member,
        ''' such as 3, makes serialization throw, because only values marked with EnumMember belong
        ''' to the contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property ChannelType() As PwChannel.pwChannelType
            Get
                Return Me.ChannelTypeField
            End Get
            Set
                If (Me.ChannelTypeField.Equals(value) <> true) Then
                    Me.ChannelTypeField = value
                    Me.RaisePropertyChanged("ChannelType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Installed has no EmitDefaultValue setting, so it is always written, including when
        ''' False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property Installed() As Boolean
            Get
                Return Me.InstalledField
            End Get
            Set
                If (Me.InstalledField.Equals(value) <> true) Then
                    Me.InstalledField = value
                    Me.RaisePropertyChanged("Installed")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A Nothing Site is omitted from the output; a non-null Site is serialized in full as a
        ''' nested element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property Site() As PwSite
            Get
                Return Me.SiteField
            End Get
            Set
                ' Because the comparison is by reference, replacing the site with another instance
                ' that holds identical data still raises PropertyChanged.
                If (Object.ReferenceEquals(Me.SiteField, value) <> true) Then
                    Me.SiteField = value
                    Me.RaisePropertyChanged("Site")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers live in the hidden PropertyChangedEvent field that RaisePropertyChanged reads,
        ''' and they receive the changed property's name as a string.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so a partial part or derived class can report its own changes through the
        ''' same event. Every setter calls it after storing the new value, so handlers already see
        ''' the updated value when they run.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The handler field is copied to a local before the null test. A handler removed on
            ' another thread between the test and the call therefore cannot leave a null delegate
            ' to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
        
        ''' <summary>
        ''' Nested inside PwChannel, so its contract name is PwChannel.pwChannelType. Members travel
        ''' by name, not by number, so renaming a member changes the wire format even though its
        ''' integer stays the same.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwChannel.pwChannelType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
        Public Enum pwChannelType
            
            ''' <summary>
            ''' The values are not contiguous. Integers between members, such as 3 or 6, are not
            ''' defined in the contract and cannot be sent.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Cardkey_D600AP = 1
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Cardkey_D620 = 2
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PW2000 = 4
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PW5000_PW6000 = 5
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Burle_CCTV_Switcher = 7
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Pelco_CCTV_Switcher = 8
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Vicon_CCTV_Switcher = 9
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Video_Blox_CCTV_Switcher = 12
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            SeaTac_Cardkey_D600AP = 13
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Stentofon = 14
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Log_Printer = 19
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PW5000_Miniplex = 20
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            WSE_Seep = 21
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            WSE_Chip = 22
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Generic = 23
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Vast = 24
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            American_Dynamics_CCTV_Switcher = 25
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Rapid_Eye = 27
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Integral = 28
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Honeywell_DVM = 30
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Fusion_DVR = 31
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Ultrack_CCTV_Switcher = 32
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Loronix = 33
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Pelco_DVR = 35
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Watchtower = 36
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Matrix = 37
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            ContactID = 38
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Vista = 39
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Vicon_DVR = 40
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            V5_Server = 41
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Video = 42
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            SmartPlus_Mobile = 44
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Galaxy = 45
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Commend = 46
            
            ''' <summary>
            ''' This is the highest defined value. A member name the remote side adds later has no
            ''' match here, and reading it fails rather than mapping to a fallback.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            HSDK = 47
        End Enum
    End Class
    
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwTimeZone", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class PwTimeZone
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' Held as a plain array, and the setter stores the caller's array itself. Changing its
        ''' elements in place raises no PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SchedulesField() As PwSchedule
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' TimeZoneID has no Order, so it is written first, followed by Description (Order 1) and
        ''' then Schedules (Order 2).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeZoneID() As String
            Get
                Return Me.TimeZoneIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZoneIDField, value) <> true) Then
                    Me.TimeZoneIDField = value
                    Me.RaisePropertyChanged("TimeZoneID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Description has no EmitDefaultValue setting, so a Nothing description is still written,
        ''' as a nil-marked element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A Nothing array is omitted, but an empty array is not a default value and is written as
        ''' an empty element. Receivers can therefore tell "none sent" apart from "zero schedules".
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public Property Schedules() As PwSchedule()
            Get
                Return Me.SchedulesField
            End Get
            Set
                ' Only replacing the array with a different instance raises PropertyChanged;
                ' passing back the same array after editing it does not.
                If (Object.ReferenceEquals(Me.SchedulesField, value) <> true) Then
                    Me.SchedulesField = value
                    Me.RaisePropertyChanged("Schedules")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Each class keeps its own copy of this handler-snapshot routine, because the classes
        ''' share no base type beyond Object.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwWorkstation", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class PwWorkstation
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WorkstationIDField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Neither member has an Order, so they are written alphabetically: Description before
        ''' WorkstationID, whatever their declaration order.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WorkstationID() As String
            Get
                Return Me.WorkstationIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WorkstationIDField, value) <> true) Then
                    Me.WorkstationIDField = value
                    Me.RaisePropertyChanged("WorkstationID")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwSchedule", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class PwSchedule
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Carries a time-zone ID as a string. Nothing in these classes checks it against any
        ''' PwTimeZone.TimeZoneID, including the PwTimeZone whose Schedules array holds this object.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneIDField As String
        
        ''' <summary>
        ''' TimeSpan values are written by DataContractSerializer as xs:duration text; for example,
        ''' 8 hours 30 minutes travels as PT8H30M.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StartTimeField As System.TimeSpan
        
        ''' <summary>
        ''' The setters accept any TimeSpan, negative or longer than a day included. No check
        ''' relates StopTime to StartTime.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StopTimeField As System.TimeSpan
        
        ''' <summary>
        ''' InUse, the seven weekday flags and the three holiday flags all default to False. None
        ''' has an EmitDefaultValue setting, so all are always written.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InUseField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MondayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TuesdayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WednesdayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ThursdayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FridayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SaturdayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SundayField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Holiday1Field As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Holiday2Field As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Holiday3Field As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Element order is TimeZoneID, then Orders 1 to 13: StartTime, StopTime, InUse, Monday
        ''' through Sunday, then Holiday1 to Holiday3. A reader receiving these in another order
        ''' will not bind the misplaced ones.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeZoneID() As String
            Get
                Return Me.TimeZoneIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZoneIDField, value) <> true) Then
                    Me.TimeZoneIDField = value
                    Me.RaisePropertyChanged("TimeZoneID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property StartTime() As System.TimeSpan
            Get
                Return Me.StartTimeField
            End Get
            Set
                ' TimeSpan.Equals compares tick counts, so assigning 90 minutes over a stored 1
                ' hour 30 minutes is no change and raises nothing.
                If (Me.StartTimeField.Equals(value) <> true) Then
                    Me.StartTimeField = value
                    Me.RaisePropertyChanged("StartTime")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property StopTime() As System.TimeSpan
            Get
                Return Me.StopTimeField
            End Get
            Set
                If (Me.StopTimeField.Equals(value) <> true) Then
                    Me.StopTimeField = value
                    Me.RaisePropertyChanged("StopTime")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property InUse() As Boolean
            Get
                Return Me.InUseField
            End Get
            Set
                If (Me.InUseField.Equals(value) <> true) Then
                    Me.InUseField = value
                    Me.RaisePropertyChanged("InUse")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each day flag is independent: Monday = True and Friday = True, with the rest False,
        ''' marks just those two days. Nothing requires at least one flag to be set.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property Monday() As Boolean
            Get
                Return Me.MondayField
            End Get
            Set
                If (Me.MondayField.Equals(value) <> true) Then
                    Me.MondayField = value
                    Me.RaisePropertyChanged("Monday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Public Property Tuesday() As Boolean
            Get
                Return Me.TuesdayField
            End Get
            Set
                If (Me.TuesdayField.Equals(value) <> true) Then
                    Me.TuesdayField = value
                    Me.RaisePropertyChanged("Tuesday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Public Property Wednesday() As Boolean
            Get
                Return Me.WednesdayField
            End Get
            Set
                If (Me.WednesdayField.Equals(value) <> true) Then
                    Me.WednesdayField = value
                    Me.RaisePropertyChanged("Wednesday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property Thursday() As Boolean
            Get
                Return Me.ThursdayField
            End Get
            Set
                If (Me.ThursdayField.Equals(value) <> true) Then
                    Me.ThursdayField = value
                    Me.RaisePropertyChanged("Thursday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Public Property Friday() As Boolean
            Get
                Return Me.FridayField
            End Get
            Set
                If (Me.FridayField.Equals(value) <> true) Then
                    Me.FridayField = value
                    Me.RaisePropertyChanged("Friday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property Saturday() As Boolean
            Get
                Return Me.SaturdayField
            End Get
            Set
                If (Me.SaturdayField.Equals(value) <> true) Then
                    Me.SaturdayField = value
                    Me.RaisePropertyChanged("Saturday")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Public Property Sunday() As Boolean
            Get
                Return Me.SundayField
            End Get
            Set
                If (Me.SundayField.Equals(value) <> true) Then
                    Me.SundayField = value
                    Me.RaisePropertyChanged("Sunday")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The holiday flags are kept apart from the weekday flags and nothing here combines them.
        ''' How a day that is both a weekday and a holiday is treated is left to whatever reads
        ''' these values.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Public Property Holiday1() As Boolean
            Get
                Return Me.Holiday1Field
            End Get
            Set
                If (Me.Holiday1Field.Equals(value) <> true) Then
                    Me.Holiday1Field = value
                    Me.RaisePropertyChanged("Holiday1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Public Property Holiday2() As Boolean
            Get
                Return Me.Holiday2Field
            End Get
            Set
                If (Me.Holiday2Field.Equals(value) <> true) Then
                    Me.Holiday2Field = value
                    Me.RaisePropertyChanged("Holiday2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Public Property Holiday3() As Boolean
            Get
                Return Me.Holiday3Field
            End Get
            Set
                If (Me.Holiday3Field.Equals(value) <> true) Then
                    Me.Holiday3Field = value
                    Me.RaisePropertyChanged("Holiday3")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called only from this class's setters, each passing the literal name of its own
        ''' property.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwAsset", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Partial Public Class PwAsset
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' AssetID and Description both lack an Order, so they serialize alphabetically, AssetID
        ''' first.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AssetID() As String
            Get
                Return Me.AssetIDField
            End Get
            Set
                ' Reference comparison again: an equal but distinct ID string still raises
                ' PropertyChanged.
                If (Object.ReferenceEquals(Me.AssetIDField, value) <> true) Then
                    Me.AssetIDField = value
                    Me.RaisePropertyChanged("AssetID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' A property added later must pass its own exact name here so that views bound to it
        ''' refresh the right member.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
