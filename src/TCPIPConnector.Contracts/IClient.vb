''' <summary>
''' Contract for a client that connects to a port and sends typed string messages, either one-way or
''' as requests that return a string reply.
''' </summary>
Public Interface IClient

    Sub Connect(ByVal Port As Integer, Optional ByVal HostAddress As String = "", Optional ByVal TimeOut As Integer = 0, Optional ByVal readTimeout As Integer = -1)

    Sub SendMessage(Type As Integer, ByVal Data As String)

    Function SendRequest(ByVal Type As Integer, ByVal Data As String) As String

    Sub Dispose()


End Interface
