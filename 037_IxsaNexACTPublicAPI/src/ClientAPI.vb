' Defines the request and response message contracts for fetching a user's photo in chunks over
' WCF. The request names a user, a chunk number and a last-chunk flag. The response carries that
' chunk's bytes plus chunk and last-chunk values, each wrapped in an operation-named element.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ServiceModel

<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),
 System.ServiceModel.MessageContractAttribute(WrapperName:="GetUserPhotoChunk",
                                              WrapperNamespace:="http://www.accesscontrol.ie/ActEnterprise", IsWrapped:=True)>
Public Class GetUserPhotoChunkRequest

    ''' <summary>
    ''' Order fixes each element's position inside the wrapper (user, chunk, isLastChunk), so
    ''' changing it alters the wire format.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=0)>
    Public user As Integer

    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=1)>
    Public chunk As Integer

    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=2)>
    Public isLastChunk As Boolean

    ''' <summary>
    ''' Leaves every field at its default: user and chunk 0, isLastChunk False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal user As Integer, ByVal chunk As Integer, ByVal isLastChunk As Boolean)
        MyBase.New()
        Me.user = user
        Me.chunk = chunk
        Me.isLastChunk = isLastChunk
    End Sub
End Class

<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),
 System.ServiceModel.MessageContractAttribute(WrapperName:="GetUserPhotoChunkResponse",
                                              WrapperNamespace:="http://www.accesscontrol.ie/ActEnterprise", IsWrapped:=True)>
Public Class GetUserPhotoChunkResponse

    ''' <summary>
    ''' The element name defaults to this field's name, so renaming the field changes the XML the
    ''' serializer reads.
    ''' </summary>
    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=0)>
    Public GetUserPhotoChunkResult() As Byte

    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=1)>
    Public chunk As Integer

    <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", Order:=2)>
    Public isLastChunk As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal GetUserPhotoChunkResult() As Byte, ByVal chunk As Integer, ByVal isLastChunk As Boolean)
        MyBase.New()
        ' Arrays are reference types, so this stores the caller's array itself, not a copy.
        Me.GetUserPhotoChunkResult = GetUserPhotoChunkResult
        Me.chunk = chunk
        Me.isLastChunk = isLastChunk
    End Sub
End Class
