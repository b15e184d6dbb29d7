' Runs WQL queries against the local or a remote root\CIMV2 WMI namespace and reports each
' returned property through the OnProperty event, so the handler can write it into the XmlDocument
' it is given. The constructor chooses the scope: a different host gets a credentialed scope,
' while the local machine leaves MgScope Nothing and queries run with the process's own identity.
' Scan turns a comma-separated property list into a field list plus an optional single name=value
' row filter. It replaces the shared Search searcher on each call and normalises properties whose
' names contain "date". The namespace and class listers swallow ManagementException and return
' whatever was gathered.
Imports System.Management
Imports System.Xml

Public Class WMIScanner
    Implements IDisposable

    ''' <summary>
    ''' Raised once per reported property. Date-named properties arrive as a formatted date string,
    ''' and all others arrive as the raw WMI value.
    ''' </summary>
    Public Event OnProperty(ByVal Doc As XmlDocument, ByVal ClassName As String, ByVal Name As String, ByVal Value As Object)

    Private Disposed As Boolean

    Private MgScope As ManagementScope = Nothing
    ''' <summary>
    ''' Starts as an unbound searcher so that Scan and Dispose can dispose it before any query has
    ''' run. Each Scan replaces it.
    ''' </summary>
    Private Search As ManagementObjectSearcher = New ManagementObjectSearcher()

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal HostName As String, ByVal UserName As String, ByVal PassWord As String)
        MyBase.New()
        Try
            ' The host comparison ignores case. A Nothing HostName throws here, and the exception
            ' is rethrown to the caller.
            If (HostName.ToLower() <> Environment.MachineName.ToLower()) Then
                Dim WMIOptions As New ConnectionOptions
                WMIOptions.Username = UserName
                WMIOptions.Password = PassWord
                Me.MgScope = New ManagementScope("\\" + HostName + "\ROOT\CIMV2", WMIOptions)
            End If

        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Splits on "=" and keys each piece by its lower-case form, so "A=B" gives {"a"→"A", "b"→"B"}.
    ''' An empty string gives an empty table, and pieces that repeat ignoring case make
    ''' Hashtable.Add throw.
    ''' </summary>
    Private Function Split(ByVal StrArray As String) As Hashtable
        Dim rStr As New Hashtable
        Dim rRegEx As New System.Text.RegularExpressions.Regex("=", System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim rKeys() As String
        If StrArray <> String.Empty Then
            rKeys = rRegEx.Split(StrArray)
            For rIdx As Integer = 0 To rKeys.Length - 1
                rStr.Add(rKeys(rIdx).ToLower, rKeys(rIdx))
            Next
        End If
        Return rStr
    End Function

    ''' <summary>
    ''' Drops every "=value" part, so "Caption=Foo,Version" gives the WQL field list
    ''' "Caption,Version".
    ''' </summary>
    Private Function KeyQuery(ByVal PropertyList As String) As String
        Dim rStr As String = String.Empty
        Dim rItms() As String
        Dim rKeys() As String

        rItms = PropertyList.Split(",")

        For Each rItem As String In rItms
            rKeys = rItem.Split("=")
            rStr += IIf(String.IsNullOrEmpty(rStr), rKeys(0), "," + rKeys(0))
        Next

        Return rStr
    End Function

    ''' <summary>
    ''' Only items containing "=" contribute. "Caption=Foo,Version" builds "Caption=Foo" and
    ''' returns {"Caption", "Foo"}. With no "=" it returns a single empty element, which Scan
    ''' reads as no filter.
    ''' </summary>
    Private Function SelectQuery(ByVal PropertyList As String) As String()
        Dim rStr As String = String.Empty
        Dim rItms() As String
        Dim rKeys() As String

        rItms = PropertyList.Split(",")

        For Each rItem As String In rItms
            rKeys = rItem.Split("=")
            If rKeys.Length > 1 Then
                rStr += IIf(String.IsNullOrEmpty(rStr), rKeys(0), "," + rKeys(0)) + "=" + rKeys(1)
            End If
        Next

        Return rStr.Split("=")
    End Function

    Public Sub Scan(ByVal doc As XmlDocument, ByVal wmiClass As String, ByVal propertyList As String)
        Try
            Dim fieldList As String = Me.KeyQuery(propertyList)
            Dim selQuery As String() = Me.SelectQuery(propertyList)
            Dim propertyList2 As IList(Of PropertyData) = Nothing
            ' Releases the previous query's searcher before it is replaced.
            If Me.Search IsNot Nothing Then Me.Search.Dispose()
            If Not (Me.MgScope Is Nothing) Then
                Me.Search = New ManagementObjectSearcher(Me.MgScope, New ObjectQuery("Select " + fieldList + " from " + wmiClass))
            Else
                Me.Search = New ManagementObjectSearcher("Select " + fieldList + " from " + wmiClass)
            End If
            Using dataRows As System.Management.ManagementObjectCollection.ManagementObjectEnumerator = Me.Search.Get().GetEnumerator
                Do While dataRows.MoveNext
                    Dim data As ManagementObject = CType(dataRows.Current, ManagementObject)
                    ' With a filter, a row whose property selQuery(0) equals selQuery(1) reports
                    ' all of its fields. Any other row gets an empty list, so it raises no events.
                    If selQuery.Length > 1 Then
                        If (From p In data.Properties.Cast(Of PropertyData)() Select p).Where(Function(p) p.Name = selQuery(0) And p.Value = selQuery(1)).FirstOrDefault() IsNot Nothing Then
                            propertyList2 = (From p In data.Properties.Cast(Of PropertyData)() Select p).ToList()
                        Else
                            propertyList2 = New List(Of PropertyData)
                        End If
                    Else
                        propertyList2 = (From p In data.Properties.Cast(Of PropertyData)() Select p).ToList()
                    End If

                    For Each data2 In propertyList2
                        Try
                            ' The name match ignores case. Properties with a Nothing value skip
                            ' conversion and are reported raw through the else branch.
                            If InStr(data2.Name.ToLower(), "date") <> 0 AndAlso data2.Value IsNot Nothing Then
                                Dim sValue As Date? = Nothing
                                Try
                                    ' ManagementDateTimeConverter expects the DMTF datetime text
                                    ' format. Any failure, including a non-string value, falls
                                    ' through to the plain parse below.
                                    sValue = System.Management.ManagementDateTimeConverter.ToDateTime(CType(data2.Value, String))
                                    RaiseEvent OnProperty(doc, wmiClass, data2.Name, sValue.ToString())
                                Catch
                                    Try
                                        ' Reads characters 0–3 as the year, 4–5 as the month and
                                        ' 6–7 as the day, and sets no time. If this also fails,
                                        ' the exception ends the whole Scan.
                                        sValue = New Date(CInt(data2.Value.ToString().Substring(0, 4)), CInt(data2.Value.ToString().Substring(4, 2)), CInt(data2.Value.ToString().Substring(6, 2)))
                                        RaiseEvent OnProperty(doc, wmiClass, data2.Name, sValue.ToString())
                                    Catch
                                        Throw
                                    End Try
                                End Try
                            Else
                                RaiseEvent OnProperty(doc, wmiClass, data2.Name, data2.Value)
                            End If
                        Catch
                            Throw
                        End Try
                    Next

                Loop
            End Using
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: the Disposed flag makes repeat calls do nothing, and with
    ''' disposing False the searcher is left alone.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.Disposed Then
                If disposing Then
                    Me.Search.Dispose()
                    Me.Search = Nothing
                End If
            End If
            Disposed = True
        Catch
            Throw
        End Try
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Always queries the local "root" namespace and ignores MgScope. A ManagementException
    ''' mid-enumeration returns the names collected so far.
    ''' </summary>
    Public Function GetNamespaces() As IList(Of String)

        Dim rtn As New List(Of String)
        Try
            Dim root_cimv2 As New ManagementClass(New ManagementScope("root"), New ManagementPath("__Namespace"), Nothing)
            For Each instance As ManagementObject In root_cimv2.GetInstances()
                rtn.Add(instance("Name").ToString())
            Next instance
        Catch ex As ManagementException
        End Try
        Return rtn
    End Function

    ''' <summary>
    ''' Shared, so it needs no instance. It queries the given namespace on the local machine with
    ''' "meta_class" to get one row per class, and on ManagementException it returns the partial
    ''' list.
    ''' </summary>
    Public Shared Function GetClasses(ByVal [NameSpace] As String) As IList(Of String)
        Dim searcher As ManagementObjectSearcher
        Dim item As ManagementClass
        Dim rtn As New List(Of String)
        Try
            searcher = New ManagementObjectSearcher(
                       New ManagementScope([NameSpace]),
                       New WqlObjectQuery("SELECT * FROM meta_class"),
                       Nothing
                   )
            For Each item In searcher.Get
                rtn.Add(item("__CLASS").ToString())
            Next
        Catch ex As ManagementException
        End Try
        Return rtn
    End Function
End Class
