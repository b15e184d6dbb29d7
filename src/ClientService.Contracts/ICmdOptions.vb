''' <summary>
''' Command-line switches: a read-only Enabled flag plus settable RunConfig, MustEdit and Verify.
''' </summary>
Public Interface ICmdOptions
  ReadOnly Property Enabled() As Boolean
  Property RunConfig() As Boolean
  Property MustEdit() As Boolean
  Property Verify() As Boolean
End Interface
