' Declares bare data contracts for service types that other contracts refer to but that nothing
' here reads. Each class has only ExtensionData, so the data contract serializer puts every
' element it receives for that type there and writes it back on serialization, letting a reply
' containing them deserialize. The Name and Namespace in each attribute must match the service's,
' or the element is not mapped to the class.
Option Strict On
Option Explicit On

Namespace PwDtuServiceReference

    ' Data contracts the status contracts name and the data manager reads nothing from: each keeps what the
    ' service sends in its extension data, so a reply holding them still reads.
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwSubpanel", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Class PwSubpanel
        Implements System.Runtime.Serialization.IExtensibleDataObject
        ''' <summary>
        ''' This property has no DataMember, so it is never written as an element of its own and
        ''' only holds the unknown content.
        ''' </summary>
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
    End Class

    <System.Runtime.Serialization.DataContractAttribute(Name:="PwCompanyContact", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Class PwCompanyContact
        Implements System.Runtime.Serialization.IExtensibleDataObject
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
    End Class

    <System.Runtime.Serialization.DataContractAttribute(Name:="PwCompanyMSP", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Class PwCompanyMSP
        Implements System.Runtime.Serialization.IExtensibleDataObject
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
    End Class

    <System.Runtime.Serialization.DataContractAttribute(Name:="PwPrograms", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Class PwPrograms
        Implements System.Runtime.Serialization.IExtensibleDataObject
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
    End Class

    ' Blob file and storage formats of a blob type; only the unset value is known here.
    <System.Runtime.Serialization.DataContractAttribute(Name:="BlobFormat", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Enum BlobFormat
        ''' <summary>
        ''' Only None is declared, so a reply naming any other value of this enum fails to
        ''' deserialize.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> None = 0
    End Enum

    <System.Runtime.Serialization.DataContractAttribute(Name:="BlobStorage", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>
    Public Enum BlobStorage
        ''' <summary>
        ''' The same holds here, because no value other than None is declared.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()> None = 0
    End Enum
End Namespace
