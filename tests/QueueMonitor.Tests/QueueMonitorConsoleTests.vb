Imports System.IO
Imports System.Linq
Imports System.Messaging
Imports QueueMonitor.Messaging
Imports SharedObjects
Imports Xunit

Public Class QueueMonitorConsoleTests
    <Fact>
    Public Sub ConsoleAnswersEachSearchRequest()
        ' The request queue takes the fixed name the example client sends to, while the reply
        ' queue gets a random name.
        Dim requestQueue As MessageQueue = NewQueue("myrequestqueue")
        Dim responseQueue As MessageQueue = NewQueue()
        Dim start As New ProcessStartInfo("mono", """" & _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QueueMonitorConsole.exe") & """")
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        ' Passing the test's MSMQ_ROOT lets the child process see the same queue store as the
        ' test.
        start.EnvironmentVariables("MSMQ_ROOT") = Root
        Dim program As Process = Process.Start(start)
        Try
            ' Searches share one process and run in order, and each expects names in the order
            ' given; "jefferson" in lower case still finds both Jeffersons, and department 0 with
            ' no names finds no one.
            Assert.Equal({"Jones Indiana", "Anderson Loni", "Anderson Gillian"}, _
                Search(program, requestQueue, responseQueue, 654, Nothing, Nothing))
            Assert.Equal({"Jefferson George", "Jefferson Thomas"}, _
                Search(program, requestQueue, responseQueue, 0, "jefferson", ""))
            Assert.Equal({"Jones Brandon"}, Search(program, requestQueue, responseQueue, 322, "Jones", Nothing))
            Assert.Equal({"Washington George"}, _
                Search(program, requestQueue, responseQueue, 0, "Washington", "George"))
            Assert.Empty(Search(program, requestQueue, responseQueue, 0, Nothing, Nothing))
        Finally
            ' Killing the process in Finally keeps the console program from outliving a failed
            ' assertion.
            program.Kill()
        End Try
    End Sub

    ' Sends a request as the example client does; checks that the reply answers it and gives its names.
    Private Function Search(ByVal program As Process, ByVal requestQueue As MessageQueue, _
        ByVal responseQueue As MessageQueue, ByVal department As Integer, ByVal lastName As String, _
        ByVal firstName As String) As String()
        Dim request As New EmployeeSearchRequest With _
            {.Department = department, .LastName = lastName, .FirstName = firstName}
        MSMQQueueMonitor.SendMessageToQueue(requestQueue, request, responseQueue)
        ' Receive waits up to 30 seconds and throws if no reply comes.
        Dim reply As Message = responseQueue.Receive(TimeSpan.FromSeconds(30))
        Dim line As String
        ' Console output is skipped up to the "Message: " line; the rest of that line must equal
        ' the reply's CorrelationId.
        Do
            line = program.StandardOutput.ReadLine()
        Loop Until line.StartsWith("Message: ")
        Assert.Equal("EmployeeSearchResults", reply.Label)
        Assert.Equal(line.Substring("Message: ".Length), reply.CorrelationId)
        ' Cast(Of Employee) is needed because the results are enumerated without a type, and
        ' Select requires a typed sequence.
        Return CType(reply.Body, EmployeeSearchResults).Cast(Of Employee)() _
            .Select(Function(emp) emp.LastName & " " & emp.FirstName).ToArray()
    End Function
End Class
