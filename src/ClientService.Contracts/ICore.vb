' Core service contract: Initialize takes the run mode, a port-finding delegate and command
' options. It exposes the loaded settings, object factory, config file and common documents
' folder, and raises OnCanceledByError with the failing exception. It also sends requests to a
' port for a client file, checks a controller, and offers number-base and hex string conversions.
Imports ObjectFactory.Contracts

Public Interface ICore
  Event OnCanceledByError(ex As Exception)
  ReadOnly Property ConfigFile As IO.FileInfo
  ReadOnly Property Factory As IObjectFactory

  ''' <summary>
  ''' The PortFinder delegate receives an ISettings and returns the port number to use.
  ''' </summary>
  Function Initialize(ByVal runAsService As Boolean, ByVal portFinder As ISettings.PortFinder, ByVal cmdOptions As ICmdOptions) As Boolean
  Function CheckController(ByVal serviceName As String, ByVal fileName As String) As Boolean
  Sub SendRequestExtern(ByVal port As Integer, ByVal clientFile As IO.FileInfo)
  Sub SendRequestIntern(ByVal port As Integer, ByVal clientFile As IO.FileInfo)
  ReadOnly Property Settings() As ISettings
  Function NumToAlphaNum(ByVal lNum As Long, ByVal iSystem As Integer) As String
  Function AlphaToNum(ByVal AlphaNum As String, ByVal iSystem As Integer) As Long
  Function StringFromHex(ByVal HexStr As String) As String
  Function HexFromString(ByVal Str As String) As String
  Function RepairHex(ByVal hexStr As String) As String
  ReadOnly Property CommonDocuments As IO.DirectoryInfo

  Sub Dispose()

End Interface
