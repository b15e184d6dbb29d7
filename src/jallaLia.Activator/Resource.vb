''' <summary>
''' The texts of Resources.resx, read through Resources.
''' </summary>
Friend Module Resource

    ''' <summary>
    ''' Each property looks up the resource with its own name on every call, using the manager and
    ''' culture from GetResourceManager and GetCulture, so a culture change takes effect on the next
    ''' read.
    ''' </summary>
    Friend ReadOnly Property com_Activator_2 As String
        Get
            Return GetResourceManager().GetString("com_Activator_2", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_4 As String
        Get
            Return GetResourceManager().GetString("com_Activator_4", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_5 As String
        Get
            Return GetResourceManager().GetString("com_Activator_5", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_6 As String
        Get
            Return GetResourceManager().GetString("com_Activator_6", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_7 As String
        Get
            Return GetResourceManager().GetString("com_Activator_7", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_8 As String
        Get
            Return GetResourceManager().GetString("com_Activator_8", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_9 As String
        Get
            Return GetResourceManager().GetString("com_Activator_9", GetCulture())
        End Get
    End Property

    Friend ReadOnly Property com_Activator_10 As String
        Get
            ' ResourceManager.GetString returns Nothing when no resource has this name, so a
            ' missing key gives Nothing and does not raise an exception.
            Return GetResourceManager().GetString("com_Activator_10", GetCulture())
        End Get
    End Property
End Module
