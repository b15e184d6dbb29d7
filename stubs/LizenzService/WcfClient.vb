' Stand-in for the licence web service client and the remote licence server behind it: an
' in-process responder that records each request and answers from what it was sent; a test can
' make it answer an error instead. As a licence server stand-in it never hands out a licence number.
Imports System.Net

Namespace LizenzService.Contracts
    Public Interface IWCFClient
        ReadOnly Property Responder As LizenzService.Core.Responder
    End Interface
End Namespace

Namespace LizenzService.Core

    Public Class WcfClient
        Implements LizenzService.Contracts.IWCFClient

        Public Sub New(ByVal url As String, ByVal aesKey As String, ByVal credential As NetworkCredential, ByVal useProxy As Boolean, ByVal connectTimeout As TimeSpan, ByVal sendTimeout As TimeSpan)
            Responder = New Responder(New Uri(url))
        End Sub

        Public ReadOnly Property Responder As Responder Implements LizenzService.Contracts.IWCFClient.Responder
    End Class

    Public Class Responder
        Private ReadOnly _Url As Uri
        Private ReadOnly _Answers As New Dictionary(Of String, String)

        Public Sub New(ByVal url As Uri)
            _Url = url
        End Sub

        ''' <summary>
        ''' Set by a test to make the server fail: SendRequest then answers "Err:" and this text.
        ''' </summary>
        Public Property Failure As String

        ''' <summary>
        ''' Answers at once: the request type and the data it was sent.
        ''' </summary>
        Public Function SendRequest(ByVal type As Integer, ByVal data As String) As String
            If Failure IsNot Nothing Then Return "Err:" & Failure
            Return type & ":" & data
        End Function

        ''' <summary>
        ''' Records a request for a service method and returns its id; Response(id) gives its answer.
        ''' </summary>
        Public Function Request(ByVal connectionId As Integer, ByVal service As String, ByVal method As String) As String
            Return Record(String.Join("|", connectionId, _Url.AbsolutePath & service, method))
        End Function

        Public Function Request2(ByVal connectionId As Integer, ByVal service As String, ByVal method As String, ByVal message As String) As String
            Return Record(String.Join("|", connectionId, _Url.AbsolutePath & service, method, message))
        End Function

        Private Function Record(ByVal answer As String) As String
            Dim id As String = Guid.NewGuid().ToString("N")
            _Answers(id) = answer
            Return id
        End Function

        ''' <summary>
        ''' The answer to the request with that id, or String.Empty while there is none.
        ''' </summary>
        Public Function Response(ByVal id As String) As String
            Dim answer As String = String.Empty
            _Answers.TryGetValue(id, answer)
            Return answer
        End Function

        Public Function GetLicenceNumber() As String
            Throw New UnauthorizedAccessException("The licence server stand-in hands out no licence number.")
        End Function
    End Class

End Namespace
