' Describes an installation: its identifiers, product code, validation keys, activations and data
' string, with hashes and an install ID derived through a supplied ICrypt. Besides the read-only
' lists, AddActivation, RemoveActivation and RemoveAllActivations are the interface's own way to
' change activations, and Version is its one settable property.
Imports System.Collections.Generic

Public Interface IInstallation
    ReadOnly Property Ident As String
    ReadOnly Property ProductIdent As String
    ReadOnly Property ProductCode As String
    ReadOnly Property ValidationKeys As Collections.Generic.IList(Of IValidationKey)
    ReadOnly Property Activations As Collections.Generic.IList(Of IActivation)
    ReadOnly Property Data As String
    Property Version As IActivator.EVersion
    Function InstallID(ByVal Crypt As ICrypt) As String
    ''' <summary>
    ''' KeyType picks one IValidationKey.EKeyType group to hash, while KeysHash takes no key type.
    ''' </summary>
    Function GroupHash(ByVal Crypt As ICrypt, ByVal KeyType As IValidationKey.EKeyType) As String
    Function KeysHash(ByVal Crypt As ICrypt) As String
    Sub AddActivation(ByVal Activation As IActivation)
    Sub RemoveActivation(ByVal Activation As IActivation)
    Sub RemoveAllActivations()
End Interface
