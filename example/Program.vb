Imports System.IO

' The example host: one subcommand a job, each prints what the job returned.
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example <job> <args>  (see README.md)")
            Return 2
        End If
        Try
            Select Case args(0).ToLower
                Case "config" : RunConfig(args)
                Case Else
                    Console.WriteLine("unknown job: " & args(0))
                    Return 2
            End Select
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.GetType.Name & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ' config <file> <section> <key> [type]
    Sub RunConfig(ByVal args As String())
        Dim reader As New ConfigReader.Reader(New FileInfo(args(1)), Sub(ex) Console.WriteLine("handler: " & ex.Message))
        If args.Length > 4 Then
            Dim t As Type = Type.GetType("System." & args(4), True, True)
            Dim getValue = GetType(ConfigReader.Contracts.IConfigReader).GetMethods.First(Function(m) m.Name = "GetValue" AndAlso m.IsGenericMethod).MakeGenericMethod(t)
            Dim fallback As Object = If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            Dim value As Object = getValue.Invoke(reader, New Object() {args(2), args(3), fallback})
            Console.WriteLine(args(3) & " = " & CStr(value) & " (" & t.Name & ")")
        Else
            Console.WriteLine(args(3) & " = " & reader.GetValue(args(2), args(3), "(default)"))
        End If
    End Sub

End Module
