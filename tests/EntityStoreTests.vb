Imports EntityStore.Contracts
Imports Example
Imports Xunit

''' <summary>
''' Builds a MemoryStore of dotted keys and checks the tree LoadAll makes of them, with parent links
''' and leaf entities. It also checks LoadAll of one partition and ToList flattening the leaves.
''' </summary>
Public Class EntityStoreTests

    ''' <summary>
    ''' Stores one entry per key, passing the key twice and "v:" plus the key as the value.
    ''' </summary>
    Private Shared Function StoreOf(ParamArray keys As String()) As MemoryStore
        Dim store As New MemoryStore
        For Each key As String In keys
            store.Store("v:" & key, key, key)
        Next
        Return store
    End Function

    ''' <summary>
    ''' Lists only the entity children of a node, as SubPartition=value, skipping branch nodes.
    ''' </summary>
    Private Shared Function Leaves(ByVal node As EsNode) As String()
        Return node.Nodes.OfType(Of EsEntity)().Select(Function(e) e.SubPartition & "=" & CStr(e.value)).ToArray()
    End Function

    <Fact>
    Public Sub LoadAllBuildsOneBranchPerSharedPrefix()
        ' Trace: "db.host" becomes branch db (Partition "db"), then branch host (Partition
        ' "db.host"), then the entity host=v:db.host. db.port shares the db branch, and the
        ' branches themselves carry no entities.
        Dim tree As EsNode = StoreOf("db.host", "db.port", "mail").LoadAll()
        Assert.Equal({"db", "mail"}, tree.Nodes.Select(Function(n) n.SubPartition))
        Dim db As EsNode = tree.Nodes.First()
        Assert.Equal("db", db.Partition)
        Assert.Same(tree, db.ParentNode)
        Assert.Equal({"host", "port"}, db.Nodes.Select(Function(n) n.SubPartition))
        Assert.Empty(Leaves(db))
        Dim host As EsNode = db.Nodes.First()
        Assert.Equal("db.host", host.Partition)
        Assert.Same(db, host.ParentNode)
        Assert.Equal({"host=v:db.host"}, Leaves(host))
        Assert.Same(host, host.Nodes.Single().ParentNode)
        Assert.Equal({"port=v:db.port"}, Leaves(db.Nodes.Last()))
        Assert.Equal({"mail=v:mail"}, Leaves(tree.Nodes.Last()))
    End Sub

    <Fact>
    Public Sub LoadAllOfAPartitionTakesOnlyItsKeys()
        Dim store As MemoryStore = StoreOf("db.host", "mail")
        store.Store("deep", "x", "db.host.sub")
        Dim tree As EsNode = store.LoadAll("db.host")
        ' The requested partition comes back with a backslash in place of the dot.
        Assert.Equal("db\host", tree.Partition)
        Assert.Equal({"db", "x"}, tree.Nodes.Select(Function(n) n.SubPartition))
        Assert.Empty(store.LoadAll("nowhere").Nodes)
    End Sub

    <Fact>
    Public Sub ToListFlattensTheLeavesWithOrWithoutARootPartition()
        Dim store As MemoryStore = StoreOf("db.host", "db.port", "mail")
        Assert.Equal({"db.host:host=v:db.host", "db.port:port=v:db.port", "mail:mail=v:mail"}, store.LoadAll().ToList(Nothing).Select(Function(n) n.Partition & ":" & n.SubPartition & "=" & CStr(CType(n, EsEntity).value)))
        Dim tree As EsNode = store.LoadAll()
        ' With a root partition, every flattened node takes that partition and has no parent.
        Assert.True(tree.ToList("root").All(Function(n) n.Partition = "root" AndAlso n.ParentNode Is Nothing))
        Assert.Equal(3, tree.ToList("root").Count)
    End Sub

End Class
