''' <summary>
''' An exception for a message queue that is not set or does not exist; it carries the queue's name,
''' which is Nothing when no queue was assigned.
''' </summary>
Public Class MessageQueueNotFoundException
  Inherits Exception

  Public Sub New(ByVal message As String, ByVal queueName As String)
    MyBase.New(message)
    _queueName = queueName
  End Sub
  Public Sub New(ByVal message As String, ByVal innerException As Exception, _
    ByVal queueName As String)
    MyBase.New(message, innerException)
    _queueName = queueName
  End Sub
  Private _queueName As String
  Public ReadOnly Property QueueName() As String
    Get
      Return _queueName
    End Get
  End Property

End Class
