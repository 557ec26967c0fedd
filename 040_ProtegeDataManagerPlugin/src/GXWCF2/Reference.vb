' Defines data-contract classes for the GXWCF2 service namespace: a logon request, a list of named
' device records and a collection of event report rows. DeviceNames and ReportDataCollection are
' wrappers whose single member is an array of DeviceName or ReportData, so a message nests each
' row inside its wrapper element. All classes are plain holders whose setters store values
' unchecked. Each keeps an ExtensionDataObject, so undeclared members survive a read-then-write
' round trip. The serializer matches classes by the Name and Namespace in each attribute, not by
' the VB class name.
Option Strict On
Option Explicit On


Namespace GXWCF2
    
    ''' <summary>
    ''' This Logon has a different member set (LogonType, Password, UserName) and a different
    ''' contract namespace from GXSV.LogonData, so the serializer will not accept one in place of
    ''' the other.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Logon", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Class Logon
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        ''' <summary>
        ''' The serializer fills this with any XML members the class does not declare, and writes
        ''' them back unchanged when the object is serialized again.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' LogonType is a raw Long with no enumeration or range check here, and it stays 0 when
        ''' absent from a message.
        ''' </summary>
        Private LogonTypeField As Long
        
        Private PasswordField As String
        
        Private UserNameField As String
        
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
        Public Property LogonType() As Long
            Get
                Return Me.LogonTypeField
            End Get
            Set
                Me.LogonTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Order given, members serialize alphabetically, so the XML order is LogonType,
        ''' Password, UserName however the properties are arranged in this file.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Password() As String
            Get
                Return Me.PasswordField
            End Get
            Set
                Me.PasswordField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserName() As String
            Get
                Return Me.UserNameField
            End Get
            Set
                Me.UserNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wrapper whose only data member is the DeviceName array. The XML becomes a DeviceNames
    ''' element that holds a RecordData element, which in turn holds one DeviceName element per
    ''' entry.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DeviceNames", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Class DeviceNames
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private RecordDataField() As DeviceName
        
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
        ''' RecordData is Nothing when the member is absent from a message and a zero-length array
        ''' when it is present but empty, so code iterating it meets both cases. The getter returns
        ''' the array itself, so changing its elements changes this object.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordData() As DeviceName()
            Get
                Return Me.RecordDataField
            End Get
            Set
                Me.RecordDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One device record: Long ID, Parent and RecordGroup values, a Long Data and a String
    ''' StringData payload, and the Name1 string. Nothing here resolves Parent against other
    ''' records' IDs.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="DeviceName", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Class DeviceName
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Long members left out of an incoming message stay 0 and strings stay Nothing, since no
        ''' DataMember sets IsRequired. A record with ID 0 may therefore mean the ID was missing.
        ''' </summary>
        Private DataField As Long
        
        Private IDField As Long
        
        Private Name1Field As String
        
        Private ParentField As Long
        
        Private RecordGroupField As Long
        
        Private StringDataField As String
        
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
        Public Property Data() As Long
            Get
                Return Me.DataField
            End Get
            Set
                Me.DataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ID() As Long
            Get
                Return Me.IDField
            End Get
            Set
                Me.IDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The serialized element name comes from the property name. Renaming Name1 without giving
        ''' the DataMember a Name would stop the value being read from existing messages.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Name1() As String
            Get
                Return Me.Name1Field
            End Get
            Set
                Me.Name1Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Parent() As Long
            Get
                Return Me.ParentField
            End Get
            Set
                Me.ParentField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordGroup() As Long
            Get
                Return Me.RecordGroupField
            End Get
            Set
                Me.RecordGroupField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StringData() As String
            Get
                Return Me.StringDataField
            End Get
            Set
                Me.StringDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wrapper around the ReportData array, mirroring DeviceNames: one ReportData element per row,
    ''' nested inside the ReportData member element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ReportDataCollection", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Class ReportDataCollection
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private ReportDataField() As ReportData
        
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
        ''' Nothing if the member is absent and an empty array if it is present with no rows. The
        ''' array is handed out by reference, not copied.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ReportData() As ReportData()
            Get
                Return Me.ReportDataField
            End Get
            Set
                Me.ReportDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One event row that combines event, door, user and device-type identifiers, a description,
    ''' three Date members and five record index slots. Setters store values unchanged, so nothing
    ''' ties DoorName to DoorID or UserName to UserID.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="ReportData", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Class ReportData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Date members are serialized as xs:dateTime. A Date member absent from a message stays
        ''' Date.MinValue, so callers cannot tell a missing time from that value.
        ''' </summary>
        Private AcknowledgedTimeField As Date
        
        Private DescriptionField As String
        
        Private DeviceTypeField As Long
        
        Private DoorIDField As Long
        
        Private DoorNameField As String
        
        Private EventIDField As Long
        
        Private EventTypeIDField As Long
        
        ''' <summary>
        ''' Field is the property's actual name and therefore also its XML element name. It is a
        ''' Date like Logged and AcknowledgedTime.
        ''' </summary>
        Private FieldField As Date
        
        Private LoggedField As Date
        
        ''' <summary>
        ''' The five RecordIndex members are independent Long slots with no meaning or check given
        ''' in this class. Each defaults to 0 when absent.
        ''' </summary>
        Private RecordIndex1Field As Long
        
        Private RecordIndex2Field As Long
        
        Private RecordIndex3Field As Long
        
        Private RecordIndex4Field As Long
        
        Private RecordIndex5Field As Long
        
        ''' <summary>
        ''' UserID and UserName are stored separately, so a row can carry one without the other.
        ''' </summary>
        Private UserIDField As Long
        
        Private UserNameField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from designer property grids. Serialization still reads and
        ''' writes it through the IExtensibleDataObject interface.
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
        ''' AcknowledgedTime comes first in the XML because members without Order are written
        ''' alphabetically. As a result, the three Date members are not grouped together on the
        ''' wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AcknowledgedTime() As Date
            Get
                Return Me.AcknowledgedTimeField
            End Get
            Set
                Me.AcknowledgedTimeField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                Me.DescriptionField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DeviceType() As Long
            Get
                Return Me.DeviceTypeField
            End Get
            Set
                Me.DeviceTypeField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DoorID() As Long
            Get
                Return Me.DoorIDField
            End Get
            Set
                Me.DoorIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DoorName() As String
            Get
                Return Me.DoorNameField
            End Get
            Set
                Me.DoorNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' EventID and EventTypeID are separate Longs, and this class does not derive a row's type
        ''' from its ID.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventID() As Long
            Get
                Return Me.EventIDField
            End Get
            Set
                Me.EventIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventTypeID() As Long
            Get
                Return Me.EventTypeIDField
            End Get
            Set
                Me.EventTypeIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Field() As Date
            Get
                Return Me.FieldField
            End Get
            Set
                Me.FieldField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logged() As Date
            Get
                Return Me.LoggedField
            End Get
            Set
                Me.LoggedField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordIndex1() As Long
            Get
                Return Me.RecordIndex1Field
            End Get
            Set
                Me.RecordIndex1Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordIndex2() As Long
            Get
                Return Me.RecordIndex2Field
            End Get
            Set
                Me.RecordIndex2Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordIndex3() As Long
            Get
                Return Me.RecordIndex3Field
            End Get
            Set
                Me.RecordIndex3Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordIndex4() As Long
            Get
                Return Me.RecordIndex4Field
            End Get
            Set
                Me.RecordIndex4Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RecordIndex5() As Long
            Get
                Return Me.RecordIndex5Field
            End Get
            Set
                Me.RecordIndex5Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserID() As Long
            Get
                Return Me.UserIDField
            End Get
            Set
                Me.UserIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This UserName is a plain String member of the event row and has no link to
        ''' Logon.UserName beyond the shared name.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property UserName() As String
            Get
                Return Me.UserNameField
            End Get
            Set
                Me.UserNameField = value
            End Set
        End Property
    End Class
    
End Namespace
