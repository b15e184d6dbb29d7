' Contract for a pluggable worker. RunBeforeInit gets the factory, config file, logger and command
' options. Initialize gets the worker's name, type and global settings, IsInit reports its state,
' and RunAfterInit takes no input. DoWork then handles one message at a time.
Imports System.IO
Imports log4net
Imports ObjectFactory.Contracts

Public Interface IServiceWorker
  ReadOnly Property Name As String
  ReadOnly Property Type As Integer
  ReadOnly Property IsInit As Boolean
  Function RunBeforeInit(ByVal factory As IObjectFactory, ByVal configFile As FileInfo, ByVal log As ILog, ByVal cmdOptions As ICmdOptions) As Boolean
  Sub Initialize(ByVal Name As String, ByVal Type As Integer, ByVal Factory As IObjectFactory, ByVal ConfigFile As FileInfo, ByVal GlobalSettings As ISettings)
  Function RunAfterInit() As Boolean
  ''' <summary>
  ''' Data is ByRef, so the worker can hand back a replacement string through the caller's variable.
  ''' </summary>
  Sub DoWork(ByVal Message As IMessage, ByRef Data As String)
End Interface
