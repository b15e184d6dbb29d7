''' <summary>
''' A command for a worker's DoWork.
''' </summary>
Public Class Message
  Implements IMessage

  ''' <summary>
  ''' Only the command ID is required; isRequest defaults to False and workerID to 0. The read-only
  ''' properties fix all three at construction.
  ''' </summary>
  Public Sub New(ByVal commandID As Integer, Optional ByVal isRequest As Boolean = False, Optional ByVal workerID As Integer = 0)
    Me.CommandID = commandID
    Me.IsRequest = isRequest
    Me.WorkerID = workerID
  End Sub

  Public ReadOnly Property WorkerID As Integer Implements IMessage.WorkerID
  Public ReadOnly Property CommandID As Integer Implements IMessage.CommandID
  Public ReadOnly Property IsRequest As Boolean Implements IMessage.IsRequest
End Class
