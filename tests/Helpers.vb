Imports System.IO
Imports log4net.Appender

''' <summary>
''' Shared helpers for the tests: one in-memory log4net appender, a path into the example samples,
''' and fresh temporary files.
''' </summary>
Module Helpers

    ''' <summary>
    ''' Lazy configures log4net only on first use, so every test logs to this one appender.
    ''' </summary>
    Private ReadOnly _Log As New Lazy(Of MemoryAppender)(Function()
                                                            Dim appender As New MemoryAppender
                                                            log4net.Config.BasicConfigurator.Configure(appender)
                                                            Return appender
                                                        End Function)

    ''' <summary>
    ''' What the parts logged through log4net.
    ''' </summary>
    Public ReadOnly Property Log As MemoryAppender
        Get
            Return _Log.Value
        End Get
    End Property

    Public Function Logged(ByVal text As String) As Boolean
        ' Matches by substring of the message text.
        Return Log.GetEvents().Any(Function(e) CStr(e.MessageObject).Contains(text))
    End Function

    Public Function SamplePath(ByVal ParamArray parts As String()) As String
        ' Four levels up from the test binaries, then into example/samples.
        Return Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "samples"}.Concat(parts).ToArray())
    End Function

    Public Function TempFile(ByVal text As String, Optional ByVal name As String = "file.xml") As FileInfo
        ' A fresh GUID directory per call lets files share the default name without clashing.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As New FileInfo(Path.Combine(dir, name))
        IO.File.WriteAllText(file.FullName, text)
        Return file
    End Function

End Module
