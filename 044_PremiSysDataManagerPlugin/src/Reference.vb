' Defines a client proxy for a remote service contract with a single operation that reports an
' activity: a card number, an acrId, a timestamp, and a transaction code and type, answered with a
' Boolean. The client class derives from ClientBase. Its constructors only pass endpoint settings
' to the base, and SendActivity forwards each call through the base's channel.
Imports System.ServiceModel


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="RalvariaActivityService.IRalvariaActivityService")>  _
Public Interface IRalvariaActivityService
    
    ''' <summary>
    ''' The Action and ReplyAction values must match the service's contract exactly, or the service
    ''' cannot dispatch the message.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRalvariaActivityService/SendActivity", ReplyAction:="http://tempuri.org/IRalvariaActivityService/SendActivityResponse")>  _
    Function SendActivity(ByVal cardNumber As Long, ByVal acrId As Short, ByVal timeStamp As Date, ByVal transCode As Short, ByVal transType As Short) As Boolean
End Interface

<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class RalvariaActivityServiceClient
    Inherits System.ServiceModel.ClientBase(Of PremiSysDataManagerPlugin.IRalvariaActivityService)
    Implements PremiSysDataManagerPlugin.IRalvariaActivityService
    
    ''' <summary>
    ''' With no arguments, ClientBase takes the endpoint for this contract from the application
    ''' configuration.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' A binding plus an address configures the endpoint entirely in code, with no configuration
    ''' entry.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    Public Function SendActivity(ByVal cardNumber As Long, ByVal acrId As Short, ByVal timeStamp As Date, ByVal transCode As Short, ByVal transType As Short) As Boolean Implements PremiSysDataManagerPlugin.IRalvariaActivityService.SendActivity
        ' Channel is opened on first use, and any transport or service fault surfaces here as an
        ' exception.
        Return MyBase.Channel.SendActivity(cardNumber, acrId, timeStamp, transCode, transType)
    End Function
End Class
