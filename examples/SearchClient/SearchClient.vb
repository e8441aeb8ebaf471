Imports SharedObjects
Imports QueueMonitor.Messaging
Imports System.Messaging

' Sends one EmployeeSearchRequest to the console program and prints the employees it finds.
' Arguments: department, last name, first name (0 or "" for none).
Module SearchClient
    Sub Main(ByVal args() As String)
        Dim requestQueue As New MessageQueue(".\myrequestqueue")
        Dim responseQueue As New MessageQueue(".\myresponsequeue")
        Dim request As New EmployeeSearchRequest
        Dim results As EmployeeSearchResults
        Dim emp As Employee

        ' Only the reply queue is created when it is absent; the request queue is opened as it
        ' stands.
        If Not MessageQueue.Exists(responseQueue.Path) Then
            MessageQueue.Create(responseQueue.Path)
        End If
        ' The reply queue needs the binary formatter so that the body it receives can be cast back
        ' to EmployeeSearchResults below.
        requestQueue.Formatter = New BinaryMessageFormatter
        responseQueue.Formatter = New BinaryMessageFormatter

        ' Fewer than three arguments throws IndexOutOfRangeException, and a department that is not
        ' numeric makes CInt throw.
        request.Department = CInt(args(0))
        request.LastName = args(1)
        request.FirstName = args(2)
        ' Passing responseQueue as the reply address tells the receiver where to send the results.
        MSMQQueueMonitor.SendMessageToQueue(requestQueue, request, responseQueue)

        ' Receive waits at most ten seconds and throws MessageQueueException if no reply arrives,
        ' so results is never Nothing here.
        results = CType(responseQueue.Receive(New TimeSpan(0, 0, 10)).Body, EmployeeSearchResults)
        For Each emp In results
            Console.WriteLine(emp.EmployeeID & " " & emp.Department & " " & emp.LastName & " " & emp.FirstName)
        Next
        Console.WriteLine(results.Count & " employee(s) found")
    End Sub
End Module
