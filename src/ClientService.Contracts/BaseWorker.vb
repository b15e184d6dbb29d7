Imports System.IO
Imports log4net
Imports ObjectFactory.Contracts

''' <summary>
''' The state every worker plug-in shares; the host reads it through IServiceWorker.
''' </summary>
Public MustInherit Class BaseWorker
  Implements IServiceWorker

  ''' <summary>
  ''' Read through IsInit; derived workers set it during their lifecycle calls.
  ''' </summary>
  Protected _IsInit As Boolean
  Protected _Name As String
  Protected _Type As Integer
  ''' <summary>
  ''' The factory and options a derived worker keeps from its lifecycle calls; this class only
  ''' declares them.
  ''' </summary>
  Protected _Factory As IObjectFactory
  Protected _Options As ICmdOptions

  Public ReadOnly Property Name As String Implements IServiceWorker.Name
    Get
      Return _Name
    End Get
  End Property

  Public ReadOnly Property Type As Integer Implements IServiceWorker.Type
    Get
      Return _Type
    End Get
  End Property

  Public ReadOnly Property IsInit As Boolean Implements IServiceWorker.IsInit
    Get
      Return _IsInit
    End Get
  End Property

  ''' <summary>
  ''' The host calls RunBeforeInit, Initialize and RunAfterInit in that order, then DoWork for each
  ''' message.
  ''' </summary>
  Public MustOverride Function RunBeforeInit(ByVal factory As IObjectFactory, ByVal configFile As FileInfo, ByVal log As ILog, ByVal cmdOptions As ICmdOptions) As Boolean Implements IServiceWorker.RunBeforeInit
  Public MustOverride Sub Initialize(ByVal Name As String, ByVal Type As Integer, ByVal Factory As IObjectFactory, ByVal ConfigFile As FileInfo, ByVal GlobalSettings As ISettings) Implements IServiceWorker.Initialize
  Public MustOverride Function RunAfterInit() As Boolean Implements IServiceWorker.RunAfterInit
  ''' <summary>
  ''' Data is ByRef, so the worker returns its answer by overwriting the caller's string.
  ''' </summary>
  Public MustOverride Sub DoWork(ByVal Message As IMessage, ByRef Data As String) Implements IServiceWorker.DoWork

End Class
