' Describes logical devices and their panels, templates, hardware classes, sites and hardware rows
' as data contracts that DataContractSerializer reads and writes, with each XML element named
' after its property. PwLogDev sits at the top of the graph: it holds a PwHwTemplate, a PwPanel, a
' PwHwClass, a PwSite and an array of PwLogDevHardware, while PwPanel points to its own PwSite and
' PwSite points to a PwWorkstation. Every class follows one pattern: a private backing field and a
' property whose setter stores a new value and raises PropertyChanged only when the value differs,
' by reference for strings, objects and arrays and by Equals for value types. Each class also has
' an ExtensionData slot that keeps undeclared XML elements, so they survive a read-modify-write
' round trip. No class validates its members or links them to one another, so callers build the
' graph themselves.
Option Strict On
Option Explicit On

Imports System

Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' Root record of the graph; DebuggerStepThrough makes the debugger step over its accessors.
    ''' Element order on the wire follows the Order values, and LogDevID has none, so it sorts ahead
    ''' of the numbered members: LogDevID, Description, AltDescription, Location, HWTemplate, Panel,
    ''' HWClass, Site, LogDevHardware. Members marked EmitDefaultValue false drop out when Nothing,
    ''' so a device with only LogDevID, Description and Location set is written as exactly those
    ''' three elements, in that order.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwLogDev", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwLogDev
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML elements that arrived but matched no declared member, and re-serializing the
        ''' object writes them back out. NonSerialized leaves it out of the formatter-based
        ''' serialization that the Serializable attribute enables, so only the data contract path
        ''' fills it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter-based deserialization accept a stream that lacks this
        ''' field, leaving it Nothing, and the same holds for every backing field below. The data
        ''' contract path does not use these fields directly; it goes through the DataMember
        ''' properties.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AltDescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LocationField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HWTemplateField As PwHwTemplate
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PanelField As PwPanel
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HWClassField As PwHwClass
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SiteField As PwSite
        
        ''' <summary>
        ''' The hardware rows are held as a plain array by reference. Changing an element in place
        ''' alters what is serialized without raising PropertyChanged, because only assigning a
        ''' different array raises the event.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevHardwareField() As PwLogDevHardware
        
        ''' <summary>
        ''' The event is raised synchronously on the thread that calls a setter, and never for
        ''' ExtensionData. RaiseEvent does nothing when no handler is attached, so setter calls made
        ''' during deserialization of a fresh instance notify no one.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Browsable false hides this property from property grids. The setter assigns
        ''' unconditionally and raises no change notification.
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
        ''' No Order is given, so this member sorts before every numbered one. EmitDefaultValue is
        ''' left at its default, so a Nothing value is still written, as an element flagged nil,
        ''' rather than left out.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevID() As String
            Get
                Return Me.LogDevIDField
            End Get
            Set
                ' The check compares references, not text. Replacing "A" with a separately built
                ' string that also holds "A" raises PropertyChanged, while assigning the very same
                ' instance, or Nothing over Nothing, does not. Every string setter in these
                ' classes behaves the same way.
                If (Object.ReferenceEquals(Me.LogDevIDField, value) <> true) Then
                    Me.LogDevIDField = value
                    Me.RaisePropertyChanged("LogDevID")
                End If
            End Set
        End Property
        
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
        ''' EmitDefaultValue false drops this element entirely when it is Nothing, so AltDescription
        ''' and Location, unlike Description, may be absent from the XML. On reading, an absent
        ''' element leaves the field Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public Property AltDescription() As String
            Get
                Return Me.AltDescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AltDescriptionField, value) <> true) Then
                    Me.AltDescriptionField = value
                    Me.RaisePropertyChanged("AltDescription")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property Location() As String
            Get
                Return Me.LocationField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LocationField, value) <> true) Then
                    Me.LocationField = value
                    Me.RaisePropertyChanged("Location")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Identity, not content, decides whether a change is announced, and the event fires on
        ''' this PwLogDev. Edits made inside the PwHwTemplate raise only that object's own
        ''' PropertyChanged, never this one.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=4)>  _
        Public Property HWTemplate() As PwHwTemplate
            Get
                Return Me.HWTemplateField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HWTemplateField, value) <> true) Then
                    Me.HWTemplateField = value
                    Me.RaisePropertyChanged("HWTemplate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The panel carries its own Site, separate from this device's Site. If both point at one
        ''' PwSite, the serializer's default settings write it twice and reading produces two
        ''' separate instances, so a later edit to one is not seen through the other.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property Panel() As PwPanel
            Get
                Return Me.PanelField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PanelField, value) <> true) Then
                    Me.PanelField = value
                    Me.RaisePropertyChanged("Panel")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This follows the same reference-change rule as HWTemplate, and a Nothing value is
        ''' omitted from the XML rather than written as nil.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property HWClass() As PwHwClass
            Get
                Return Me.HWClassField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HWClassField, value) <> true) Then
                    Me.HWClassField = value
                    Me.RaisePropertyChanged("HWClass")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=7)>  _
        Public Property Site() As PwSite
            Get
                Return Me.SiteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SiteField, value) <> true) Then
                    Me.SiteField = value
                    Me.RaisePropertyChanged("Site")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=8)>  _
        Public Property LogDevHardware() As PwLogDevHardware()
            Get
                Return Me.LogDevHardwareField
            End Get
            Set
                ' An empty array and Nothing are different references, so switching between them
                ' raises the event. An empty array is still written, as an empty element, whereas
                ' Nothing is omitted.
                If (Object.ReferenceEquals(Me.LogDevHardwareField, value) <> true) Then
                    Me.LogDevHardwareField = value
                    Me.RaisePropertyChanged("LogDevHardware")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Protected, so a subclass can announce its own members; each call builds a new
        ''' PropertyChangedEventArgs. The name strings passed by the setters must match the property
        ''' names exactly, because binding clients look the property up by that text.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A two-member record: HWTemplateID comes first because it has no Order, and Description
    ''' follows as Order 1. Neither member sets EmitDefaultValue false, so both are written even
    ''' when Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwHwTemplate", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwHwTemplate
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HWTemplateIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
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
        Public Property HWTemplateID() As String
            Get
                Return Me.HWTemplateIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HWTemplateIDField, value) <> true) Then
                    Me.HWTemplateIDField = value
                    Me.RaisePropertyChanged("HWTemplateID")
                End If
            End Set
        End Property
        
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
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A panel record that mixes reference and value members, written in the order PanelID,
    ''' Description, Location, Address, Installed, Channel, Site, TimeZones. Address and Installed
    ''' can never be Nothing, so a missing element on reading leaves them at 0 or False.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwPanel", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwPanel
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PanelIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LocationField As String
        
        ''' <summary>
        ''' An Integer backing field, so a new instance starts at 0 rather than Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AddressField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InstalledField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChannelField As PwChannel
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SiteField As PwSite
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZonesField() As PwTimeZone
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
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
        Public Property PanelID() As String
            Get
                Return Me.PanelIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PanelIDField, value) <> true) Then
                    Me.PanelIDField = value
                    Me.RaisePropertyChanged("PanelID")
                End If
            End Set
        End Property
        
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
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public Property Location() As String
            Get
                Return Me.LocationField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LocationField, value) <> true) Then
                    Me.LocationField = value
                    Me.RaisePropertyChanged("Location")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue false on an Integer means an Address of 0 is not written at all, and a
        ''' reader gets the same 0 from the field default, so 0 and absent look alike. For example,
        ''' Address 0 yields no element, while Address 12 yields one holding 12.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property Address() As Integer
            Get
                Return Me.AddressField
            End Get
            Set
                ' This setter compares values through Equals, so setting 12 when the field already
                ' holds 12 raises nothing, unlike the reference checks used for strings.
                If (Me.AddressField.Equals(value) <> true) Then
                    Me.AddressField = value
                    Me.RaisePropertyChanged("Address")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike Address, this member has no EmitDefaultValue false, so False is written out
        ''' explicitly. The member of the same name in PwLogDevHardware omits False instead.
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
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property Channel() As PwChannel
            Get
                Return Me.ChannelField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ChannelField, value) <> true) Then
                    Me.ChannelField = value
                    Me.RaisePropertyChanged("Channel")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property Site() As PwSite
            Get
                Return Me.SiteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SiteField, value) <> true) Then
                    Me.SiteField = value
                    Me.RaisePropertyChanged("Site")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The time-zone list is held as an array reference. Element edits go unannounced, an empty
        ''' array is written as an empty element, and Nothing is left out.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=7)>  _
        Public Property TimeZones() As PwTimeZone()
            Get
                Return Me.TimeZonesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZonesField, value) <> true) Then
                    Me.TimeZonesField = value
                    Me.RaisePropertyChanged("TimeZones")
                End If
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Same two-member shape as PwHwTemplate: HWClassID is ordered first and Description second,
    ''' and both are written even when Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwHwClass", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwHwClass
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HWClassIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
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
        Public Property HWClassID() As String
            Get
                Return Me.HWClassIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HWClassIDField, value) <> true) Then
                    Me.HWClassIDField = value
                    Me.RaisePropertyChanged("HWClassID")
                End If
            End Set
        End Property
        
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
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A site record reachable from both PwLogDev and PwPanel. SiteID and Description are always
    ''' written, with Nothing as a nil element, while Workstation is left out when Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwSite", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwSite
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SiteIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private WorkstationField As PwWorkstation
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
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
        Public Property SiteID() As String
            Get
                Return Me.SiteIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SiteIDField, value) <> true) Then
                    Me.SiteIDField = value
                    Me.RaisePropertyChanged("SiteID")
                End If
            End Set
        End Property
        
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
        ''' Nesting goes one level deeper here, because a device's Site or its panel's Site can
        ''' carry a workstation. Each PwSite instance holds its own reference, and replacing it
        ''' notifies only that site's listeners.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=2)>  _
        Public Property Workstation() As PwWorkstation
            Get
                Return Me.WorkstationField
            End Get
            Set
                If (Object.ReferenceEquals(Me.WorkstationField, value) <> true) Then
                    Me.WorkstationField = value
                    Me.RaisePropertyChanged("Workstation")
                End If
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A hardware row with no Order values at all, so the serializer sorts its members
    ''' alphabetically by name: DeviceTypeDesc, DeviceTypeID, HardwareDesc, HardwareID,
    ''' HardwareType, Installed, LogDevID. DataContractSerializer expects elements in that order
    ''' when reading, so renaming a property moves its element and changes what the other side
    ''' accepts.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwLogDevHardware", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwLogDevHardware
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeviceTypeDescField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeviceTypeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HardwareDescField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HardwareIDField As String
        
        ''' <summary>
        ''' A value-typed field whose setter compares with Equals. Its default value is what a new
        ''' instance holds and what a missing element leaves behind.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HardwareTypeField As PwDeviceTypepwCategory
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InstalledField As Boolean
        
        ''' <summary>
        ''' Repeats the owning device's ID as text. Nothing in these classes checks it against
        ''' PwLogDev.LogDevID or sets it when a row is added to LogDevHardware.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevIDField As String
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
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
        ''' Both device-type strings are omitted when Nothing, whereas HardwareDesc and HardwareID
        ''' below are written even when Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property DeviceTypeDesc() As String
            Get
                Return Me.DeviceTypeDescField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DeviceTypeDescField, value) <> true) Then
                    Me.DeviceTypeDescField = value
                    Me.RaisePropertyChanged("DeviceTypeDesc")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property DeviceTypeID() As String
            Get
                Return Me.DeviceTypeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DeviceTypeIDField, value) <> true) Then
                    Me.DeviceTypeIDField = value
                    Me.RaisePropertyChanged("DeviceTypeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property HardwareDesc() As String
            Get
                Return Me.HardwareDescField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HardwareDescField, value) <> true) Then
                    Me.HardwareDescField = value
                    Me.RaisePropertyChanged("HardwareDesc")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property HardwareID() As String
            Get
                Return Me.HardwareIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.HardwareIDField, value) <> true) Then
                    Me.HardwareIDField = value
                    Me.RaisePropertyChanged("HardwareID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue false, the type's default value is never written, so a peer cannot
        ''' tell it apart from a missing element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property HardwareType() As PwDeviceTypepwCategory
            Get
                Return Me.HardwareTypeField
            End Get
            Set
                If (Me.HardwareTypeField.Equals(value) <> true) Then
                    Me.HardwareTypeField = value
                    Me.RaisePropertyChanged("HardwareType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' False is omitted here, so a row carries an Installed element only when it is True, and a
        ''' reader falls back to the field's False default otherwise.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevID() As String
            Get
                Return Me.LogDevIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevIDField, value) <> true) Then
                    Me.LogDevIDField = value
                    Me.RaisePropertyChanged("LogDevID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This is the same helper as in the other classes, because each class declares its own
        ''' event and raiser rather than sharing a base type.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
