''' <summary>
''' Converts XML object nodes to and from strings in an ETransferFormat, and encrypts or decrypts
''' plain strings.
''' </summary>
Public Interface ICodec
    Function EncryptString(ByVal Str As String) As String
    Function DecryptString(ByVal Str As String) As String
    Function Encode(ByVal ObjectType As IActivator.EObjectType, ByVal ObjectNode As System.Xml.XmlElement, ByVal Format As IActivator.ETransferFormat) As String
    ''' <summary>
    ''' ObjType is ByRef, so Decode can hand back an object type with the element, the counterpart
    ''' of Encode's ObjectType argument.
    ''' </summary>
    Function Decode(ByVal Buffer As String, ByVal Format As IActivator.ETransferFormat, ByRef ObjType As IActivator.EObjectType) As System.Xml.XmlElement
End Interface
