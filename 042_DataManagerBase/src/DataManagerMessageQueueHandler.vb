Imports System.Data.Common
Imports Ralvaria.MessageQueue
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class DataManagerMessageQueueHandler
    Inherits QueuedService

    Private _dataManager As cBaseDataManager = Nothing
    Sub New(messageQueueName As String, bList As Boolean, dbObject As cDb, log As WriteLogDelegate, dataManager As cBaseDataManager)
        MyBase.New(messageQueueName, bList, dbObject, log, {GetType(String)})
        _dataManager = dataManager
    End Sub

    ''' <summary>
    ''' An exception marks the message as failed without a retry. A false return asks for a retry.
    ''' </summary>
    Protected Overrides Function ProcessMessage(message As Object, appSpecific As Integer, ByRef oData As Object) As MessageProcessingResult
        Dim lAutoEnrollEnterpriseListID = New List(Of BaseData)
        Dim b As BaseData = Nothing
        Dim sError As String = ""
        Dim bRetVal = False
        Try
            bRetVal = _dataManager.ProcessMessageQueueSoftwareEvent(message, b, Nothing, Nothing, sError)
            oData = b
        Catch ex As Exception
            Return MessageProcessingResult.Failed
        End Try

        If bRetVal Then Return MessageProcessingResult.Success
        Return MessageProcessingResult.Retry
    End Function

    ''' <summary>
    ''' Send a message to be queued for processing
    ''' </summary>
    ''' <param name="msg">Original XML event</param>
    Public Sub SendMessage(msg As String)
        ' The message goes out with appSpecific set to 0, the value ProcessMessageToList checks
        ' against the retry limit.
        Send(msg, 0)
    End Sub

    ''' <summary>
    ''' Overload to Send a List(Of String) of huge volumes of changes in 1 batch (transaction)
    ''' </summary>
    ''' <param name="msgs"></param>
    Public Sub SendMessages(msgs As List(Of String))
        SendBatch(msgs, 0)
    End Sub

    Protected Overrides Function ProcessMessageToList(message As Object, appSpecific As Integer, ByRef lst As System.Collections.Generic.List(Of Object), conn As DbConnection, trans As DbTransaction) As MessageProcessingResult
        ' Once appSpecific passes the configured retry count, the message is acknowledged as
        ' succeeded without processing, so it is not retried forever.
        If appSpecific > _dataManager.NumberMessageQueueRetries Then
            _logger.Invoke("Retried this message 3 times already Done Processing", LOG_TYPE.WARNING, LOG_SOURCE.DATA_MANAGER)
            'nope ack it
            Return MessageProcessingResult.Success
        End If
        'process the XML into our list needed for SQL language stuff
        Dim sErr As String = ""
        Dim lRecs As New List(Of BaseData)
        ' Only BaseData items are handed to the data manager; any other items stay in lst
        ' untouched.
        For Each o In lst
            If TypeOf o Is BaseData Then lRecs.Add(DirectCast(o, BaseData))
        Next
        Dim result As MessageProcessingResult
        If _dataManager.ProcessMessageQueueSoftwareEventList(message, lRecs, conn, trans, sErr) Then
            result = MessageProcessingResult.Success
        Else
            result = MessageProcessingResult.Retry
        End If
        'we put things back into the main list here incase we modified any of the object in place and need to change what's actually being committed to the DB
        If lRecs IsNot Nothing AndAlso lRecs.Count > 0 Then
            For Each r In lRecs
                'this works better since it maintains order
                Dim i = lst.FindIndex(Function(item) item.GetType = r.GetType AndAlso DirectCast(item, BaseData).external_id = r.external_id)
                If i >= 0 Then
                    lst(i) = r
                Else
                    lst.Add(r)
                End If
            Next
        End If
        Return result
    End Function
End Class
