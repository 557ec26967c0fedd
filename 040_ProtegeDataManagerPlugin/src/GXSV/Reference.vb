' Defines data-contract classes that carry logon details, an image with its bytes, and
' event-window ID ranges in and out of service messages under the GXSV contract namespace. Each
' class is a passive holder: private fields back public properties whose setters store values
' without checks, and the serializer reads and writes through those properties. Every class except
' ByteCollection keeps an ExtensionDataObject, so members it does not declare survive a
' read-then-write round trip. CImageData relies on ByteCollection to shape how its image bytes
' appear in the XML.
Option Strict On
Option Explicit On


Namespace GXSV
    
    ''' <summary>
    ''' DataContractSerializer matches this class by the Name and Namespace in the attribute, not by
    ''' the VB class name. Renaming the class is therefore harmless, while changing Name or
    ''' Namespace breaks interchange with the other side.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="LogonData", [Namespace]:="http://schemas.datacontract.org/2004/07/GXSV")>  _
    Public Class LogonData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        ''' <summary>
        ''' Holds XML members the service sends that this class does not declare. The serializer
        ''' fills it on read and writes it back on write, so sending a received object back out
        ''' keeps that unknown data. Nothing in this class reads it.
        ''' </summary>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' When a member is absent from an incoming message, Long fields stay 0 and the Boolean
        ''' stays False, because a DataMember without IsRequired is simply skipped. A cookie of 0
        ''' therefore cannot be told apart from a missing one.
        ''' </summary>
        Private CookieField As Long
        
        Private Hash64Field As String
        
        Private LogonField As String
        
        Private NTField As Boolean
        
        Private OperatorIDField As Long
        
        Private OperatorNameField As String
        
        Private OperatorName2Field As String
        
        Private PasswordField As String
        
        ''' <summary>
        ''' Browsable(False) hides this property from designer property grids and has no effect on
        ''' serialization.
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
        ''' A DataMember without an explicit Name is written under the property name. With no Order
        ''' set, DataContractSerializer writes members in alphabetical order, which matches the
        ''' order of these properties, so a new member lands in the XML by its name, not by where it
        ''' is declared.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cookie() As Long
            Get
                Return Me.CookieField
            End Get
            Set
                Me.CookieField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Hash64() As String
            Get
                Return Me.Hash64Field
            End Get
            Set
                Me.Hash64Field = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Logon() As String
            Get
                Return Me.LogonField
            End Get
            Set
                Me.LogonField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NT() As Boolean
            Get
                Return Me.NTField
            End Get
            Set
                Me.NTField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OperatorID() As Long
            Get
                Return Me.OperatorIDField
            End Get
            Set
                Me.OperatorIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OperatorName() As String
            Get
                Return Me.OperatorNameField
            End Get
            Set
                Me.OperatorNameField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OperatorName2() As String
            Get
                Return Me.OperatorName2Field
            End Get
            Set
                Me.OperatorName2Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' The password is an ordinary string member and is serialized like the others, with no
        ''' transformation in this class.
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
    End Class
    
    ''' <summary>
    ''' Pairs a Long ID, a name and a type string with the image content held in a ByteCollection.
    ''' Bytes stays Nothing until it is assigned or a message containing it is read.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="CImageData", [Namespace]:="http://schemas.datacontract.org/2004/07/GXSV")>  _
    Public Class CImageData
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private BytesField As ByteCollection
        
        Private IDField As Long
        
        Private NameField As String
        
        Private TypeField As String
        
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
        ''' Because ByteCollection is a collection contract rather than Byte(), the bytes travel as
        ''' one unsignedByte element per byte instead of a single base64 string. A 1,000-byte image,
        ''' for example, produces 1,000 child elements.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Bytes() As ByteCollection
            Get
                Return Me.BytesField
            End Get
            Set
                Me.BytesField = value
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Name() As String
            Get
                Return Me.NameField
            End Get
            Set
                Me.NameField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Type() As String
            Get
                Return Me.TypeField
            End Get
            Set
                Me.TypeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Inheriting List(Of Byte) gives Add, indexing and Count directly. The CollectionDataContract
    ''' attribute names each item element unsignedByte in the GXSV namespace, and changing ItemName
    ''' would make existing messages unreadable.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.CollectionDataContractAttribute(Name:="ByteCollection", [Namespace]:="http://schemas.datacontract.org/2004/07/GXSV", ItemName:="unsignedByte")>  _
    Public Class ByteCollection
        Inherits System.Collections.Generic.List(Of Byte)
        
    End Class
    
    ''' <summary>
    ''' Carries four Long event IDs and a Long size. The setters do not check that oldest is below
    ''' most recent, or that the window IDs lie inside the total range, so nothing here enforces any
    ''' relation between them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="EventWindowInformation", [Namespace]:="http://schemas.datacontract.org/2004/07/GXSV")>  _
    Public Class EventWindowInformation
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject
        
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Private TotalMostRecentEventIDField As Long
        
        Private TotalOldestEventIDField As Long
        
        Private WindowMostRecentEventIDField As Long
        
        Private WindowOldestEventIDField As Long
        
        ''' <summary>
        ''' WindowSize is stored independently of the two window IDs. Nothing derives it from them,
        ''' or them from it.
        ''' </summary>
        Private WindowSizeField As Long
        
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
        Public Property TotalMostRecentEventID() As Long
            Get
                Return Me.TotalMostRecentEventIDField
            End Get
            Set
                Me.TotalMostRecentEventIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TotalOldestEventID() As Long
            Get
                Return Me.TotalOldestEventIDField
            End Get
            Set
                Me.TotalOldestEventIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WindowMostRecentEventID() As Long
            Get
                Return Me.WindowMostRecentEventIDField
            End Get
            Set
                Me.WindowMostRecentEventIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WindowOldestEventID() As Long
            Get
                Return Me.WindowOldestEventIDField
            End Get
            Set
                Me.WindowOldestEventIDField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property WindowSize() As Long
            Get
                Return Me.WindowSizeField
            End Get
            Set
                Me.WindowSizeField = value
            End Set
        End Property
    End Class
    
End Namespace
