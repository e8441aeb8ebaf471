Imports System.IO
Imports System.Messaging

' Every test runs in one fresh MSMQ_ROOT, each on queues of its own.
Friend Module TestQueues
    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "msmq-tests-" & Guid.NewGuid().ToString("N"))

    Friend Function NewQueue(Optional ByVal name As String = Nothing) As MessageQueue
        Environment.SetEnvironmentVariable("MSMQ_ROOT", Root)
        Dim queue As MessageQueue = MessageQueue.Create(".\" & If(name, Guid.NewGuid().ToString("N")))
        queue.Formatter = New BinaryMessageFormatter
        Return queue
    End Function
End Module
