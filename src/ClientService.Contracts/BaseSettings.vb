Imports ConfigReader.Contracts

''' <summary>
''' The settings behind ISettings, read through a config reader.
''' </summary>
Public MustInherit Class BaseSettings
  Implements ISettings

  Protected _ConfigReader As IConfigReader

  Public Event AfterReload() Implements ISettings.AfterReload

  Public Overridable Property ServicePort As Integer Implements ISettings.ServicePort

  Public Overridable ReadOnly Property ServiceName As String Implements ISettings.ServiceName

  ''' <summary>
  ''' Reloads the config file and tells the listeners.
  ''' </summary>
  Public Sub Reload() Implements ISettings.Reload
    _ConfigReader.Reload()
    RaiseEvent AfterReload()
  End Sub

  ''' <summary>
  ''' The value of the property with that name, or DefaultValue where there is none.
  ''' </summary>
  Public Function GetValue(ByVal PropertyName As String, ByVal DefaultValue As String) As Object Implements ISettings.GetValue
    Dim info As Reflection.PropertyInfo = Me.GetType().GetProperty(PropertyName)
    If info Is Nothing Then Return DefaultValue
    Return info.GetValue(Me, Nothing)
  End Function

End Class
