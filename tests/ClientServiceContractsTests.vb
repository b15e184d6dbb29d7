Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports ClientService.Contracts
Imports Xunit

''' <summary>
''' Checks ProxySettings: the host and port taken from its URL, a Serialize/Deserialize round trip
''' that keeps every field, and how unparseable URLs and foreign text are handled.
''' </summary>
Public Class ClientServiceContractsTests

    <Fact>
    Public Sub ProxySettingsRoundTripThroughSerialize()
        Dim ps As New ProxySettings With {.ProxyUrl = "http://proxy.local:3128/", .UseProxyCredantials = True, .UserName = "bob", .PassWord = "pw"}
        Assert.Equal("proxy.local", ps.HostName)
        Assert.Equal(3128, ps.Port)

        Dim back As ProxySettings = ProxySettings.Deserialize(ps.Serialize())
        Assert.Equal("http://proxy.local:3128/", back.ProxyUrl)
        Assert.Equal("proxy.local", back.HostName)
        Assert.Equal(3128, back.Port)
        Assert.True(back.UseProxyCredantials)
        Assert.Equal("bob", back.UserName)
        Assert.Equal("pw", back.PassWord)
    End Sub

    <Fact>
    Public Sub UnparseableUrlKeepsHostAndPort()
        Dim ps As New ProxySettings With {.ProxyUrl = "not a url"}
        Assert.Equal(String.Empty, ps.HostName)
        ' A URL that does not parse leaves the host empty and the port at 80, while exUri, given a
        ' valid URL, gives it back unchanged from ToString.
        Assert.Equal(80, ps.Port)
        Assert.Equal("http://h:81/p", New exUri("http://h:81/p").ToString())
    End Sub

    <Fact>
    Public Sub DeserializeRejectsForeignText()
        Assert.Throws(Of FormatException)(Function() ProxySettings.Deserialize("not base64!"))
        Using ms As New MemoryStream
            Dim formatter As New BinaryFormatter
            formatter.Serialize(ms, New List(Of String) From {"x"})
            ' Valid base64 of some other serialized object is refused with SerializationException
            ' rather than cast; text that is not base64 fails earlier, with FormatException.
            Assert.Throws(Of SerializationException)(Function() ProxySettings.Deserialize(Convert.ToBase64String(ms.ToArray())))
        End Using
    End Sub

End Class
