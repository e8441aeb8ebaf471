Imports System.Messaging
Imports System.Threading
Imports QueueMonitor.Messaging
Imports SharedObjects
Imports Xunit

Public Class MSMQQueueMonitorTests
    <Fact>
    Public Sub MonitorRaisesMessageFoundForATargetLabelAndTakesTheMessages()
        Dim queue As MessageQueue = NewQueue()
        Dim found As Message = Nothing
        Dim signal As New ManualResetEvent(False)
        ' TargetLabels is a comma-separated list, and the results message sent first has a label
        ' that is not in it, so only the request should raise MessageFound.
        Dim monitor As New MSMQQueueMonitor With {.Queue = queue, .TargetLabels = "Other,EmployeeSearchRequest"}
        ' The handler sets the event so that the test can wait with a timeout instead of polling.
        AddHandler monitor.MessageFound, Sub(message As Message)
                                             found = message
                                             signal.Set()
                                         End Sub
        MSMQQueueMonitor.SendMessageToQueue(queue, New EmployeeSearchResults)
        MSMQQueueMonitor.SendMessageToQueue(queue, New EmployeeSearchRequest With {.LastName = "Jones"})
        ' Both messages are queued before monitoring starts, so the monitor must pick up messages
        ' that are already waiting.
        monitor.StartMonitoring()
        Try
            Assert.True(monitor.Running)
            Assert.True(signal.WaitOne(10000))
            Assert.Equal("Jones", CType(found.Body, EmployeeSearchRequest).LastName)
            ' An empty queue shows that the monitor also removed the results message whose label
            ' did not match, rather than leaving it.
            Assert.True(monitor.QueueIsEmpty)
        Finally
            ' Stopping in Finally keeps a failed assertion from leaving the monitor running.
            monitor.StopMonitoring()
        End Try
        Assert.False(monitor.Running)
    End Sub

    <Fact>
    Public Sub QueueIsEmptyTellsWhetherAMessageWaits()
        Dim queue As MessageQueue = NewQueue()
        Dim monitor As New MSMQQueueMonitor With {.Queue = queue}
        ' A queue from NewQueue starts empty, and one send is enough to change QueueIsEmpty while
        ' the monitor is not running.
        Assert.True(monitor.QueueIsEmpty)
        MSMQQueueMonitor.SendMessageToQueue(queue, New EmployeeSearchRequest)
        Assert.False(monitor.QueueIsEmpty)
    End Sub

    <Fact>
    Public Sub MissingQueueRaisesMessageQueueNotFoundException()
        Dim monitor As New MSMQQueueMonitor
        ' With no Queue set, the exception has a Nothing QueueName; with a queue path that was
        ' never created, it carries that queue's name.
        Assert.Null(Assert.Throws(Of MessageQueueNotFoundException)(Function() monitor.QueueIsEmpty).QueueName)
        monitor.Queue = New MessageQueue(".\" & Guid.NewGuid().ToString("N"))
        Assert.Equal(monitor.Queue.QueueName, _
            Assert.Throws(Of MessageQueueNotFoundException)(Function() monitor.QueueIsEmpty).QueueName)
        Assert.Throws(Of MessageQueueNotFoundException)(Sub() monitor.StartMonitoring())
    End Sub

    <Fact>
    Public Sub SendMessageToQueueCarriesDataLabelAndReplyDetails()
        Dim queue As MessageQueue = NewQueue()
        Dim responseQueue As MessageQueue = NewQueue()
        ' The fourth argument becomes the CorrelationId, and the label comes from the body's type
        ' name.
        MSMQQueueMonitor.SendMessageToQueue(queue, New EmployeeSearchRequest With {.Department = 654}, _
            responseQueue, "request-id")
        ' A zero timeout means Receive does not wait, so the message must already be queued when
        ' SendMessageToQueue returns.
        Dim message As Message = queue.Receive(TimeSpan.Zero)
        Assert.Equal(654, CType(message.Body, EmployeeSearchRequest).Department)
        Assert.Equal("EmployeeSearchRequest", message.Label)
        Assert.Equal("request-id", message.CorrelationId)
        Assert.Equal(responseQueue.Path, message.ResponseQueue.Path)
    End Sub
End Class
