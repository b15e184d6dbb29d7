' Wraps one installation XML element for IInstallation, exposing its attributes, validation keys
' and activations. The constructor reads the keys and activations children once into lists.
' AddActivation, RemoveActivation and RemoveAllActivations then edit only the XML, so Data
' reflects them while the Activations list does not. The hash methods join chosen key values in
' list order and pass them through the given ICrypt.
Imports System.Xml
Imports System.Reflection
Imports jallaLia.Contracts
Imports log4net

''' <summary>
'''   represents an installation used to create a software activation key
''' </summary>
Public Class Installation
    Implements IInstallation

    Private log As ILog = LogManager.GetLogger(GetType(Installation))

    ''' <summary>
    ''' The XML element that every property reads from and every activation edit writes to; Data
    ''' returns its markup.
    ''' </summary>
    Private _Installation As XmlElement = Nothing
    Private _ValidationKeys As IList(Of IValidationKey) = Nothing
    Private _Activations As IList(Of IActivation) = Nothing
    Private _Version As IActivator.EVersion


    ''' <summary>
    ''' 	new instance.
    ''' </summary>
    ''' <param name="Element">xml representation of the installation (see spec)</param>
    Public Sub New(ByVal Version As IActivator.EVersion, ByVal Element As System.Xml.XmlElement)
        Try
            _Installation = Element
            _Version = Version

            _ValidationKeys = New List(Of IValidationKey)

            _Activations = New List(Of IActivation)

            Activator.Convert(Of ValidationKey, IValidationKey)(_Installation.SelectSingleNode("keys"), _ValidationKeys)

            Activator.Convert(Of ActivationData, IActivation)(_Installation.SelectSingleNode("activations"), _Activations)

        Catch
            Throw
        End Try
    End Sub

    Public Property Version As IActivator.EVersion Implements IInstallation.Version
        Get
            Return _Version
        End Get
        Set(ByVal AssignedVersion As IActivator.EVersion)
            _Version = AssignedVersion
        End Set
    End Property

    Public ReadOnly Property XmlInstallation As System.Xml.XmlElement
        Get
            Return _Installation
        End Get
    End Property

    Public ReadOnly Property Ident As String Implements IInstallation.Ident
        Get
            Return Activator.GetAttribute(_Installation, "id").Value
        End Get
    End Property

    Public ReadOnly Property ProductIdent As String Implements IInstallation.ProductIdent
        Get
            Return Activator.GetAttribute(_Installation, "product_id").Value
        End Get
    End Property

    Public ReadOnly Property ProductCode As String Implements IInstallation.ProductCode
        Get
            ' Names are compared after ToLower, so PRODUCT_CODE and Product_Code both match. The
            ' first match in list order wins, and with no match the result is an empty string.
            For Each Key As IValidationKey In ValidationKeys
                If Key.Name.ToLower = "product_code" Then
                    Return Key.Value
                End If
            Next

            Return String.Empty
        End Get
    End Property


    Public ReadOnly Property Activations As IList(Of IActivation) Implements IInstallation.Activations
        Get
            Return _Activations
        End Get
    End Property

    Public ReadOnly Property ValidationKeys As IList(Of IValidationKey) Implements IInstallation.ValidationKeys
        Get
            Return _ValidationKeys
        End Get
    End Property

    Public Function InstallID(ByVal Crypt As ICrypt) As String Implements IInstallation.InstallID
        Try
            ' Hashes the id attribute only; the validation keys play no part here.
            Return Crypt.GetIntHash(Ident)
        Catch
            Throw
        End Try
    End Function

    Public Function GroupHash(ByVal Crypt As ICrypt, ByVal KeyType As IValidationKey.EKeyType) As String Implements IInstallation.GroupHash
        Try
            ' Values of keys with the requested KeyType are joined in list order with no
            ' separator, so values 1 and 23 give the same text, 123, as 12 and 3. With no matching
            ' key the empty string is still hashed.
            Dim S As String = String.Empty

            For Each Key As IValidationKey In _ValidationKeys
                If Key.KeyType = KeyType Then
                    S += Key.Value.ToString
                End If
            Next

            ' This pipeline is shared with KeysHash: GetHash, then String2Hex, then GetIntHash,
            ' then NumToAlpha with 36, each feeding the next.
            Return Crypt.NumToAlpha(Crypt.GetIntHash(Crypt.String2Hex(Crypt.GetHash(S))), 36)
        Catch
            Throw
        End Try
    End Function

    Public Function KeysHash(ByVal Crypt As ICrypt) As String Implements IInstallation.KeysHash
        Try
            Dim S As String = String.Empty

            log.Info("creating keys hash")

            ' Only keys whose ForHash flag is set contribute, joined in list order without
            ' separators as in GroupHash, so reordering the keys in the XML changes the hash.
            For Each Key As IValidationKey In _ValidationKeys
                If Key.ForHash Then
                    S += Key.Value.ToString

                    log.Debug(Key.Name & " : " & Key.Value.ToString)
                End If
            Next

            log.Info("creating keys hash")

            Return Crypt.NumToAlpha(Crypt.GetIntHash(Crypt.String2Hex(Crypt.GetHash(S))), 36)
        Catch
            Throw
        End Try
    End Function


    Public Sub AddActivation(ByVal Activation As IActivation) Implements IInstallation.AddActivation
        Try

            ' The new element is created through the owning document because AppendChild accepts
            ' only nodes of the same document. If there is no activations child, XmlActivations is
            ' Nothing and the next line throws.
            Dim XmlActivations As XmlElement = _Installation.SelectSingleNode("activations")
            Dim XmlActivation As XmlElement = XmlActivations.OwnerDocument.CreateElement(ActivationNodeName)

            XmlActivation.SetAttribute(ActivationData.IdentAttribute, Activation.GUID)
            XmlActivation.SetAttribute(AttributeNameActivationCode, Activation.ActivationCode)
            XmlActivation.SetAttribute(AttributeNameProductCode, Activation.ProductCode)
            ' Enums are stored as their integer values, and flags as ValueTrue or ValueFalse.
            XmlActivation.SetAttribute(ActivationTypeAttributeName, CInt(Activation.ActivationType).ToString)
            XmlActivation.SetAttribute(InfoTypeAttributeName, CInt(Activation.InfoType).ToString)
            XmlActivation.SetAttribute(InfoAttributeName, Activation.Info.ToString)
            XmlActivation.SetAttribute(DemoAttributeName, IIf(Activation.IsDemo, ValueTrue, ValueFalse))
            XmlActivation.SetAttribute(DeactivatedAttributeName, IIf(Activation.Deactivated, ValueTrue, ValueFalse))


            Dim XmlModules As XmlElement _
                = XmlActivations.OwnerDocument.CreateElement(ModulesNodeName)

            ' The For Each casts each item to the concrete Module class, so any other IModule
            ' implementation throws InvalidCastException. Every module becomes one child of a
            ' single modules element.
            For Each activationModule As [Module] In Activation.Modules
                Dim XmlModule As XmlElement = XmlActivations.OwnerDocument.CreateElement(ModuleNodeName)
                XmlModule.SetAttribute(AttributeNameName, activationModule.Name)
                XmlModule.SetAttribute(ModuleIndexAttributeName, activationModule.Index.ToString)
                XmlModule.SetAttribute(ModuleTypesAttributeName, activationModule.Types.ToString)
                XmlModule.SetAttribute(ModulePriceAttributeName, activationModule.Price.ToString)

                XmlModules.AppendChild(XmlModule)
            Next

            ' The activation is attached only after all its modules are built, so a failure above
            ' leaves the document unchanged. The Activations list built in the constructor does
            ' not gain this entry.
            XmlActivation.AppendChild(XmlModules)
            XmlActivations.AppendChild(XmlActivation)


        Catch
            Throw
        End Try
    End Sub

    Public Sub RemoveActivation(ByVal Activation As IActivation) Implements IInstallation.RemoveActivation
        Try
            Dim XmlActivations As XmlElement = _Installation.SelectSingleNode("activations")
            ' The XPath selects the activation whose ident attribute equals the GUID. Only the
            ' first match is removed, and no match leaves the XML untouched.
            Dim XmlActivation As XmlNode = XmlActivations.SelectSingleNode(ActivationNodeName & "[@" & ActivationData.IdentAttribute & "='" & Activation.GUID & "']")

            If XmlActivation IsNot Nothing Then XmlActivations.RemoveChild(XmlActivation)
        Catch
            Throw
        End Try
    End Sub


    Public Sub RemoveAllActivations() Implements IInstallation.RemoveAllActivations
        Try
            Dim XmlActivations As XmlElement = _Installation.SelectSingleNode("activations")

            ' XmlElement.RemoveAll drops the attributes of the activations element as well as its
            ' children. The element itself stays, so AddActivation can still find it.
            XmlActivations.RemoveAll()
        Catch
            Throw
        End Try
    End Sub

    Public ReadOnly Property Data As String Implements IInstallation.Data
        Get
            ' Serialises the current element, including edits made by the activation methods and
            ' by ValidationKey.Value setters.
            Return _Installation.OuterXml
        End Get
    End Property

End Class
