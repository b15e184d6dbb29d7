''' <summary>
''' The worker's texts are hidden behind numbers; the lookup is not in this repository, so each
''' number stands for itself, as VB does with a bare numeric literal.
''' </summary>
Friend Module StringTable
    Public Function GetString(ByVal id As Integer) As String
        Return id.ToString()
    End Function
End Module
