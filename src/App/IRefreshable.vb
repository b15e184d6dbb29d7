''' <summary>
''' Declares one parameterless Refresh operation, returning nothing, for implementing types.
''' </summary>
Friend Interface IRefreshable
   Sub Refresh()
End Interface
