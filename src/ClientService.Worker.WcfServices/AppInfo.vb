Imports System.IO

Namespace AppInfo.FS
    Friend NotInheritable Class Info
        ''' <summary>
        ''' The folder of the running assembly.
        ''' </summary>
        Public Shared ReadOnly Property DirectoryPath As String = Path.GetDirectoryName(GetType(Info).Assembly.Location)
    End Class
End Namespace
