Imports System.IO
Imports ConfigReader
Imports Xunit

''' <summary>
''' Exercises Reader over a config file or an XmlDocument, whose sections sit under
''' configuration/sections as add elements with name, value and Type attributes. Covered are string
''' and typed lookups, the default on failure, reports to the error handler, Reload and the
''' per-section caches.
''' </summary>
Public Class ConfigReaderTests

    ''' <summary>
    ''' Writes the sections inside the fixed wrapper, into a new temp file or over the given one, so
    ''' a test can change a file the reader already holds.
    ''' </summary>
    Private Shared Function WriteConfig(ByVal sections As String, Optional ByVal file As FileInfo = Nothing) As FileInfo
        If file Is Nothing Then file = New FileInfo(Path.GetTempFileName())
        IO.File.WriteAllText(file.FullName, "<configuration><sections>" & sections & "</sections></configuration>")
        Return file
    End Function

    <Fact>
    Public Sub ReadsStringAndTypedValuesAndFallsBackToTheDefault()
        Dim errors As New List(Of String)
        Dim reader As New Reader(WriteConfig("<Service><add name='Name' value='Svc' Type='string'/><add name='Port' value='8512' Type='int32'/><add name='Big' value='9000000000' Type='long'/></Service>"), Sub(ex) errors.Add(ex.Message))

        ' The key is asked for as "name" but written as 'Name', so the lookup must ignore case.
        Assert.Equal("Svc", reader.GetValue("Service", "name", "x"))
        Assert.Equal(8512, reader.GetValue(Of Integer)("Service", "Port", 0))
        Assert.Equal(9000000000L, reader.GetValue(Of Long)("Service", "Big", 0L))
        Assert.Empty(errors)
        Assert.Equal("x", reader.GetValue("Service", "Missing", "x"))
        Assert.Equal(7, reader.GetValue(Of Integer)("Service", "Missing", 7))
        ' Each of the two missing-key lookups returned its default and reported one error, the
        ' first naming the key.
        Assert.Equal(2, errors.Count)
        Assert.Contains("Missing", errors(0))
    End Sub

    <Fact>
    Public Sub ReloadServesTheNewFile()
        Dim file = WriteConfig("<A><add name='k' value='1' Type='int32'/></A>")
        Dim reader As New Reader(file)
        Assert.Equal("1", reader.GetValue("A", "k", ""))
        Assert.Equal(1, reader.GetValue(Of Integer)("A", "k", 0))
        WriteConfig("<A><add name='k' value='2' Type='int32'/></A>", file)
        ' Both the string and the typed read must show the rewritten value after Reload.
        reader.Reload()
        Assert.Equal("2", reader.GetValue("A", "k", ""))
        Assert.Equal(2, reader.GetValue(Of Integer)("A", "k", 0))
    End Sub

    <Fact>
    Public Sub EachCacheHoldsTheSectionLastReadForIt()
        Dim reader As New Reader(WriteConfig("<A><add name='k' value='1' Type='int32'/></A><B><add name='k' value='2' Type='int32'/></B>"))
        Assert.Equal("1", reader.GetValue("A", "k", ""))
        ' Reading a missing section in between must not disturb what A returns, and switching to B
        ' must not keep serving A's values.
        Assert.Empty(reader.GetValues("Nowhere"))
        Assert.Equal("1", reader.GetValue("A", "k", ""))
        Assert.Equal(1, reader.GetValue(Of Integer)("A", "k", 0))
        Assert.Equal("2", reader.GetValue("B", "k", ""))
        Assert.Equal(2, reader.GetValue(Of Integer)("B", "k", 0))
    End Sub

    <Fact>
    Public Sub AReaderOfADocumentReportsWhatIsMissing()
        Dim errors As New List(Of Exception)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<configuration><sections><S><add name='k' value='v'/></S></sections></configuration>")
        Dim reader As New Reader(doc, Sub(ex) errors.Add(ex))
        Assert.Equal("d", reader.GetValue("S", "missing", "d"))
        Assert.Empty(reader.GetValues("Nowhere"))
        Assert.Equal(5, reader.GetValue(Of Integer)("Nowhere", "k", 5))
        ' Three lookups on a reader built from a document give four reports, and none of them may
        ' be a NullReferenceException.
        Assert.Equal(4, errors.Count)
        Assert.DoesNotContain(errors, Function(ex) TypeOf ex Is NullReferenceException)
    End Sub

    <Fact>
    Public Sub BadValuesAndMissingSectionsReachTheHandler()
        Dim errors As New List(Of String)
        Dim reader As New Reader(WriteConfig("<S><add name='n' value='abc' Type='int32'/><add name='u' value='1' Type='nosuchtype'/><add name='k' value='1' Type='string'/><add name='k' value='2' Type='string'/></S>"), Sub(ex) errors.Add(ex.Message))
        Assert.Equal(5, reader.GetValue(Of Integer)("S", "n", 5))
        ' One typed read of the unparseable 'abc' returns the default 5, and by then three errors
        ' have been reported.
        Assert.Equal(3, errors.Count)
        ' With the key k written twice, the later value wins.
        Assert.Equal("2", reader.GetValue("S", "k", ""))
        Assert.Empty(reader.GetValues("Nowhere"))
        Assert.Contains("Nowhere", errors.Last)
        Assert.Throws(Of FileNotFoundException)(Function() New Reader(New FileInfo("/nonexistent/x.config")))
    End Sub

End Class
