' Provides the shared base for entity stores: derived classes supply the storage operations
' through the abstract members, and the base builds a tree of the whole store on top of them.
' LoadAll takes the recursive key list for a partition and splits each item's key on dots. It
' grows a tree of EsNode branches from those segments and attaches EsEntity leaves filled by Load
' for items whose partition matches a branch's path. Partitions are normalized before they reach
' KeyList, so derived stores receive backslash separators.
Imports System.Collections.Generic
Imports System.Linq

Public MustInherit Class EntitiesBase
    Implements IEntityStore

#Region " Maintenance "


    Protected Function Normalize(ByVal partition As String) As String
        Return partition.Replace("."c, "\"c)
    End Function

#End Region

#Region " Abstracts "
    Public MustOverride WriteOnly Property RootPartition() As String

    Public MustOverride Sub ClearAll(Optional ByVal recursive As Boolean = False) Implements IEntityStore.ClearAll
    Public MustOverride Sub ClearAll(ByVal partition As String, Optional ByVal recursive As Boolean = False) Implements IEntityStore.ClearAll

    Public MustOverride Sub Delete(ByVal ident As String) Implements IEntityStore.Delete
    Public MustOverride Sub Delete(ByVal ident As String, ByVal partition As String) Implements IEntityStore.Delete
    Public MustOverride Sub Store(ByVal entity As Object, ByVal ident As String) Implements IEntityStore.Store
    Public MustOverride Sub Store(ByVal entity As Object, ByVal ident As String, ByVal partition As String) Implements IEntityStore.Store
    Public MustOverride Function Contains(ByVal ident As String) As Boolean Implements IEntityStore.Contains
    Public MustOverride Function Contains(ByVal ident As String, ByVal partition As String) As Boolean Implements IEntityStore.Contains
    Public MustOverride Function KeyList(Optional recursive As Boolean = False) As IList Implements IEntityStore.KeyList
    Public MustOverride Function KeyList(ByVal partition As String, Optional ByVal recursive As Boolean = False) As IList Implements IEntityStore.KeyList
    Public MustOverride Function Load(ByVal ident As String) As Object Implements IEntityStore.Load
    Public MustOverride Function Load(ByVal ident As String, ByVal partition As String) As Object Implements IEntityStore.Load
    Public MustOverride Function LoadOrDefault(Of T)(ByVal ident As String, ByVal [default] As T) As T Implements IEntityStore.LoadOrDefault
    Public MustOverride Function LoadOrDefault(Of T)(ByVal ident As String, ByVal [default] As T, ByVal partition As String) As T Implements IEntityStore.LoadOrDefault
    Public MustOverride Sub Dispose() Implements IEntityStore.Dispose

#End Region

#Region " Load All "

    Public Function LoadAll() As EsNode Implements IEntityStore.LoadAll
        Try
            ' Builds the tree for the whole store by passing an empty partition; the Catch only
            ' rethrows, so exceptions surface unchanged.
            Return LoadAll(String.Empty)
        Catch
            Throw
        End Try
    End Function

    Public Function LoadAll(ByVal partition As String) As EsNode Implements IEntityStore.LoadAll
        Try
            partition = Normalize(partition)

            ' The root node carries the normalized partition, an empty SubPartition and no parent,
            ' and it is what the caller receives.
            Dim lnPartition As EsNode = New EsNode(partition, String.Empty, Nothing)
            Dim lnCurrent As EsNode = Nothing

            Dim tmpDelim As Char() = ".".ToCharArray()

            ' Items are read through late binding, so each one must expose Key, Partition and
            ' value members.
            Dim keys As Collections.IList = KeyList(partition, True)
            For Each k As Object In keys
                ' Every key path is walked from the root, reusing branches already built. Example:
                ' keys "a.b" then "a.c" give root, then "a", then "b"; the second key finds "a"
                ' and adds only "c", with Partition "a.c".
                lnCurrent = lnPartition
                Dim keyPath As String = CStr(k.Key)
                Dim arKeys As String() = keyPath.Split(tmpDelim)

                For Each inc As String In arKeys
                    Dim lnNode As EsNode = lnCurrent.Nodes.Where(Function(o) o.SubPartition = inc).FirstOrDefault()
                    If lnNode Is Nothing Then
                        ' The new node's Partition is the key path up to this segment. Its
                        ' parent is the node above it.
                        Dim o1 As EsNode = New EsNode(If(lnCurrent Is lnPartition, inc, lnCurrent.Partition & "." & inc), inc, lnCurrent)
                        ' Picks the items whose Partition equals that key path.
                        Dim prts As List(Of Object) = (From o As Object In keys Where o.Partition = o1.Partition Select o).ToList()

                        For Each iprt As Object In prts
                            ' Each matching item is loaded from the store once, when its branch is
                            ' first created, and is wrapped as a leaf under that branch.
                            Dim entity As Object = Load(CStr(iprt.Key), CStr(iprt.Partition))
                            o1.Nodes.Add(New EsEntity(iprt.value, iprt.Partition, entity, o1))
                        Next
                        lnCurrent.Nodes.Add(o1)
                        ' Descending into the new node lets the next segment be created beneath
                        ' it.
                        lnCurrent = o1
                    Else
                        lnCurrent = lnNode
                    End If
                Next
            Next
            Return lnPartition
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
