Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Threading
Imports System
Imports System.Messaging

<System.Drawing.ToolboxBitmap(GetType(MSMQQueueMonitor), "queuemonitor.bmp")> _
Public Class MSMQQueueMonitor
  Inherits System.ComponentModel.Component

#Region " Component Designer generated code "

  ''' <summary>
  ''' Runs the parameterless constructor first, then adds the component to the given designer
  ''' container so that the container disposes it along with its other components.
  ''' </summary>
  Public Sub New(ByVal Container As System.ComponentModel.IContainer)
    MyClass.New()

    'Required for Windows.Forms Class Composition Designer support
    Container.Add(Me)
  End Sub

  Public Sub New()
    MyBase.New()

    'This call is required by the Component Designer.
    InitializeComponent()

  End Sub

  'Component overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Only an explicit dispose releases the designer's component container; the base class is told
    ' to dispose in both cases.
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Component Designer
  'It can be modified using the Component Designer.  Do not modify it
  'using the code editor.

  <DebuggerStepThrough()> Private Sub InitializeComponent()
    components = New System.ComponentModel.Container()
  End Sub

#End Region

  ''' <summary>
  ''' The worker thread that StartMonitoring creates; StopMonitoring aborts it and clears this
  ''' field.
  ''' </summary>
  Private _thread As Thread
  Private _queue As System.Messaging.MessageQueue
  ''' <summary>
  ''' Polled by the worker loop after each peek; setting it True makes the loop end within about one
  ''' second.
  ''' </summary>
  Private _cancel As Boolean
  Private _running As Boolean

  Private Const MSGQUEUENOTFOUND As String = "Message  queue not found"
  Private Const MSGQUEUENOTSET As String = "Message  queue has not been set"
  Private Const MSGLABELSNOTSET As String = "Target labels have not been set"

  <Description("Message queue to monitor")> _
  Public Property Queue() As MessageQueue
    Get
      Return _queue
    End Get
    Set(ByVal Value As MessageQueue)
      _queue = Value
    End Set
  End Property
  ''' <summary>
  ''' Designer serialization hook: the queue is written to generated code only once one has been
  ''' assigned.
  ''' </summary>
  Private Function ShouldSerializeQueue() As Boolean
    Return Not (IsNothing(_queue))
  End Function
  <Browsable(False)> _
  Public ReadOnly Property Running() As Boolean
    Get
      Return _running
    End Get
  End Property

  Public Sub StartMonitoring()
    Dim filter As MessagePropertyFilter
    Dim myTSS As ThreadStart
    ' A second call while running does nothing; all checks throw on the caller's thread before any
    ' worker exists, and both a missing queue and an unset queue report MSGQUEUENOTSET.
    If Not _running Then
      If Not (IsNothing(_queue)) AndAlso _
        MessageQueue.Exists(_queue.Path) Then
        If IsNothing(_targetLabels) Then
          Throw New InvalidOperationException(MSGLABELSNOTSET)
        End If
        myTSS = New ThreadStart(AddressOf Start)
        _thread = New Thread(myTSS)
        _thread.Name = "Queue Monitor"
        _running = True
        _cancel = False
        ' SetAll makes every message property readable on later reads, so MessageFound handlers
        ' see the label, body, correlation id and the rest; it is set before the worker starts
        ' reading.
        filter = New MessagePropertyFilter
        With filter
          .SetAll()
        End With
        _queue.MessageReadPropertyFilter = filter
        _thread.Start()
      Else
        Throw New MessageQueueNotFoundException(MSGQUEUENOTSET, Nothing)
      End If
    End If
  End Sub
  <Browsable(False)> _
  Public ReadOnly Property QueueIsEmpty() As Boolean
    Get
      If Not (IsNothing(_queue)) Then
        If System.Messaging.MessageQueue.Exists(_queue.Path) Then
          Try
            ' A zero timeout makes Peek return at once; the IOTimeout error it raises on an empty
            ' queue maps to True, and any other queue error is rethrown.
            _queue.Peek(TimeSpan.Zero)
            Return False
          Catch ex As MessageQueueException
            If ex.MessageQueueErrorCode = MessageQueueErrorCode.IOTimeout Then
              Return True
            Else
              Throw ex
            End If
          End Try
        Else
          Throw New MessageQueueNotFoundException(MSGQUEUENOTFOUND, _
            _queue.QueueName)
        End If
      Else
        Throw New MessageQueueNotFoundException(MSGQUEUENOTSET, Nothing)
      End If
    End Get
  End Property
  ''' <summary>
  ''' Worker loop: each Peek waits up to one second, and a timeout only leads back to the _cancel
  ''' check; any other queue error is rethrown and ends the thread.
  ''' </summary>
  Private Sub Start()
    Dim i As Integer
    Dim msg As Message
    Dim found As Boolean
    If Not (IsNothing(_queue)) Then
      If System.Messaging.MessageQueue.Exists(_queue.Path) Then
        While Not _cancel
          Try
            msg = _queue.Peek(New TimeSpan(0, 0, 1))
            If Not (IsNothing(msg)) Then
              found = False
              ' Labels are compared case-insensitively with each comma-separated entry, untrimmed;
              ' with targets "order,invoice" a message labelled "Order" matches at i = 0, while
              ' "order, invoice" would need the label " invoice" for the second entry.
              For i = 0 To _targetLabels.Split(","c).Length - 1
                If msg.Label.ToLower.Equals(_targetLabels.Split(","c)(i).ToLower) Then
                  found = True
                  ' Receive takes the peeked message off the queue; copying the queue's formatter
                  ' lets handlers read Body, and the event runs on this worker thread.
                  msg = _queue.Receive(MessageQueueTransactionType.None)
                  msg.Formatter = _queue.Formatter
                  RaiseEvent MessageFound(msg)
                End If
              Next
              ' A message that no target label matches would stay at the head and block the rest.
              If Not found Then
                _queue.Receive(MessageQueueTransactionType.None)
              End If
            End If
          Catch ex As MessageQueueException
            If ex.MessageQueueErrorCode <> _
              MessageQueueErrorCode.IOTimeout Then
              Throw ex
            End If
          End Try
        End While
      Else
        Throw New MessageQueueNotFoundException(MSGQUEUENOTFOUND, _
          _queue.QueueName)
      End If
    Else
      Throw New MessageQueueNotFoundException(MSGQUEUENOTSET, Nothing)
    End If
    ' Reached only when a cancel request ends the loop.
    _running = False
  End Sub

  Public Sub StopMonitoring()
    Try
      ' Sleeping 200 ms gives the loop a chance to see the flag before Abort; if no worker was
      ' started, the Abort call throws and is swallowed, leaving _cancel True until the next
      ' StartMonitoring resets it.
      _cancel = True
      With _thread
        Thread.Sleep(200)
        .Abort()
      End With
      _thread = Nothing
      _running = False
      _cancel = False
    Catch ex As Exception
    End Try
  End Sub

  Private _targetLabels As String
  <Description _
    ("Comma-separated string of labels to match the message label to")> _
    Public Property TargetLabels() As String
    Get
      Return _targetLabels
    End Get
    Set(ByVal Value As String)
      _targetLabels = Value
    End Set
  End Property
  Private Function ShouldSerializeTargetLabels() As Boolean
    Return Not (IsNothing(_targetLabels))
  End Function

  ''' <summary>
  ''' The label is set to the runtime type name of data, so sending an Order instance yields label
  ''' "Order", which a monitor matches when "Order" is in its TargetLabels; origID, when given,
  ''' becomes the CorrelationId that ties a reply to its request.
  ''' </summary>
  Public Shared Sub SendMessageToQueue(ByVal queue As MessageQueue, _
    ByVal data As Object, Optional ByVal responseQueue As MessageQueue = Nothing, _
    Optional ByVal origID As String = Nothing)
    Dim msg As New Message(data)
    With msg
      .UseEncryption = True
      .Formatter = queue.Formatter
      .EncryptionAlgorithm = _
        System.Messaging.EncryptionAlgorithm.Rc2
      If Not (IsNothing(origID)) Then
        .CorrelationId = origID
      End If
      .ResponseQueue = responseQueue
      .Label = data.GetType.Name
      .Priority = System.Messaging.MessagePriority.Normal
    End With
    queue.Send(msg)
  End Sub

  ''' <summary>
  ''' Raised on the monitor's worker thread, once for each target entry that matches a message's
  ''' label.
  ''' </summary>
  Public Event MessageFound(ByVal message As System.Messaging.Message)

End Class
