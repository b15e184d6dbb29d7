' Stand-in for the outside object factory that the client service host hands to its settings and
' workers: named and by-type registrations, singletons, creation with the caller's constructor
' arguments. A name that is not registered falls back to the registration for T.

Namespace Contracts

    Public Interface IObjectFactory
        Function Resolve(Of T)(ByVal name As String, ByVal args As Object()) As T
        Function ContainsKey(ByVal name As String) As Boolean
        Sub Remove(ByVal name As String)
        Sub AddSingletonObject(Of T)(ByVal obj As T, ByVal name As String)
    End Interface

End Namespace

Public Class Factory
    Implements Contracts.IObjectFactory

    Private ReadOnly _Creators As New Dictionary(Of String, Func(Of Object(), Object))

    ''' <summary>
    ''' Registers how T is made from the caller's arguments, under a name or, without one, by type.
    ''' </summary>
    Public Sub Register(Of T)(ByVal create As Func(Of Object(), T), Optional ByVal name As String = Nothing)
        _Creators(If(name, GetType(T).FullName)) = Function(args) create(args)
    End Sub

    Public Sub AddSingletonObject(Of T)(ByVal obj As T, ByVal name As String) Implements Contracts.IObjectFactory.AddSingletonObject
        _Creators(If(name, GetType(T).FullName)) = Function(args) obj
    End Sub

    Public Function Resolve(Of T)(ByVal name As String, ByVal args As Object()) As T Implements Contracts.IObjectFactory.Resolve
        Dim create As Func(Of Object(), Object) = Nothing
        If Not (name IsNot Nothing AndAlso _Creators.TryGetValue(name, create)) AndAlso Not _Creators.TryGetValue(GetType(T).FullName, create) Then
            Throw New KeyNotFoundException("Nothing is registered for " & name & " or " & GetType(T).FullName)
        End If
        Return CType(create(args), T)
    End Function

    Public Function ContainsKey(ByVal name As String) As Boolean Implements Contracts.IObjectFactory.ContainsKey
        Return _Creators.ContainsKey(name)
    End Function

    Public Sub Remove(ByVal name As String) Implements Contracts.IObjectFactory.Remove
        _Creators.Remove(name)
    End Sub

End Class
