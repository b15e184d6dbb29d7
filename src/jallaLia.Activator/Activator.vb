Imports System.Xml

''' <summary>
''' The XML helpers the activation classes share.
''' </summary>
Public Class Activator

    ''' <summary>
    ''' The attribute of that name, matched case-insensitively; a missing one comes back new and
    ''' empty, not attached to the element.
    ''' </summary>
    Public Shared Function GetAttribute(ByVal Node As XmlElement, ByVal AttributeName As String) As XmlAttribute
        For Each xa As XmlAttribute In Node.Attributes
            If xa.Name.ToLower() = AttributeName.ToLower() Then Return xa
        Next
        Return Node.OwnerDocument.CreateAttribute(AttributeName)
    End Function

    ''' <summary>
    ''' The text of the child element of that name, else the attribute of that name.
    ''' </summary>
    Public Shared Function GetNodeValue(ByVal Node As XmlElement, ByVal Name As String) As XmlNode
        Dim child As XmlNode = Node.SelectSingleNode(Name)
        If child IsNot Nothing AndAlso child.FirstChild IsNot Nothing Then Return child.FirstChild
        Return GetAttribute(Node, Name)
    End Function

    ''' <summary>
    ''' Adds one TClass to List for each child element of Node, built from the leading Args and the
    ''' element. A missing Node adds nothing.
    ''' </summary>
    Public Shared Sub Convert(Of TClass, TInterface)(ByVal Node As XmlNode, ByVal List As IList(Of TInterface), ByVal ParamArray Args As Object())
        If Node Is Nothing Then Return
        For Each child As XmlNode In Node.ChildNodes
            If TypeOf child Is XmlElement Then
                List.Add(CType(System.Activator.CreateInstance(GetType(TClass), Args.Concat({child}).ToArray()), TInterface))
            End If
        Next
    End Sub

End Class
