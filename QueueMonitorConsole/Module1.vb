Imports SharedObjects
Imports QueueMonitor.Messaging
Imports System.Messaging

Module Module1
    ''' <summary>
    ''' Raises MessageFound for the messages the monitor picks up from the queue; the handler below
    ''' answers each one with a search result.
    ''' </summary>
    Private WithEvents requestMonitor As MSMQQueueMonitor
    Private requestQueue As New MessageQueue(".\myrequestqueue")
    Private employees As New EmployeeTestCollection
    ''' <summary>
    ''' Decodes request bodies itself. Its binder rejects any type in the stream other than
    ''' EmployeeSearchRequest with a SerializationException, which ends that message's handling
    ''' before any search runs.
    ''' </summary>
    Private requestFormatter As New BinaryFormatter With {.Binder = New SearchRequestBinder}

    Sub Main()
        Console.WriteLine("Starting Queue Monitor")
        Console.WriteLine("Version " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
        ' Replies take this formatter as well, so requests and results travel in the same binary
        ' format.
        requestQueue.Formatter = New BinaryMessageFormatter

        Try
            requestMonitor = New MSMQQueueMonitor()
            With requestMonitor
                .Queue = requestQueue
                .TargetLabels = "EmployeeSearchRequest"
                .StartMonitoring()
            End With
        Catch ex As Exception
            Console.WriteLine(ex.Message & Environment.NewLine & ex.StackTrace)
            ' Waits for console input so the error stays visible before Main returns.
            Console.Read()
        End Try

    End Sub

    Private Sub requestMonitor_MessageFound(ByVal message As System.Messaging.Message) Handles requestMonitor.MessageFound
        ' Reads BodyStream directly rather than message.Body, so requestFormatter and its binder
        ' choose the type, not the queue's formatter.
        Dim searchRequest As EmployeeSearchRequest = CType(requestFormatter.Deserialize(message.BodyStream), EmployeeSearchRequest)
        Dim isMatch As Boolean
        Dim hasCriteria As Boolean
        Dim results As EmployeeSearchResults
        Dim emp As Employee

        Console.WriteLine("Message: " & message.Id)

        If TypeOf (requestQueue.Formatter) Is XmlMessageFormatter Then
            CType(message.Formatter, XmlMessageFormatter).TargetTypes = New Type() {GetType(EmployeeSearchRequest)}
        End If

        results = New EmployeeSearchResults
        ' Each criterion that is set narrows the match. Department counts only above zero, and
        ' names count only when non-empty; names compare case-insensitively. A request with no
        ' criteria leaves isMatch False and returns no employees. For example, Department 3 with
        ' LastName "smith" matches an employee in department 3 named "Smith" but not one in
        ' department 4.
        For Each emp In employees
            isMatch = False
            hasCriteria = False
            If searchRequest.Department > 0 Then
                isMatch = emp.Department = searchRequest.Department
                hasCriteria = True
            End If
            If Not IsNothing(searchRequest.LastName) AndAlso searchRequest.LastName.Length > 0 Then
                If hasCriteria Then
                    isMatch = isMatch And (emp.LastName.ToLower.Equals(searchRequest.LastName.ToLower))
                Else
                    isMatch = emp.LastName.ToLower.Equals(searchRequest.LastName.ToLower)
                End If
                hasCriteria = True
            End If
            If Not IsNothing(searchRequest.FirstName) AndAlso searchRequest.FirstName.Length > 0 Then
                If hasCriteria Then
                    isMatch = isMatch And (emp.FirstName.ToLower.Equals(searchRequest.FirstName.ToLower))
                Else
                    isMatch = emp.FirstName.ToLower.Equals(searchRequest.FirstName.ToLower)
                End If
                hasCriteria = True
            End If
            If isMatch Then
                results.Add(emp)
            End If

        Next
        ' The reply goes to the response queue the sender named, not to requestQueue, and is sent
        ' with the request's Id.
        message.ResponseQueue.Formatter = requestQueue.Formatter
        MSMQQueueMonitor.SendMessageToQueue(message.ResponseQueue, results, Nothing, message.Id)
    End Sub

    ' Lets a request's body make no type but EmployeeSearchRequest.
    Private Class SearchRequestBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Only typeName is checked and assemblyName is ignored, so any stream naming the right
        ''' full type name binds to the local EmployeeSearchRequest.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName <> GetType(EmployeeSearchRequest).FullName Then
                Throw New SerializationException("A search request may not hold " & typeName)
            End If
            Return GetType(EmployeeSearchRequest)
        End Function
    End Class
End Module
