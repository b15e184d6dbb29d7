''' <summary>
''' Contract for a server started on a port that raises events for received typed messages, with
''' Data passed ByRef, and for errors.
''' </summary>
Public Interface IServer

    Event RecievedMessage(ByVal Type As Integer, ByRef Data As String)

    Event CanceledByError(ByVal ex As Exception)

    Sub Start(ByVal Port As Integer)

    Sub Stopp()

    Sub Dispose()


End Interface
