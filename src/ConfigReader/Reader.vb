Imports System.Xml
Imports System.IO
Imports ConfigReader.Contracts

Public Class Reader
    Implements Contracts.IConfigReader, Contracts.IConfigReaderGeneric, IDisposable

#Region " Data Members "

    ''' <summary>
    ''' The FileInfo for the config file
    ''' </summary>
    Private mConfigFile As FileInfo = Nothing

    ''' <summary>
    ''' The XML Document the config file is located in...
    ''' </summary>
    Private mXmlDocument As XmlDocument = Nothing

    ''' <summary>
    ''' Caching variable for the name of the section
    ''' </summary>
    Private mCacheSection As String = String.Empty

    ''' <summary>
    ''' Caching variable for the name of the section held by the typed values
    ''' </summary>
    Private mTupledCacheSection As String = String.Empty

    ''' <summary>
    ''' Caching variable for the name of the identifying column...
    ''' </summary>
    Private mStrIdentifier As String = "name"

    ''' <summary>
    ''' Caching for the return values
    ''' </summary>
    Private mStrValueCollections As IDictionary(Of String, String) = Nothing

    ''' <summary>
    ''' The Value Collections when working with object
    ''' </summary>
    Private mTupledValueCollections As Dictionary(Of String, Tuple(Of Object, Type)) = Nothing

    ''' <summary>
    ''' The error hander to use when reporting a problem...
    ''' </summary>
    Private _exHandler As IConfigReader.ExceptionHandler = Nothing

    ''' <summary>
    ''' The Dispose monitor
    ''' </summary>
    Private disposedValue As Boolean

#End Region

#Region " Constructors & Deconstructors "

    Public Sub New(ByVal configFile As FileInfo)
        ' FileInfo constructors throw FileNotFoundException for a missing file and load the
        ' document at once.
        If (Not configFile.Exists) Then
            Throw New FileNotFoundException
        Else
            Me.mConfigFile = configFile
            Me.Reload()
        End If
    End Sub

    ''' <summary>
    ''' XmlDocument constructors leave mConfigFile as Nothing, so Reload needs a FileInfo
    ''' constructor and the messages then name no file.
    ''' </summary>
    Public Sub New(ByVal configFile As XmlDocument)
        Me.mXmlDocument = configFile
    End Sub

    Public Sub New(ByVal configFile As FileInfo, ByVal exceptionHandler As IConfigReader.ExceptionHandler)
        If (Not configFile.Exists) Then
            Throw New FileNotFoundException
        Else
            Me.mConfigFile = configFile
            Me._exHandler = exceptionHandler
            Me.Reload()
        End If
    End Sub

    Public Sub New(ByVal configFile As XmlDocument, ByVal exceptionHandler As IConfigReader.ExceptionHandler)
        Me.mXmlDocument = configFile
        Me._exHandler = exceptionHandler
    End Sub

    Public Sub New(ByVal configFile As FileInfo, ByVal Identifier As String)
        If (Not configFile.Exists) Then
            Throw New FileNotFoundException
        Else
            ' The identifier names the attribute holding each entry's key; it defaults to
            ' "name".
            Me.mStrIdentifier = Identifier
            Me.mConfigFile = configFile
            Me.Reload()
        End If
    End Sub

    Public Sub New(ByVal configFile As XmlDocument, ByVal Identifier As String)
        Me.mStrIdentifier = Identifier
        Me.mXmlDocument = configFile
    End Sub

    Public Sub New(ByVal configFile As FileInfo, ByVal Identifier As String, ByVal exceptionHandler As IConfigReader.ExceptionHandler)
        If (Not configFile.Exists) Then
            Throw New FileNotFoundException
        Else
            Me.mStrIdentifier = Identifier
            Me.mConfigFile = configFile
            Me._exHandler = exceptionHandler
            Me.Reload()
        End If
    End Sub

    Public Sub New(ByVal configFile As XmlDocument, ByVal Identifier As String, ByVal exceptionHandler As IConfigReader.ExceptionHandler)
        Me.mStrIdentifier = Identifier
        Me.mXmlDocument = configFile
        Me._exHandler = exceptionHandler
    End Sub

#End Region

#Region " IConfigReader Implementation "

    ''' <summary>
    ''' Get the mConfigFile
    ''' </summary>
    Public ReadOnly Property ConfigFile() As FileInfo Implements IConfigReader.ConfigFile
        Get
            Return Me.mConfigFile
        End Get
    End Property

    ''' <summary>
    ''' Set the Exception Handler
    ''' </summary>
    Public WriteOnly Property ExHandler As IConfigReader.ExceptionHandler Implements IConfigReader.ExHandler
        Set(value As IConfigReader.ExceptionHandler)
            Me._exHandler = value
        End Set
    End Property

    ''' <summary>
    ''' Reload the Config File
    ''' </summary>
    Public Sub Reload() Implements IConfigReader.Reload
        ' The cached value collections are cleared, so the next read comes from the new file.
        Me.mStrValueCollections = Nothing
        Me.mTupledValueCollections = Nothing
        Me.SetupXmlReader()
    End Sub

    ''' <summary>
    ''' Load the Config File
    ''' </summary>
    Private Sub SetupXmlReader()
        Try
            ' The new document is assigned before Load, so a failed load leaves an empty
            ' document in place, not the previous one.
            Me.mXmlDocument = New XmlDocument
            Me.mXmlDocument.Load(Me.mConfigFile.FullName)
        Catch ex As Exception
            ' Rethrows with the original stack; load errors go to the caller, not to the
            ' exception handler.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Get the Section
    ''' </summary>
    Public Function GetSection(ByVal section As String) As XmlNode Implements IConfigReader.GetSection
        ' The root must hold a "sections" element whose children are the sections; names
        ' compare case-insensitively through ToLower.
        Return (From sections As Object In Me.mXmlDocument.DocumentElement.SelectSingleNode("sections").ChildNodes Where sections.Name.ToLower = section.ToLower Select sections).FirstOrDefault
    End Function

    Private Sub HandleException(ByVal ex As Exception)
        ' With no handler set, problems are dropped silently and callers only see defaults or
        ' empty collections.
        If (Me._exHandler IsNot Nothing) Then
            Me._exHandler.Invoke(ex)
        End If
    End Sub

    ''' <summary>
    ''' Type names match .NET type names in lower case, e.g. "int32", "datetime", "int16",
    ''' "single"; "integer" and "long" are read as Int32 and Int64 too. An empty or unknown name
    ''' sets errored and hands back the raw string.
    ''' </summary>
    Private Function GetEnumeratedObject(ByVal TypeNameString As String, ByVal value As String, ByRef errored As Boolean) As Object

        Dim reVal As Object = Nothing

        Select Case TypeNameString.ToLower
            Case GetType(Boolean).Name.ToLower : errored = Not Boolean.TryParse(value, reVal)
            Case GetType(Byte).Name.ToLower : errored = Not Byte.TryParse(value, reVal)
            Case GetType(Char).Name.ToLower : errored = Not Char.TryParse(value, reVal)
            ' Date, number and TimeSpan parsing follow the current culture, so the same file
            ' can parse differently on another machine.
            Case GetType(Date).Name.ToLower : errored = Not Date.TryParse(value, reVal)
            Case GetType(Decimal).Name.ToLower : errored = Not Decimal.TryParse(value, reVal)
            Case GetType(Double).Name.ToLower : errored = Not Double.TryParse(value, reVal)
            Case GetType(Guid).Name.ToLower : errored = Not Guid.TryParse(value, reVal)
            Case GetType(Short).Name.ToLower : errored = Not Short.TryParse(value, reVal)
            Case GetType(Integer).Name.ToLower, "integer" : errored = Not Integer.TryParse(value, reVal)
            Case GetType(Long).Name.ToLower, "long" : errored = Not Long.TryParse(value, reVal)
            Case GetType(SByte).Name.ToLower : errored = Not SByte.TryParse(value, reVal)
            Case GetType(Single).Name.ToLower : errored = Not Single.TryParse(value, reVal)
            Case GetType(String).Name.ToLower : errored = False : reVal = value
            Case GetType(TimeSpan).Name.ToLower : errored = Not TimeSpan.TryParse(value, reVal)
            Case GetType(UShort).Name.ToLower : errored = Not UShort.TryParse(value, reVal)
            Case GetType(UInteger).Name.ToLower : errored = Not UInteger.TryParse(value, reVal)
            Case GetType(ULong).Name.ToLower : errored = Not ULong.TryParse(value, reVal)
            ' Only absolute URIs are accepted; a relative path sets errored.
            Case GetType(Uri).Name.ToLower : errored = Not Uri.TryCreate(value, UriKind.Absolute, reVal)
            Case Else : errored = True : reVal = value
        End Select

        Return reVal

    End Function

    ''' <summary>
    ''' Get the Value
    ''' </summary>
    ''' <param name="element">
    ''' The xml element to extract from
    ''' </param>
    Private Function GetValue(ByVal element As XmlElement, ByVal identifier As String) As String

        Try
            ' Attribute names compare case-insensitively.
            Dim reVal As XmlAttribute = (From att As XmlAttribute In element.Attributes Where att.Name.ToLower = identifier.ToLower Select att).FirstOrDefault
            If (reVal IsNot Nothing) Then
                Return reVal.Value
            Else
                ' A missing attribute gives String.Empty, so entries without the identifier
                ' attribute all share the key "".
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Get the Values
    ''' </summary>
    ''' <param name="section">
    ''' The section to extract from
    ''' </param>
    Public Function GetValues(ByVal section As String) As Dictionary(Of String, String) Implements IConfigReader.GetValues

        ' Or evaluates both sides, so a Nothing section throws here even on the first call.
        ' The cache is rebuilt only when empty or when the last section read here differs,
        ' found or not.
        If (Me.mStrValueCollections Is Nothing) Or (Not Me.mCacheSection = section.ToLower) Then
            Me.mStrValueCollections = New Dictionary(Of String, String)

            Dim node As XmlNode = Me.GetSection(section)
            Me.mCacheSection = section.ToLower

            If (node IsNot Nothing) Then
                For Each xNode As XmlNode In node.ChildNodes
                    If (TypeOf xNode Is XmlElement) Then
                        Dim name As String = Me.GetValue(CType(xNode, XmlElement), Me.mStrIdentifier)
                        Dim CValue As String = Me.GetValue(DirectCast(xNode, XmlElement), "value")
                        ' A later element with the same name replaces the earlier one; keys
                        ' differing only in case are both kept.
                        If mStrValueCollections.ContainsKey(name) Then : Me.mStrValueCollections.Remove(name) : End If
                        Me.mStrValueCollections.Add(name, CValue)
                    End If
                Next
            Else
                ' A missing section is reported through the handler rather than thrown, and
                ' the caller gets an empty collection.
                Me.HandleException(New ArgumentException("The Section: " & section & " could not be found in the document " & Me.mConfigFile?.FullName & "."))
            End If

        End If

        ' The cached dictionary itself is returned, so a caller that changes it changes what
        ' later calls see.
        Return Me.mStrValueCollections

    End Function

    ''' <summary>
    ''' Get the Value
    ''' </summary>
    ''' <param name="section">The section to extract from</param>
    ''' <param name="key">The identifier for the variable</param>
    ''' <param name="default">The default value</param>
    ''' <returns>Returns the a string type object</returns>
    Public Function GetValue(ByVal section As String, ByVal key As String, ByVal [default] As String) As String Implements IConfigReader.GetValue

        Try

            ' First throws when the key is absent; the catch below turns that and any other
            ' error into the default.
            Return (From value As KeyValuePair(Of String, String) In Me.GetValues(section) Where value.Key.ToLower = key.ToLower() Select value).First.Value

        Catch ex As Exception
            Me.HandleException(New ArgumentException(String.Format("The identifier {0} does not exist in the config file {1}... returning the default value {2}.", key, Path.GetFileName(Me.mConfigFile?.FullName), [default])))
            Return [default]
        End Try

    End Function

    Public Function GetValuesString(ByVal Section As String) As Dictionary(Of String, String)
        Return Me.GetValues(Section)
    End Function

    ''' <summary>
    ''' Get the Values
    ''' </summary>
    Public Function IConfigReaderGeneric_GetValues(ByVal section As String) As Dictionary(Of String, Tuple(Of Object, Type)) Implements IConfigReaderGeneric.GetValues

        Try

            ' Same cache rule as the string version, with a section name of its own.
            If (Me.mTupledValueCollections Is Nothing) Or (Not Me.mTupledCacheSection = section.ToLower) Then
                Me.mTupledValueCollections = New Dictionary(Of String, Tuple(Of Object, Type))

                Dim node As XmlNode = Me.GetSection(section)
                Me.mTupledCacheSection = section.ToLower

                If (node IsNot Nothing) Then
                    For Each xNode As XmlNode In node.ChildNodes
                        If (TypeOf xNode Is XmlElement) Then

                            Dim name As String
                            Dim value As Object
                            Dim t As String
                            Dim errored As Boolean = False

                            'Retrieve the Name / DataType / Value
                            name = Me.GetValue(CType(xNode, XmlElement), Me.mStrIdentifier)
                            t = Me.GetValue(CType(xNode, XmlElement), "Type")
                            Dim strvalue As String = Me.GetValue(CType(xNode, XmlElement), "value")

                            value = GetEnumeratedObject(t, strvalue, errored)

                            ' Values that fail conversion are reported and left out, so a
                            ' later typed lookup of that key returns its default.
                            If Not errored Then

                                ' Stores the runtime type of the parsed value, e.g. Int32 for
                                ' type "int32" with value "42".
                                Dim tuple_value As Tuple(Of Object, Type) = New Tuple(Of Object, Type)(value, value.GetType)

                                'Before we actually add data to the Value Collection lets make sure there is'nt any duplicated variables... if there is we'll just remove the old one
                                ' Basically we'll replace the old one with a new one !
                                If Me.mTupledValueCollections.ContainsKey(name) Then : Me.mTupledValueCollections.Remove(name) : End If
                                Me.mTupledValueCollections.Add(name, tuple_value)

                            Else

                                Me.HandleException(New ArgumentException(String.Format("The value: {0} specified with the Key: {1} is formatted incorrectly and cannot be converted to the expected DataType: {2}.", name, Path.GetFileName(Me.mConfigFile?.FullName), strvalue)))

                            End If

                        End If
                    Next
                Else
                    ' Raised inside the Try, so it reaches the handler below and the method
                    ' still returns the fresh empty collection.
                    Throw New ArgumentException("The Section: " & section & " could not be found in the document " & Path.GetFileName(Me.mConfigFile?.FullName) & ".")
                End If

            End If

        Catch ex As Exception
            Me.HandleException(ex)
        End Try


        Return Me.mTupledValueCollections

    End Function

    ''' <summary>
    ''' Get the Value
    ''' </summary>
    ''' <typeparam name="T">The Type of Value that we should expect</typeparam>
    ''' <param name="section">The section to extract from</param>
    ''' <param name="key">The identifier for the variable</param>
    ''' <param name="default">The default value</param>
    ''' <returns>Returns the value as the generic type that was declared</returns>
    Public Function GetValue(Of T)(ByVal section As String, ByVal key As String, ByVal [default] As T) As T Implements IConfigReader.GetValue

        Try

            ' When the key is missing, FirstOrDefault yields a default KeyValuePair whose
            ' Value is Nothing, which routes to the throw below and then to the default.
            Dim val As Tuple(Of Object, Type) = (From value As KeyValuePair(Of String, Tuple(Of Object, Type)) In IConfigReaderGeneric_GetValues(section) Where value.Key.ToLower = key.ToLower Select value).FirstOrDefault.Value

            If (val IsNot Nothing) Then
                ' A value that cannot convert to T throws into the catch below and yields the
                ' default.
                Return CType(val.Item1, T)
            Else
                Throw New Exception(String.Format("The identifier {0} does not exist in the config file {1}... returning the default value.", key, Path.GetFileName(Me.mConfigFile?.FullName)))
            End If

        Catch ex As Exception
            If (Me._exHandler IsNot Nothing) Then
                Me._exHandler.Invoke(ex)
            End If
            Return [default]
        End Try

    End Function

#End Region

#Region " IDisposable Implementation "

    ''' <summary>
    ''' Dispose
    ''' </summary>
    ''' <param name="disposing">
    ''' Whether disposing or not
    ''' </param>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' After Dispose the document is gone and any lookup that reaches GetSection
                ' throws.
                Me.mXmlDocument = Nothing
            End If
        End If
        ' Marked disposed on every call, so repeated Dispose calls are harmless.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Dispose Resources
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
