' Describes a product: identity, private key, display data, pricing, update terms, modules,
' allowed activation types, validation keys, bundles and client installations. ProductID derives
' an identifier through a supplied ICrypt, and ToHexBuffer serializes the product through a
' supplied ICodec.
Imports System.Collections.Generic
Imports System.ComponentModel

Public Interface IProduct

    ReadOnly Property Ident As String
    ReadOnly Property PrivateKey As String
    ReadOnly Property Name As String
    ReadOnly Property Version As String
    ReadOnly Property IconIndex As Integer
    ReadOnly Property Picture As String
    ReadOnly Property Price As Double
    ReadOnly Property Unit As String
    ReadOnly Property Description As String
    ReadOnly Property Update As IUpdate
    ReadOnly Property Modules As Collections.Generic.IList(Of IModule)
    ReadOnly Property ModulesValue As Integer
    ReadOnly Property ActivationTypes As Collections.Generic.IList(Of IActivationType)
    ReadOnly Property ValidationKeys As Collections.Generic.IList(Of IValidationKey)
    ReadOnly Property Bundles As Collections.Generic.IList(Of IBundle)
    ReadOnly Property Clients As Collections.Generic.IList(Of IInstallation)
    ''' <summary>
    ''' Visual Basic names are case-insensitive, so an implementing class may declare this member as
    ''' Data, the spelling IInstallation uses.
    ''' </summary>
    ReadOnly Property data As String
    ''' <summary>
    ''' Returns an Integer, while Version is a String.
    ''' </summary>
    Function MainVersion() As Integer
    Function ProductID(ByVal Crypt As ICrypt) As String
    Function ToHexBuffer(ByVal Codec As ICodec) As String
End Interface
