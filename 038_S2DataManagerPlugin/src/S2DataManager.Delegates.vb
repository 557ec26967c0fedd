' Declares the delegate shapes GenericGetData takes: a page builder from a session and start key
' to a command document, and mappers from one XML element to records, optionally given a
' connection.
Imports System.Data.Common
Imports System.Xml
Imports Ralvaria.Models
Partial Public Class S2DataManager
    Inherits DataManagerBase.cBaseDataManager
#Region "Delegates"
    Public Delegate Function GetXMLDelegate(sSession As String, iStartFromKey As Integer) As XmlDocument
    Public Delegate Function BaseDataDelegateMapData(xmlEl As XmlElement, sPartitionId As String) As List(Of BaseData)
    Public Delegate Function BaseDataLookupTableDelegateMapData(xmlEl As XmlElement, conn As DbConnection, sPartitionId As String) As List(Of BaseData)
#End Region
End Class
