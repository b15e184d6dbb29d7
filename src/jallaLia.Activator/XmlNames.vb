''' <summary>
''' The node and attribute names of the product, installation and activation XML.
''' </summary>
Friend Module XmlNames
    ''' <summary>
    ''' Activator.GetNodeValue finds child elements with SelectSingleNode, and XPath names are
    ''' case-sensitive, so these names must match the XML's casing exactly.
    ''' </summary>
    Public Const ModulesNodeName As String = "modules"
    Public Const ModuleNodeName As String = "module"
    Public Const ActivationTypeNodeName As String = "activationTypes"
    Public Const ValidationKeyNodeName As String = "validationKeys"
    Public Const InstallationNodeName As String = "installations"
    Public Const BundleNodeName As String = "bundles"
    Public Const UpdateNodeName As String = "update"
    Public Const ActivationNodeName As String = "activation"

    ''' <summary>
    ''' Attribute names are compared ignoring case, both by the two GetAttribute helpers and by
    ''' XmlAttributeHelper.SetAttribute.
    ''' </summary>
    Public Const AttributeNameIdent As String = "ident"
    Public Const AttributeNamePrivateKey As String = "privateKey"
    Public Const AttributeNameName As String = "name"
    Public Const AttributeNameVersion As String = "version"
    Public Const AttributeNameIcon As String = "icon"
    Public Const AttributeNamePicture As String = "picture"
    Public Const AttributeNamePrice As String = "price"
    Public Const AttributeNameUnit As String = "unit"
    Public Const AttributeNameDescription As String = "description"
    Public Const AttributeNameIndex As String = "index"
    Public Const AttributeNameType As String = "type"
    Public Const AttributeNameHash As String = "hash"
    Public Const AttributeNameKeySource As String = "keySource"
    Public Const AttributeNameKeyType As String = "keyType"
    Public Const AttributeNameSource As String = "source"
    Public Const AttributeNameValue As String = "value"
    Public Const AttributeNameDiscount As String = "discount"
    ''' <summary>
    ''' Has the same text as AttributeNameIdent, so update elements use the same ident attribute
    ''' name as the other elements.
    ''' </summary>
    Public Const UpdateIdentAttribute As String = "ident"

    ' What AddActivation writes, named as ActivationData(XmlElement) and Module read it back.
    Public Const AttributeNameActivationCode As String = "activationCode"
    Public Const AttributeNameProductCode As String = "prcode"
    Public Const ActivationTypeAttributeName As String = "activationType"
    Public Const InfoTypeAttributeName As String = "infoType"
    Public Const InfoAttributeName As String = "info"
    Public Const DemoAttributeName As String = "isDemo"
    Public Const DeactivatedAttributeName As String = "deactivated"
    ''' <summary>
    ''' These three are aliases: renaming index, type or price above also renames the module
    ''' attributes.
    ''' </summary>
    Public Const ModuleIndexAttributeName As String = AttributeNameIndex
    Public Const ModuleTypesAttributeName As String = AttributeNameType
    Public Const ModulePriceAttributeName As String = AttributeNamePrice
    ''' <summary>
    ''' Match the text that Boolean.ToString produces, so flags written from a Boolean compare equal
    ''' to these constants.
    ''' </summary>
    Public Const ValueTrue As String = "True"
    Public Const ValueFalse As String = "False"
End Module
