Imports log4net
Imports ObjectFactory.Contracts

''' <summary>
''' Resolves through the factory that the host last handed in.
''' </summary>
Public NotInheritable Class ServiceLocator

  Private Shared _Factory As IObjectFactory

  Public Shared Sub Resolve(ByVal factory As IObjectFactory)
    _Factory = factory
  End Sub

  Public Shared Function Resolve(Of T)(ByVal name As String, ByVal args As Object()) As T
    Return _Factory.Resolve(Of T)(name, args)
  End Function

  ''' <summary>
  ''' As Resolve, and a failure is written to the log before it is rethrown.
  ''' </summary>
  Public Shared Function ResolveWithLog(Of T)(ByVal log As ILog, ByVal name As String, ByVal args As Object()) As T
    Try
      Return Resolve(Of T)(name, args)
    Catch ex As Exception
      log.Error("Could not resolve " & GetType(T).FullName & " (" & name & ")", ex)
      Throw
    End Try
  End Function

End Class
