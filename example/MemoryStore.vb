Imports EntityStore.Contracts

''' <summary>
''' The caller's part for the entity store base: an in-memory store of (partition, ident) entries.
''' KeyList hands out one StoreKey per entry, read late bound by LoadAll.
''' </summary>
Public Class MemoryStore
    Inherits EntitiesBase

    ''' <summary>
    ''' One StoreKey per entry comes from KeyList. Key is the ident, Partition is the partition text
    ''' as it was stored, and value is the ident's last dot segment.
    ''' </summary>
    Public Class StoreKey
        Public Property Key As String
        Public Property Partition As String
        Public Property value As String
    End Class

    ''' <summary>
    ''' Entries keyed by the (partition, ident) pair; Tuple compares by value, so storing the same
    ''' pair again replaces the entity. Partition text is matched exactly here, while KeyList
    ''' matches through Normalize.
    ''' </summary>
    Private ReadOnly _Entries As New Dictionary(Of Tuple(Of String, String), Object)
    ''' <summary>
    ''' Partition used by every overload that takes no partition; it stays empty until RootPartition
    ''' is set.
    ''' </summary>
    Private _Root As String = String.Empty

    Public Overrides WriteOnly Property RootPartition As String
        Set(value As String)
            ' Only later calls see the new root; entries already stored keep the partition they
            ' were stored under.
            _Root = value
        End Set
    End Property

    Public Overrides Sub Store(entity As Object, ident As String)
        Store(entity, ident, _Root)
    End Sub

    Public Overrides Sub Store(entity As Object, ident As String, partition As String)
        ' Indexer assignment adds the entry, or overwrites the entity already held for that pair.
        _Entries(Tuple.Create(partition, ident)) = entity
    End Sub

    Public Overrides Function Contains(ident As String) As Boolean
        Return Contains(ident, _Root)
    End Function

    Public Overrides Function Contains(ident As String, partition As String) As Boolean
        Return _Entries.ContainsKey(Tuple.Create(partition, ident))
    End Function

    Public Overrides Function Load(ident As String) As Object
        Return Load(ident, _Root)
    End Function

    Public Overrides Function Load(ident As String, partition As String) As Object
        ' The Dictionary indexer throws KeyNotFoundException for an unknown pair; LoadOrDefault
        ' checks Contains first to avoid this.
        Return _Entries(Tuple.Create(partition, ident))
    End Function

    Public Overrides Function LoadOrDefault(Of T)(ident As String, [default] As T) As T
        Return LoadOrDefault(ident, [default], _Root)
    End Function

    Public Overrides Function LoadOrDefault(Of T)(ident As String, [default] As T, partition As String) As T
        ' The stored object is cast to T, so a stored entity of another type throws
        ' InvalidCastException instead of falling back to the default.
        Return If(Contains(ident, partition), CType(Load(ident, partition), T), [default])
    End Function

    Public Overrides Sub Delete(ident As String)
        Delete(ident, _Root)
    End Sub

    Public Overrides Sub Delete(ident As String, partition As String)
        ' Remove on a pair that is not present does nothing.
        _Entries.Remove(Tuple.Create(partition, ident))
    End Sub

    Public Overrides Sub ClearAll(Optional recursive As Boolean = False)
        ClearAll(_Root, recursive)
    End Sub

    Public Overrides Sub ClearAll(partition As String, Optional recursive As Boolean = False)
        ' KeyList returns a List built by ToList, so deleting entries here does not change the
        ' collection being enumerated.
        For Each entry In KeyList(partition, recursive).Cast(Of StoreKey)()
            Delete(entry.Key, entry.Partition)
        Next
    End Sub

    Public Overrides Function KeyList(Optional recursive As Boolean = False) As IList
        Return KeyList(_Root, recursive)
    End Function

    ''' <summary>
    ''' The entries of that partition (given with dots or backslashes), and with recursive those
    ''' of the partitions below it. Each key's value is its last segment.
    ''' </summary>
    Public Overrides Function KeyList(partition As String, Optional recursive As Boolean = False) As IList
        ' Both sides go through Normalize. With recursive set, an empty partition matches every
        ' entry; otherwise the trailing backslash keeps "a\b" matching "a\b\c" but not "a\bc".
        Dim wanted As String = Normalize(partition)
        Return _Entries.Keys.Where(Function(k) Normalize(k.Item1) = wanted OrElse (recursive AndAlso (wanted = String.Empty OrElse Normalize(k.Item1).StartsWith(wanted & "\")))) _
                            .Select(Function(k) New StoreKey With {.Key = k.Item2, .Partition = k.Item1, .value = k.Item2.Split("."c).Last()}).ToList()
    End Function

    Public Overrides Sub Dispose()
        ' Dispose drops every entry, across all partitions.
        _Entries.Clear()
    End Sub

End Class
