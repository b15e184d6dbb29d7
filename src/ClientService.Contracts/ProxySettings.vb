' Holds proxy and service connection settings and turns them into a Base64 string and back.
' Setting ProxyUrl also fills in HostName and Port, parsed through the exUri subclass of Uri.
' Serialize writes the whole object with a BinaryFormatter. Deserialize reverses it through a
' binder that accepts only ProxySettings and types assignable to it. While decoding, under a
' shared lock, it hooks AssemblyResolve so that assembly requests fall back to the plain assembly
' name.
Imports System.IO
Imports System
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' BinaryFormatter rejects types without this attribute, and it writes every private field of the
''' instance into the payload.
''' </summary>
<Serializable()> _
Public Class ProxySettings
  Implements IProxySettings
#Region "Interface"
  ''' <summary>
  ''' One lock object shared by all instances, so concurrent Deserialize calls take turns and the
  ''' AssemblyResolve handler is attached by only one of them at a time.
  ''' </summary>
  Private Shared ReadOnly ReSerializeByAnotherAppDomain As Object = New Object

#End Region 'Serialize Methods


  Private _ProxyUrl As String = String.Empty
  Public Property ProxyUrl() As String Implements IProxySettings.ProxyUrl
    Get
      Return _ProxyUrl
    End Get
    Set(ByVal value As String)
      ' The raw string is kept even when it cannot be parsed, so the getter returns exactly what
      ' was set.
      _ProxyUrl = value
      ' If the URL parses, its host and port replace HostName and Port. If it doesn't (empty,
      ' relative or Nothing), the exception is swallowed and the earlier HostName and Port stay.
      ' An absolute http URL with port 8080 gives Port 8080, and with no port it gives the scheme
      ' default 80.
      Try
        Dim uriTemp As New exUri(value)
        _HostName = uriTemp.Host.ToString
        _Port = uriTemp.Port
      Catch
      End Try
    End Set
  End Property

  Private _HostName As String = String.Empty
  Public Property HostName() As String Implements IProxySettings.HostName
    Get
      Return _HostName
    End Get
    Set(ByVal value As String)
      _HostName = value
    End Set
  End Property

  ''' <summary>
  ''' Stays 80 until it is set directly or derived from a parsed ProxyUrl.
  ''' </summary>
  Private _Port As Integer = 80
  Public Property Port() As Integer Implements IProxySettings.Port
    Get
      Return _Port
    End Get
    Set(ByVal value As Integer)
      _Port = value
    End Set
  End Property

  Private _UseDefaultCredentials As Boolean
  Public Property UseDefaultCredentials() As Boolean Implements IProxySettings.UseDefaultCredentials
    Get
      Return _UseDefaultCredentials
    End Get
    Set(ByVal value As Boolean)
      _UseDefaultCredentials = value
    End Set
  End Property

  Private _UseProxyCredentials As Boolean
  Public Property UseProxyCredantials() As Boolean Implements IProxySettings.UseProxyCredantials
    Get
      Return _UseProxyCredentials
    End Get
    Set(ByVal value As Boolean)
      _UseProxyCredentials = value
    End Set
  End Property

  Private _DomainName As String
  Public Property DomainName() As String Implements IProxySettings.DomainName
    Get
      Return _DomainName
    End Get
    Set(ByVal value As String)
      _DomainName = value
    End Set
  End Property

  Private _UserName As String
  Public Property UserName() As String Implements IProxySettings.UserName
    Get
      Return _UserName
    End Get
    Set(ByVal value As String)
      _UserName = value
    End Set
  End Property

  Private _PassWord As String
  Public Property PassWord() As String Implements IProxySettings.PassWord
    Get
      Return _PassWord
    End Get
    Set(ByVal value As String)
      _PassWord = value
    End Set
  End Property

  Private _Version As String
  Public Property Version() As String Implements IProxySettings.Version
    Get
      Return _Version
    End Get
    Set(ByVal value As String)
      _Version = value
    End Set
  End Property

  Private _ServiceUrl As String
  Public Property ServiceUrl() As String Implements IProxySettings.ServiceUrl
    Get
      Return _ServiceUrl
    End Get
    Set(ByVal value As String)
      _ServiceUrl = value
    End Set
  End Property

  Private _ServiceName As String
  Public Property ServiceName() As String Implements IProxySettings.ServiceName
    Get
      Return _ServiceName
    End Get
    Set(ByVal value As String)
      _ServiceName = value
    End Set
  End Property
  Private _ServicePort As Integer
  Public Property ServicePort() As Integer Implements IProxySettings.ServicePort
    Get
      Return _ServicePort
    End Get
    Set(ByVal value As Integer)
      _ServicePort = value
    End Set
  End Property

  Private _CryptKey As String
  Public Property CryptKey() As String Implements IProxySettings.CryptKey
    Get
      Return _CryptKey
    End Get
    Set(ByVal value As String)
      _CryptKey = value
    End Set
  End Property

  Private _WillSave As Boolean
  Public Property WillSave() As Boolean Implements IProxySettings.WillSave
    Get
      Return _WillSave
    End Get
    Set(ByVal value As Boolean)
      _WillSave = value
    End Set
  End Property

  Public Function Serialize() As String Implements IProxySettings.Serialize
    Try
      ' The graph is serialized into memory and Base64-encoded so it can travel as a plain string,
      ' which Deserialize expects as its input.
      Using ms As New MemoryStream
        Dim formatter As New BinaryFormatter
        formatter.Serialize(ms, Me)
        Return Convert.ToBase64String(ms.ToArray)

      End Using
    Catch
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Fires when the runtime cannot find an assembly by its full name. A request such as "Foo,
  ''' Culture=neutral" has the short name "Foo", which differs, so "Foo" is loaded into the sender's
  ''' domain. A bare "Foo" already equals its short name, so Nothing is returned to avoid retrying
  ''' the same name.
  ''' </summary>
  Private Shared Function ResolveAssemblyEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
    Dim assemblyName As New AssemblyName(args.Name)
    If assemblyName.Name = args.Name Then
      Return Nothing
    Else
      Return DirectCast(sender, AppDomain).Load(assemblyName.Name)
    End If
  End Function

  Private Shared Function DeserializeByAnotherAppDomain(ByVal formatter As BinaryFormatter, ByVal st As Stream) As Object
    ' The handler is attached only for the length of this one call, and Finally removes it even
    ' when Deserialize throws, so it never stays attached to the process-wide event.
    SyncLock ReSerializeByAnotherAppDomain
      Try
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblyEventHandler
        Return formatter.Deserialize(st)
      Finally
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblyEventHandler
      End Try
    End SyncLock
  End Function

  Public Shared Function Deserialize(ByVal serStr As String) As ProxySettings
    Try
      Using ms As New MemoryStream
        Dim data As Byte() = Convert.FromBase64String(serStr)
        ' Write leaves the stream at its end, so the Position reset below is needed or the
        ' formatter would read nothing.
        ms.Write(data, 0, data.Length)
        Dim formatter As New BinaryFormatter
        ' Every type in the payload goes through this binder before it is created.
        formatter.Binder = New ProxySettingsBinder
        ms.Position = 0
        Return DirectCast(DeserializeByAnotherAppDomain(formatter, ms), ProxySettings)

      End Using
    Catch
      Throw
    End Try
  End Function

  Private NotInheritable Class ProxySettingsBinder
    Inherits SerializationBinder

    ''' <summary>
    ''' The exact ProxySettings name maps straight to this type. Any other name is resolved with its
    ''' assembly and kept only if it is ProxySettings or derives from it. Anything else, including
    ''' names that don't resolve, throws SerializationException and stops the decoding.
    ''' </summary>
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
      If typeName = GetType(ProxySettings).FullName Then Return GetType(ProxySettings)
      Dim boundType As Type = Type.GetType(typeName & ", " & assemblyName, False)
      If boundType IsNot Nothing AndAlso GetType(ProxySettings).IsAssignableFrom(boundType) Then Return boundType
      Throw New SerializationException("Unexpected type in serialized proxy settings: " & typeName)
    End Function
  End Class

#Region "IDisposable Support"
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Only records that Dispose ran; the class releases nothing.
    disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class

''' <summary>
''' Used by the ProxyUrl setter for its Host and Port. Its constructor throws for strings that are
''' not absolute URIs.
''' </summary>
Public Class exUri
  Inherits Uri
  Public Sub New(ByVal uriString As String)
    MyBase.New(uriString)
  End Sub

  Public Overrides Function ToString() As String
    Return String.Format("{0}{1}:{2}{3}", "http://", Me.Host, Me.Port, LocalPath)
  End Function
End Class
