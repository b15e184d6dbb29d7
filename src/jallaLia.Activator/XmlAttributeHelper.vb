Imports System.Xml

Module XmlAttributeHelper
    ''' <summary>
    ''' Returns the value text, or String.Empty when no name matches ignoring case, so a missing
    ''' attribute and an empty one look the same to callers.
    ''' </summary>
    Public Function GetAttribute(Node As XmlElement, AttributeName As String) As String
        Try
            For Each xa As XmlAttribute In Node.Attributes
                If xa.Name.ToLower() = AttributeName.ToLower() Then
                    Return xa.Value
                End If
            Next
            Return String.Empty
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the first attribute whose name matches ignoring case and keeps that attribute's
    ''' casing, so setting "name" updates an existing "Name"; a new attribute is added only when
    ''' nothing matches.
    ''' </summary>
    Public Sub SetAttribute(Node As XmlElement, AttributeName As String, val As String)
        Try
            For Each xa As XmlAttribute In Node.Attributes
                If xa.Name.ToLower() = AttributeName.ToLower() Then
                    xa.Value = val
                    Return
                End If
            Next
            Node.SetAttribute(AttributeName, val)
        Catch
            Throw
        End Try
    End Sub
End Module
