''' <summary>
''' Proxy address and credential choices, service endpoint data, a crypt key and a save flag, with
''' Serialize to a string and Dispose.
''' </summary>
Public Interface IProxySettings
  Inherits IDisposable

  Property ProxyUrl As String
  Property HostName As String
  Property Port As Integer
  Property UseDefaultCredentials As Boolean
  Property UseProxyCredantials As Boolean
  Property DomainName As String
  Property UserName As String
  Property PassWord As String
  Property Version As String
  Property ServiceUrl As String
  Property ServiceName As String
  Property ServicePort As Integer
  Property CryptKey As String
  Function Serialize() As String
  Property WillSave As Boolean
End Interface
