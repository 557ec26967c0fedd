' Defines the WCF service contract shared by the client proxy and the service, plus the
' data-contract type that carries stored-procedure parameters across the wire. Every operation
' returns a DataTable, a Boolean, an Integer or a String, and all of them except GetDBConnString
' also carry a ByRef sErrorInfo string back from the service.
Imports System.ServiceModel
Imports System.Runtime.Serialization

''' <summary>
''' Both ends must use the same data-contract namespace; changing it here stops parameters from
''' deserializing against a service using the old one.
''' </summary>
<DataContract(Namespace:="GALAXY_API")> _
Public Class GalaxyAPIDBParameter
   <DataMember> Public parameterName As String
   ''' <summary>
   ''' Type and direction travel as plain integers, so the receiving side decides how each number is
   ''' interpreted.
   ''' </summary>
   <DataMember> Public dbType As Integer
   <DataMember> Public direction As Integer
   ''' <summary>
   ''' Serialized with its runtime type, so the value must be a type the data-contract serializer
   ''' knows, such as a primitive or string.
   ''' </summary>
   <DataMember> Public value As Object
   <DataMember> Public size As Integer

   ''' <summary>
   ''' When omitted, direction defaults to 1 and size to -1.
   ''' </summary>
   Public Sub New(_ParameterName As String, _dbType As Integer, _value As Object, Optional _direction As Integer = 1, Optional _size As Integer = -1)
      parameterName = _ParameterName
      dbType = _dbType
      value = _value
      direction = _direction
      size = _size
   End Sub

   ''' <summary>
   ''' Lets callers create an empty parameter and fill the public fields afterwards.
   ''' </summary>
   Public Sub New()

   End Sub
End Class

''' <summary>
''' Implemented both by the local wrapper and by the inner ClientBase proxy, so any added operation
''' must be added to both.
''' </summary>
<ServiceModel.ServiceContract()>
Public Interface IGalaxyAPIService

    <ServiceModel.OperationContract()>
    Function GetActivities(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
    Function GetAreas(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetLoops(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetCardholderAccessGroups(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetCardholderLastAccess(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetAccessGroups(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetAccessGroupsAreas(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetAccessGroupsReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetTimeZones(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetCardholderImages(WHEN_SAVED As String, iLimit As Integer, iStartRow As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetTotalPictures(WHEN_SAVED As String, ByRef sErrorInfo As String) As Integer

    <ServiceModel.OperationContract()>
    Function GetCards(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
    Function GetCardholders(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
    Function GetReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
   Function GetReaderTypes(ByRef sErrorInfo As String) As DataTable

    <ServiceModel.OperationContract()>
    Function SetDBConnString(SETUP_STRING As String, ByRef sErrorInfo As String) As Boolean

    <ServiceModel.OperationContract()>
    Function GetDBConnString() As String

    <ServiceModel.OperationContract()>
   Function SendActivity(EMPLOYEE_ID As Integer, CARD_ID As Integer, READER_ID As Integer, TIMESTAMP As DateTime, TRANSACTION_CODE As Integer, SEQUENCE_NUMBER As Integer, ByRef sErrorInfo As String) As Boolean

    ''' <summary>
    ''' The parameter list is ByRef so the service can send it back modified in the reply.
    ''' </summary>
    <ServiceModel.OperationContract()>
    Function ExecuteStoredProcedure(sProcName As String, ByRef paramColl As List(Of GalaxyAPIDBParameter), ByRef sErrorInfo As String) As Integer
End Interface
