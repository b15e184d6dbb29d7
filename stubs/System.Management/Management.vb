' Stand-in for System.Management (WMI), which is a Windows service and which Mono's own assembly
' does not implement: the members WMIScanner calls, answering WQL from an XML repository file of
' namespaces, classes and instances. The environment variable WMI_REPOSITORY gives its path:
'   <wmi><namespace name="root"><namespace name="CIMV2"><class name="Win32_BIOS">
'     <instance><property name="Name" value="..."/></instance></class></namespace></namespace></wmi>
' Only this machine is served; a scope for another host is refused as an unreachable host.
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace System.Management

    ''' <summary>
    ''' Serves WMI from the XML repository file. ManagementScope.Connect reloads that file on every
    ''' call and walks its namespace elements by the scope path, matching names without regard to
    ''' case. ManagementObjectSearcher.Get and ManagementClass.GetInstances both start there, then
    ''' read class and instance elements into ManagementObject property lists.
    ''' </summary>
    Public Class ManagementException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ConnectionOptions
        Public Property Username As String
        Public Property Password As String
    End Class

    Public Class ManagementPath
        Public ReadOnly Property Path As String
        Public Sub New(ByVal path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class ObjectQuery
        Public ReadOnly Property QueryString As String
        Public Sub New(ByVal query As String)
            QueryString = query
        End Sub
    End Class

    Public Class WqlObjectQuery
        Inherits ObjectQuery
        Public Sub New(ByVal query As String)
            MyBase.New(query)
        End Sub
    End Class

    Public Class ManagementScope
        Private ReadOnly _Path As String

        Public Sub New(ByVal path As String)
            _Path = path
        End Sub

        ''' <summary>
        ''' The options are ignored, so the user name and password never take effect, unlike
        ''' System.Management, which passes them when connecting to a remote host.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal options As ConnectionOptions)
            _Path = path
        End Sub

        ''' <summary>
        ''' The repository's namespace element for this scope's path.
        ''' </summary>
        Friend Function Connect() As XmlElement
            Dim path As String = _Path.Replace("/", "\")
            If path.StartsWith("\\") Then
                Dim host As String = path.Substring(2).Split("\"c)(0)
                If host <> "." AndAlso Not host.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ManagementException("The RPC server is unavailable: " & host)
                End If
                path = path.Substring(3 + host.Length)
            End If
            Dim doc As New XmlDocument
            doc.Load(Environment.GetEnvironmentVariable("WMI_REPOSITORY"))
            Dim node As XmlElement = doc.DocumentElement
            For Each part As String In path.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
                node = node.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.Name = "namespace" AndAlso e.GetAttribute("name").Equals(part, StringComparison.OrdinalIgnoreCase))
                If node Is Nothing Then Throw New ManagementException("Invalid namespace: " & _Path)
            Next
            Return node
        End Function
    End Class

    Public Class PropertyData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
        Friend Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class ManagementObject
        Public ReadOnly Property Properties As New List(Of PropertyData)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Dim found As PropertyData = Properties.FirstOrDefault(Function(p) p.Name.Equals(propertyName, StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ManagementException("Not found: " & propertyName)
                Return found.Value
            End Get
        End Property
    End Class

    Public Class ManagementClass
        Inherits ManagementObject

        Private ReadOnly _Scope As ManagementScope
        Private ReadOnly _Path As ManagementPath

        Friend Sub New()
        End Sub

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As Object)
            _Scope = scope
            _Path = path
        End Sub

        ''' <summary>
        ''' The instances of the class; those of __Namespace are the scope's child namespaces.
        ''' </summary>
        Public Function GetInstances() As ManagementObjectCollection
            Dim node As XmlElement = _Scope.Connect()
            If _Path.Path = "__Namespace" Then
                Return New ManagementObjectCollection(node.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.Name = "namespace").Select(Function(e) Instance(New ManagementObject, "Name", e.GetAttribute("name"))))
            End If
            Return New ManagementObjectSearcher(_Scope, New ObjectQuery("select * from " & _Path.Path)).Get()
        End Function

        Friend Shared Function Instance(ByVal obj As ManagementObject, ByVal name As String, ByVal value As Object) As ManagementObject
            obj.Properties.Add(New PropertyData(name, value))
            Return obj
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly _Objects As List(Of ManagementObject)

        Friend Sub New(ByVal objects As IEnumerable(Of ManagementObject))
            _Objects = objects.ToList()
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(_Objects.GetEnumerator())
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Class ManagementObjectEnumerator
            Implements IEnumerator, IDisposable

            Private _Inner As List(Of ManagementObject).Enumerator

            Friend Sub New(ByVal inner As List(Of ManagementObject).Enumerator)
                _Inner = inner
            End Sub

            Public ReadOnly Property Current As ManagementObject
                Get
                    Return _Inner.Current
                End Get
            End Property

            Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
                Get
                    Return _Inner.Current
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Return _Inner.MoveNext()
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                Throw New NotSupportedException()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly _Scope As ManagementScope
        Private ReadOnly _Query As ObjectQuery

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        Public Sub New(ByVal query As String)
            Me.New(New ManagementScope("root\cimv2"), New ObjectQuery(query))
        End Sub

        Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
            _Scope = scope
            _Query = query
        End Sub

        Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery, ByVal options As Object)
            Me.New(scope, query)
        End Sub

        ''' <summary>
        ''' Runs "SELECT names FROM class"; "meta_class" gives the class definitions.
        ''' </summary>
        Public Function [Get]() As ManagementObjectCollection
            ' Only a bare SELECT list FROM class is accepted: a WHERE clause or any other WQL
            ' makes this stub throw ManagementException, whereas WMI runs such queries.
            Dim wql As Match = Regex.Match(_Query.QueryString, "^\s*select\s+(.+?)\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If Not wql.Success Then Throw New ManagementException("Invalid query: " & _Query.QueryString)
            Dim node As XmlElement = _Scope.Connect()
            Dim classes = node.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.Name = "class")
            Dim className As String = wql.Groups(2).Value
            If className.Equals("meta_class", StringComparison.OrdinalIgnoreCase) Then
                Return New ManagementObjectCollection(classes.Select(Function(e) ManagementClass.Instance(New ManagementClass, "__CLASS", e.GetAttribute("name"))))
            End If
            Dim found As XmlElement = classes.FirstOrDefault(Function(e) e.GetAttribute("name").Equals(className, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ManagementException("Invalid class: " & className)
            Dim names As String() = wql.Groups(1).Value.Split(","c).Select(Function(n) n.Trim()).ToArray()
            Dim result As New List(Of ManagementObject)
            For Each instance As XmlElement In found.SelectNodes("instance")
                Dim obj As New ManagementObject
                For Each prop As XmlElement In instance.SelectNodes("property")
                    If names(0) = "*" OrElse names.Contains(prop.GetAttribute("name"), StringComparer.OrdinalIgnoreCase) Then
                        ' Every value is the attribute text, or Nothing where the attribute is
                        ' missing, unlike WMI, which gives values typed by their CIM type, such as
                        ' UInt64 or Boolean.
                        ManagementClass.Instance(obj, prop.GetAttribute("name"), If(prop.HasAttribute("value"), prop.GetAttribute("value"), Nothing))
                    End If
                Next
                result.Add(obj)
            Next
            Return New ManagementObjectCollection(result)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class ManagementDateTimeConverter
        ''' <summary>
        ''' DMTF text, yyyymmddHHMMSS.mmmmmm followed by the offset in minutes (+060), to local time.
        ''' </summary>
        Public Shared Function ToDateTime(ByVal dmtfDate As String) As Date
            Dim dmtf As Match = Regex.Match(dmtfDate, "^(\d{14})\.(\d{6})([+-]\d{3})$")
            If Not dmtf.Success Then Throw New ArgumentOutOfRangeException(NameOf(dmtfDate))
            Dim stamp As Date = Date.ParseExact(dmtf.Groups(1).Value, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture).AddTicks(CLng(dmtf.Groups(2).Value) * 10)
            Return New DateTimeOffset(stamp, TimeSpan.FromMinutes(CInt(dmtf.Groups(3).Value))).LocalDateTime
        End Function
    End Class

End Namespace
