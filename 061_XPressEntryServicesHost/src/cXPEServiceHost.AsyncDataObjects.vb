' Exposes the service's data lookups as awaitable operations by running each existing synchronous
' lookup on the thread pool through Task.Run, with the caller's cancellation token passed along.
' Three of the wrappers treat a sentinel result as failure: a Nothing object, a negative count, or
' a False return. On failure they prefix the method name to the collected log text, write it to
' the database log and throw a FaultException so the service caller receives a fault.
Imports System.ServiceModel
Imports Ralvaria.Utilities.Logging

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI

    Public Async Function AsyncFindDataObjects(tName As Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, cancellationToken As Ralvaria.Cancellation.CancellationTokenProxy) As System.Threading.Tasks.Task(Of System.Collections.Generic.List(Of Ralvaria.Models.BaseData)) Implements XPressEntry.IXPressEntryAPI.AsyncFindDataObjects
        ' The search result is returned as it comes back, with no failure check, unlike the other
        ' wrappers here. Nothing is passed as the final argument, so any log text the search
        ' produces is not gathered.
        Return Await System.Threading.Tasks.Task.Run(Function() Me.FindDataObjects(tName, sFilters, iLimit, iOffset, sOrder, Nothing), cancellationToken)             'Convert to async
    End Function
    Public Async Function AsyncGetDataObject(XPEType As Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes, iXPressEntryID As Integer, cancellationToken As Ralvaria.Cancellation.CancellationTokenProxy) As System.Threading.Tasks.Task(Of Ralvaria.Models.BaseData) Implements XPressEntry.IXPressEntryCommonAPI.AsyncGetDataObject
        Return Await System.Threading.Tasks.Task.Run(Function()
                                                         Dim sLogs As String = String.Empty
                                                         Dim oRet As Ralvaria.Models.BaseData = Me.GetDataObject(XPEType, iXPressEntryID, sLogs)
                                                         ' A Nothing result is the only failure signal
                                                         ' checked here, so a lookup that finds no record
                                                         ' also ends in a fault.
                                                         If oRet Is Nothing Then
                                                             ' Whatever text the lookup left in sLogs is kept
                                                             ' after the method-name prefix, so the log entry and
                                                             ' the fault message carry the same wording.
                                                             sLogs = "Error in AsyncGetDataObject " & sLogs
                                                             Me.WriteLog(sLogs, LOG_TYPE.DATABASE, LOG_SOURCE.SERVICE)
                                                             Throw New FaultException(sLogs)
                                                         End If
                                                         Return oRet
                                                     End Function, cancellationToken)
    End Function
    Public Async Function AsyncGetDataObjectCount(tName As Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes, sField As String, sFilters As String, cancellationToken As Ralvaria.Cancellation.CancellationTokenProxy) As System.Threading.Tasks.Task(Of Integer) Implements XPressEntry.IXPressEntryAPI.AsyncGetDataObjectCount
        Return Await System.Threading.Tasks.Task.Run(Function()
                                                         Dim sLogs As String = String.Empty
                                                         Dim iCount As Integer = Me.IXPressEntryAPI_GetDataObjectCount(tName, sField, sFilters, sLogs)
                                                         ' Zero is a valid count and is returned as is; only
                                                         ' a negative value is treated as failure. For
                                                         ' example, a filter matching no rows returns 0,
                                                         ' while -1 raises a fault.
                                                         If iCount < 0 Then
                                                             sLogs = "Error in AsyncGetDataObjectCount " & sLogs
                                                             Me.WriteLog(sLogs, LOG_TYPE.DATABASE, LOG_SOURCE.SERVICE)
                                                             Throw New FaultException(sLogs)
                                                         End If
                                                         Return iCount
                                                     End Function, cancellationToken)
    End Function
    Public Async Function AsyncGetDataObjectAndDepedencies(XPEType As Ralvaria.Models.modXPEModelDataTypes.ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, cancellationToken As Ralvaria.Cancellation.CancellationTokenProxy) As System.Threading.Tasks.Task(Of Ralvaria.Models.BaseData) Implements XPressEntry.IXPressEntryAPI.AsyncGetDataObjectAndDepedencies
        Return Await System.Threading.Tasks.Task.Run(Function()
                                                         Dim sLogs As String = String.Empty
                                                         ' Builds an empty instance of the model class that
                                                         ' corresponds to XPEType. Activator.CreateInstance
                                                         ' needs a public parameterless constructor, and
                                                         ' CType fails if the created type does not derive
                                                         ' from BaseData.
                                                         Dim oDTO As Ralvaria.Models.BaseData = CType(Activator.CreateInstance(Ralvaria.Models.BaseData.GetTypeFromApplicationDataType(XPEType)), Ralvaria.Models.BaseData)
                                                         ' Only the record ID is set before the load, so it
                                                         ' is the key the dependency lookup receives.
                                                         oDTO.ID = iRecordID
                                                         If Me.GetDataObjectAndDepedencies(XPEType, bGetDeleted, bGetDeletedDependencies, oDTO, sLogs) = False Then
                                                             sLogs = "Error in AsyncGetDataObjectAndDepedencies " & sLogs
                                                             Me.WriteLog(sLogs, LOG_TYPE.DATABASE, LOG_SOURCE.SERVICE)
                                                             Throw New FaultException(sLogs)
                                                         End If
                                                         ' The same instance handed to the lookup is
                                                         ' returned, so whatever the lookup loaded into it
                                                         ' reaches the caller.
                                                         Return oDTO
                                                     End Function, cancellationToken)
    End Function
End Class
