' Holds command options for ICmdOptions: Enabled is fixed when the object is built and is
' read-only, while RunConfig, MustEdit and Verify are plain settable flags.
Imports ClientService.Contracts


Public Class Options
    Implements ICmdOptions

    Dim _enabled As Boolean = Nothing
    Sub New(enabled As Boolean)
        _enabled = enabled
    End Sub
    Public ReadOnly Property Enabled As Boolean Implements ICmdOptions.Enabled
        Get
            Return _enabled
        End Get
    End Property
    Public Property RunConfig As Boolean Implements ICmdOptions.RunConfig
    Public Property MustEdit As Boolean Implements ICmdOptions.MustEdit
    Public Property Verify As Boolean Implements ICmdOptions.Verify

End Class
