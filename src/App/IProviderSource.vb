''' <summary>
''' Exposes a single GetProvider call that returns an IStatusReporter to callers.
''' </summary>
Friend Interface IProviderSource

   Function GetProvider() As IStatusReporter
End Interface
