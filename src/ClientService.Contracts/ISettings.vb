''' <summary>
''' Reloadable settings source that raises AfterReload, looks values up by name with a default, and
''' carries the service port and name.
''' </summary>
Public Interface ISettings
  Sub Reload()
  Event AfterReload()
  Delegate Function PortFinder(ByVal settings As ISettings) As Integer
  Function GetValue(ByVal PropertyName As String, ByVal DefaultValue As String) As Object
  Property ServicePort As Integer
  ReadOnly Property ServiceName As String
End Interface
