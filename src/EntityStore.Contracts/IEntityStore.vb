' Defines the entity store contract and the tree types that LoadAll returns. Every store operation
' comes in two overloads, one working on the default partition and one taking a partition name.
' EsNode is a branch holding its full Partition path, its last segment as SubPartition, a parent
' link and a child list. EsEntity derives from it as a leaf carrying a stored value. ToList
' flattens a tree into a list of entity copies by recursing through the branches.
Imports System.Collections.Generic

Public Interface IEntityStore
    Inherits IDisposable
    Sub Store(ByVal entity As Object, ByVal ident As String)
    Sub Store(ByVal entity As Object, ByVal ident As String, ByVal partition As String)
    Function Contains(ByVal ident As String) As Boolean
    Function Contains(ByVal ident As String, ByVal partition As String) As Boolean
    Function Load(ByVal ident As String) As Object
    Function Load(ByVal ident As String, ByVal partition As String) As Object
    Function LoadOrDefault(Of T)(ByVal ident As String, ByVal [default] As T) As T
    Function LoadOrDefault(Of T)(ByVal ident As String, ByVal [default] As T, ByVal partition As String) As T
    Sub Delete(ByVal ident As String)
    Sub Delete(ByVal ident As String, ByVal partition As String)
    Sub ClearAll(Optional ByVal recursive As Boolean = False)
    Sub ClearAll(ByVal partition As String, Optional ByVal recursive As Boolean = False)
    Function KeyList(Optional ByVal recursive As Boolean = False) As IList
    Function KeyList(ByVal partition As String, Optional ByVal recursive As Boolean = False) As IList
    Function LoadAll() As EsNode
    Function LoadAll(ByVal partition As String) As EsNode

    ''' <summary>
    ''' Distinguishes branch nodes from entity leaves; GetGrid recurses into the first and copies
    ''' the second.
    ''' </summary>
    Enum EsNodeType
        EsNode
        EsElement
    End Enum
End Interface

Public Class EsNode


#Region " Member Variables "

    Protected _Partition As String = String.Empty
    Private _SubPartition As String = String.Empty
    Protected _NodeType As IEntityStore.EsNodeType = IEntityStore.EsNodeType.EsNode
    Private _ParentNode As EsNode
    Private _Nodes As ICollection(Of EsNode) = Nothing

#End Region
#Region " Properties "

    Public ReadOnly Property ParentNode() As EsNode
        Get
            Return _ParentNode
        End Get
    End Property

    Public ReadOnly Property Partition() As String
        Get
            Return _Partition
        End Get
    End Property

    Public ReadOnly Property SubPartition() As String
        Get
            Return _SubPartition
        End Get
    End Property


    ''' <summary>
    ''' Returned as Object, so the enum is boxed and comparisons against it are late-bound.
    ''' </summary>
    Public ReadOnly Property NodeType() As Object
        Get
            Return _NodeType
        End Get
    End Property

#End Region

#Region " CTOR "
    Public Sub New(ByVal partition As String, ByVal subPartition As String, ByVal parentNode As EsNode)
        _NodeType = IEntityStore.EsNodeType.EsNode
        ' Every node, including each EsEntity, gets its own empty child list here, so Nodes is not
        ' Nothing after construction.
        _Nodes = New List(Of EsNode)()
        _ParentNode = parentNode
        _Partition = partition
        _SubPartition = subPartition
    End Sub
#End Region

    Public ReadOnly Property Nodes() As ICollection(Of EsNode)
        Get
            Return _Nodes
        End Get

    End Property

    ''' <summary>
    ''' A null or empty rootPartition keeps each entity's own Partition in the copies; any other
    ''' value replaces it for all of them.
    ''' </summary>
    Public Function ToList(ByVal rootPartition As String) As IList(Of EsNode)
        Return GetGrid(rootPartition, Me)
    End Function

    Private Function GetGrid(ByVal oPartition As String, ByVal nodeChild As EsNode) As IList(Of EsNode)
        ' A Static local keeps one list per EsNode instance. Recursive calls run on Me, so
        ' every level appends to this same list; the call for Me starts a new one.
        Static lst As New List(Of EsNode)()
        If nodeChild Is Me Then lst = New List(Of EsNode)()

        For Each idx As EsNode In nodeChild.Nodes
            If idx.NodeType = IEntityStore.EsNodeType.EsNode Then
                GetGrid(oPartition, idx)
            Else
                ' Anything not marked as a branch is treated as an entity, so the cast relies on
                ' non-branch nodes being EsEntity instances.
                Dim oEntity As EsEntity = CType(idx, EsEntity)

                Dim Partition As String = oPartition
                If String.IsNullOrEmpty(Partition) Then
                    Partition = oEntity.Partition
                End If
                ' The copy takes the entity's key from SubPartition and its parent from ParentNode
                ' of the node ToList was called on, not from the entity's own branch.
                lst.Add(New EsEntity(oEntity.SubPartition, Partition, oEntity.value, ParentNode))
            End If
        Next


        Return lst
    End Function
End Class

Public Class EsEntity
    Inherits EsNode


    Protected _Key As String = String.Empty
    Private _value As Object

#Region " Properties "

    Public Property value() As Object
        Get
            Return _value
        End Get
        Set(ByVal newValue As Object)
            _value = newValue
        End Set
    End Property

#End Region

#Region " CTOR "
    Public Sub New(ByVal key As String, ByVal partition As String, ByVal value As Object, ByVal parentNode As EsNode)
        MyBase.New(partition, key, parentNode)
        ' The base constructor marks the node as a branch, so this must run after it to mark the
        ' leaf as an element.
        _NodeType = IEntityStore.EsNodeType.EsElement
        ' The key is kept both here and as SubPartition through the base constructor.
        _Key = key
        Me.value = value
    End Sub
#End Region

End Class
