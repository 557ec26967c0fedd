' Checks that a QueuedService subclass receives a sent message, reports it through
' MessageProcessingDone either singly or in database-backed batches, and resends it after a Retry
' result. RunQueue builds a uniquely named private queue and, for batches, a temporary SQLite cDb.
' It sends one message before Start, waits on a countdown for the expected number of done events,
' and returns what the processing overrides recorded. The queue is deleted only after the Using
' block has disposed the service.
Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.MessageQueue
Imports Xunit

Public Class MessageQueueTests

    Private Class cTestQueue
        Inherits QueuedService

        Public ReadOnly lstSeen As New List(Of String)
        ''' <summary>
        ''' When set, the first delivery (appSpecific 0) returns Retry and the resend carries 1 and
        ''' succeeds, so lstSeen ends with ".../0" and ".../1" and two done events are raised.
        ''' </summary>
        Public bRetryFirst As Boolean

        ' With a database the queue takes its messages in batches.
        Public Sub New(sName As String, db As Ralvaria.Utilities.cDb)
            MyBase.New(sName, db IsNot Nothing, db, Sub(sMsg, iType, iSource) Console.WriteLine(sMsg), {GetType(String)})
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
            lstSeen.Add(message & "/" & appSpecific)
            lst.Add(message)
            Return MessageProcessingResult.Success
        End Function
    End Class

    Private Function RunQueue(bRetryFirst As Boolean, iDoneCount As Integer, lstDone As List(Of Object), Optional bBatch As Boolean = False) As List(Of String)
        Dim sQueue = ".\Private$\XPETest" & Guid.NewGuid().ToString("N")
        ' One done event is expected for a plain run and two for the retry test, where both the
        ' Retry delivery and the Success delivery add the message to lstDone.
        Dim evDone As New CountdownEvent(iDoneCount)
        Dim db As Ralvaria.Utilities.cDb = If(bBatch, New Ralvaria.Utilities.cDb("Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), "XPETest" & Guid.NewGuid().ToString("N") & ".db3"), "System.Data.SQLite"), Nothing)
        Using q As New cTestQueue(sQueue, db) With {.bRetryFirst = bRetryFirst}
            AddHandler q.MessageProcessingDone, Sub(s, e)
                                                   lstDone.AddRange(e.lstData)
                                                   evDone.Signal()
                                               End Sub
            ' The message is sent before Start, so it is already waiting when the service begins
            ' reading.
            q.SendMessage("<event id=""7"" />")
            q.Start()
            Assert.True(evDone.Wait(10000))
            RunQueue = q.lstSeen
        End Using
        System.Messaging.MessageQueue.Delete(sQueue)
    End Function

    ' Alone, or in a batch that ends when no further message comes within its wait.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SentMessageIsReceivedAndProcessed(bBatch As Boolean)
        Dim lstDone As New List(Of Object)
        Assert.Equal({"<event id=""7"" />/0"}, RunQueue(False, 1, lstDone, bBatch))
        Assert.Equal(New Object() {"<event id=""7"" />"}, lstDone)
    End Sub

    <Fact>
    Public Sub RetryResendsTheMessageWithAppSpecificRaisedByOne()
        Dim lstDone As New List(Of Object)
        Assert.Equal({"<event id=""7"" />/0", "<event id=""7"" />/1"}, RunQueue(True, 2, lstDone))
        Assert.Equal(New Object() {"<event id=""7"" />", "<event id=""7"" />"}, lstDone)
    End Sub

End Class
