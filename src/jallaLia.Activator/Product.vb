' Wraps one product XML element and, at construction, builds lists of its modules, activation
' types, validation keys and client installations from child nodes. The main version is the part
' of the version attribute before the first dot, and it decides which data exist. Above 8,
' bundles, update, icon, picture, price, unit and description are read; otherwise they fall back
' to empty values. Each installation receives that main version. Identity and transfer go through
' a supplied ICrypt or ICodec.
Imports System.Xml
Imports jallaLia.Contracts

Public Class Product
    Implements Contracts.IProduct

    Private _ProductData As XmlElement = Nothing

    Private _ProductModules As IList(Of Contracts.IModule) = Nothing

    Private _ActivationTypes As IList(Of Contracts.IActivationType) = Nothing

    Private _ValidationKeys As IList(Of Contracts.IValidationKey) = Nothing

    Private _Bundles As IList(Of IBundle) = Nothing

    Private _ClientProducts As IList(Of Contracts.IInstallation) = Nothing

    Private _ProductUpdate As IUpdate = Nothing


    ''' <summary>
    '''   creates new instance this is used for creating an IActivator component
    ''' </summary>
    ''' <param name="Product">xml representation of the Product (see spec)</param>
    Public Sub New(ByVal Product As XmlElement)
        Try
            _ProductData = Product

            _ProductModules = New List(Of IModule)

            _ActivationTypes = New List(Of IActivationType)

            _ValidationKeys = New List(Of IValidationKey)

            _Bundles = New List(Of IBundle)

            _ClientProducts = New List(Of IInstallation)

            Activator.Convert(Of [Module], IModule)(_ProductData.SelectSingleNode(ModulesNodeName), _ProductModules)

            Activator.Convert(Of ActivationType, IActivationType)(_ProductData.SelectSingleNode(ActivationTypeNodeName), _ActivationTypes)

            Activator.Convert(Of ValidationKey, IValidationKey)(_ProductData.SelectSingleNode(ValidationKeyNodeName), _ValidationKeys)

            ' The extra argument passes the main version, cast to IActivator.EVersion, which
            ' matches the Version parameter of the Installation constructor.
            Activator.Convert(Of Installation, IInstallation)(_ProductData.SelectSingleNode(InstallationNodeName), _ClientProducts, CType(MainVersion(), IActivator.EVersion))

            If MainVersion() > 8 Then
                Activator.Convert(Of Bundle, IBundle)(_ProductData.SelectSingleNode(BundleNodeName), _Bundles)

                ' Version 9 and later read the update child. Older products get a parameterless
                ' Update, whose properties give zero or an empty string.
                _ProductUpdate = New Update(_ProductData.SelectSingleNode(UpdateNodeName))
            Else
                _ProductUpdate = New Update
            End If


        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' returns the main product version
    ''' </summary>
    Public Function MainVersion() As Integer Implements Contracts.IProduct.MainVersion
        Try
            ' Version 9.2.1 splits to 9, and a version with no dot is taken whole. A non-numeric
            ' first part throws InvalidCastException on the implicit conversion to Integer. The
            ' attribute is parsed again on every call.
            Return Split(Version, ".", , CompareMethod.Binary)(0)
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Gives the wrapped element itself, not a copy, so edits through it change data and the
    ''' ToHexBuffer output.
    ''' </summary>
    Public ReadOnly Property XmlProduct As XmlElement
        Get
            Return _ProductData
        End Get
    End Property


    Public ReadOnly Property Ident() As String Implements Contracts.IProduct.Ident
        Get
            Try
                ' Ident feeds ProductID, so changing this attribute changes that hash.
                Return Activator.GetAttribute(_ProductData, AttributeNameIdent).Value
            Catch
                Throw
            End Try
        End Get
    End Property


    Public ReadOnly Property PrivateKey() As String Implements Contracts.IProduct.PrivateKey
        Get
            Try
                Return Activator.GetAttribute(_ProductData, AttributeNamePrivateKey).Value
            Catch
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements Contracts.IProduct.Name
        Get
            Try
                Return Activator.GetAttribute(_ProductData, AttributeNameName).Value
            Catch
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Version() As String Implements Contracts.IProduct.Version
        Get
            Try
                Return Activator.GetAttribute(_ProductData, AttributeNameVersion).Value
            Catch
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Modules() As System.Collections.Generic.IList(Of Contracts.IModule) Implements Contracts.IProduct.Modules
        Get
            Try
                Return _ProductModules
            Catch
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property ActivationTypes As IList(Of IActivationType) Implements IProduct.ActivationTypes
        Get
            Return _ActivationTypes
        End Get
    End Property

    Public ReadOnly Property ValidationKeys() As System.Collections.Generic.IList(Of Contracts.IValidationKey) Implements Contracts.IProduct.ValidationKeys
        Get
            Try
                Return _ValidationKeys
            Catch
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Clients() As System.Collections.Generic.IList(Of Contracts.IInstallation) Implements Contracts.IProduct.Clients
        Get
            ' The list holds the installations built at construction; it does not follow later
            ' additions to the installation XML.
            Return _ClientProducts
        End Get
    End Property

    Public ReadOnly Property IconIndex() As Integer Implements Contracts.IProduct.IconIndex
        Get
            ' -1 marks a product of version 8 or below. For later versions an unparseable icon
            ' gives 0, because Integer.TryParse sets the result to 0 when it fails.
            Dim Index As Integer = -1

            If MainVersion() > 8 Then
                Integer.TryParse(Activator.GetAttribute(_ProductData, AttributeNameIcon).Value, Index)
            End If

            Return Index
        End Get
    End Property

    Public ReadOnly Property Picture() As String Implements Contracts.IProduct.Picture
        Get
            ' Picture, Unit and Description follow the same version check, returning an empty
            ' string for version 8 or below.
            If MainVersion() > 8 Then
                Return Activator.GetAttribute(_ProductData, AttributeNamePicture).Value
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Price() As Double Implements Contracts.IProduct.Price
        Get
            Dim Amount As Double = 0

            If MainVersion() > 8 Then
                ' TryParse writes 0 on failure, so an unparseable price reads as 0, just like an
                ' old product.
                Double.TryParse(Activator.GetAttribute(_ProductData, AttributeNamePrice).Value, Amount)
            End If

            Return Amount
        End Get
    End Property

    Public ReadOnly Property Unit() As String Implements Contracts.IProduct.Unit
        Get
            If MainVersion() > 8 Then
                Return Activator.GetAttribute(_ProductData, AttributeNameUnit).Value
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Contracts.IProduct.Description
        Get
            If MainVersion() > 8 Then
                Return Activator.GetAttribute(_ProductData, AttributeNameDescription).Value
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Update As IUpdate Implements IProduct.Update
        Get
            Return _ProductUpdate
        End Get
    End Property

    Public ReadOnly Property Bundles As IList(Of IBundle) Implements IProduct.Bundles
        Get
            Return _Bundles
        End Get
    End Property

    Public Function ProductID(ByVal Crypt As ICrypt) As String Implements IProduct.ProductID
        Try
            ' Hashes the ident the same way as Installation.InstallID, so equal ident strings give
            ' equal results.
            Return Crypt.GetIntHash(Ident)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    '''   returns the xml description as hexadecimal string
    ''' </summary>
    Public Function ToHexBuffer(ByVal Codec As Contracts.ICodec) As String Implements Contracts.IProduct.ToHexBuffer
        Try
            ' The whole product element is passed to the codec, tagged as a product and asked for
            ' hex output.
            Return Codec.Encode(IActivator.EObjectType.otProduct, _ProductData, IActivator.ETransferFormat.tfHex)
        Catch
            Throw
        End Try
    End Function


    Public ReadOnly Property ModulesValue() As Integer Implements Contracts.IProduct.ModulesValue
        Get

            Dim Value As Integer = 0

            For Each productModule As Contracts.IModule In _ProductModules
                ' Indexes 0, 2 and 3 give 1 + 4 + 8 = 13, one bit per module. The values are
                ' added, not combined bitwise, so two modules sharing index 1 give 2 + 2 = 4,
                ' carrying into the next bit.
                Value += productModule.Value
            Next

            Return Value
        End Get
    End Property

    Public ReadOnly Property data() As String Implements Contracts.IProduct.data
        Get
            Return _ProductData.OuterXml
        End Get
    End Property

End Class
