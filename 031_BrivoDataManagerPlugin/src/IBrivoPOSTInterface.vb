' Declares a WCF REST contract that takes POST requests on any path and serves a favicon stream on
' GET.
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports System.ServiceModel
Imports System.ServiceModel.Web

<ServiceContract()>
Public Interface IBrivoPOSTInterface

    ''' <summary>
    ''' The {*content} wildcard matches any path, and WCF binds that path remainder to the content
    ''' parameter.
    ''' </summary>
    <OperationContract>
    <WebInvoke(UriTemplate:="{*content}", Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
    Sub PostSimpleData(content As String)

    <OperationContract>
    <WebGet(UriTemplate:="/favicon.ico")>
    Function FavIcon() As Stream

End Interface
