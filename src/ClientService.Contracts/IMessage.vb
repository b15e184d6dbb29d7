''' <summary>
''' Message header naming the target worker and command, and whether it is a request.
''' </summary>
Public Interface IMessage
  ReadOnly Property WorkerID As Integer
  ReadOnly Property CommandID As Integer
  ReadOnly Property IsRequest As Boolean
End Interface
