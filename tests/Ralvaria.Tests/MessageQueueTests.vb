Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.MessageQueue
Imports Xunit

Public Class MessageQueueTests

    Private Class cTestQueue
        Inherits QueuedService

        Public ReadOnly lstSeen As New List(Of String)
        Public bRetryFirst As Boolean

        Public Sub New(sName As String)
            MyBase.New(sName, False, Nothing, Sub(sMsg, iType, iSource) Console.WriteLine(sMsg), {GetType(String)})
        End Sub

        Public Sub SendMessage(sMsg As String)
            Send(sMsg, 0)
        End Sub

        Protected Overrides Function ProcessMessage(message As Object, appSpecific As Integer, ByRef dataOut As Object) As MessageProcessingResult
            lstSeen.Add(message & "/" & appSpecific)
            dataOut = message
            Return If(bRetryFirst AndAlso appSpecific = 0, MessageProcessingResult.Retry, MessageProcessingResult.Success)
        End Function

        Protected Overrides Function ProcessMessageToList(message As Object, appSpecific As Integer, ByRef lst As List(Of Object), conn As DbConnection, trans As DbTransaction) As MessageProcessingResult
            lst.Add(message)
            Return MessageProcessingResult.Success
        End Function
    End Class

    Private Function RunQueue(bRetryFirst As Boolean, iDoneCount As Integer, lstDone As List(Of Object)) As List(Of String)
        Dim sQueue = ".\Private$\XPETest" & Guid.NewGuid().ToString("N")
        Dim evDone As New CountdownEvent(iDoneCount)
        Using q As New cTestQueue(sQueue) With {.bRetryFirst = bRetryFirst}
            AddHandler q.MessageProcessingDone, Sub(s, e)
                                                   lstDone.AddRange(e.lstData)
                                                   evDone.Signal()
                                               End Sub
            q.SendMessage("<event id=""7"" />")
            q.Start()
            Assert.True(evDone.Wait(10000))
            RunQueue = q.lstSeen
        End Using
        System.Messaging.MessageQueue.Delete(sQueue)
    End Function

    <Fact>
    Public Sub SentMessageIsReceivedAndProcessed()
        Dim lstDone As New List(Of Object)
        Assert.Equal({"<event id=""7"" />/0"}, RunQueue(False, 1, lstDone))
        Assert.Equal(New Object() {"<event id=""7"" />"}, lstDone)
    End Sub

    <Fact>
    Public Sub RetryResendsTheMessageWithAppSpecificRaisedByOne()
        Dim lstDone As New List(Of Object)
        Assert.Equal({"<event id=""7"" />/0", "<event id=""7"" />/1"}, RunQueue(True, 2, lstDone))
        Assert.Equal(New Object() {"<event id=""7"" />", "<event id=""7"" />"}, lstDone)
    End Sub

End Class
