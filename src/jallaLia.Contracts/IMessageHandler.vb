''' <summary>
''' Exposes an OnMessage event and a Publish method, both carrying a message, its type and a source
''' string.
''' </summary>
Public Interface IMessageHandler
#Region " Classes & Structures "
    ''' <summary>
    ''' Same names and values as IActivator.EMessageType, so a cast through Integer maps each member
    ''' to its namesake.
    ''' </summary>
    Enum EMessageType
        msgProgress = 1
        msgInfo = 2
        msgWarning = 4
        msgError = 8
    End Enum
#End Region
    Event OnMessage(ByVal MsgType As EMessageType, ByVal Message As String, ByVal Source As String)
    Sub Publish(ByVal Message As String, Optional ByVal MsgType As EMessageType = IMessageHandler.EMessageType.msgError, Optional ByVal Source As String = "")
End Interface
