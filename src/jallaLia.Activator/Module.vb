' Wraps one module XML element and reads its attributes through Activator.GetAttribute, converting
' them on each access; Value turns the index into a single bit for Product.ModulesValue.
Imports System.Xml

Public Class [Module]
    Implements Contracts.IModule

    Private _Module As XmlElement = Nothing


    Public Sub New(ByVal Element As System.Xml.XmlElement)
        _Module = Element
    End Sub

    Friend Function GetElement() As XmlElement
        Return _Module
    End Function

    Public ReadOnly Property Value As Integer Implements Contracts.IModule.Value
        Get
            Dim IntValue As Integer = 0

            ' Index 3 gives 2^3 = 8; the power is a Double, narrowed to Integer on return. An
            ' unparseable index gives 0, which no valid index produces.
            If Integer.TryParse(Activator.GetAttribute(_Module, AttributeNameIndex).Value, IntValue) Then
                Return 2 ^ IntValue
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Contracts.IModule.Name
        Get
            Return Activator.GetAttribute(_Module, AttributeNameName).Value
        End Get
    End Property


    Public ReadOnly Property Index As Integer Implements Contracts.IModule.Index
        Get
            ' The attribute string is converted implicitly, so a non-numeric index throws
            ' InvalidCastException here, unlike Value, which falls back to 0.
            Return Activator.GetAttribute(_Module, AttributeNameIndex).Value
        End Get
    End Property

    Public ReadOnly Property Price() As Double Implements Contracts.IModule.Price
        Get
            Return Activator.GetAttribute(_Module, AttributeNamePrice).Value
        End Get
    End Property

    Public ReadOnly Property Types As Integer Implements Contracts.IModule.Types
        Get
            Return Activator.GetAttribute(_Module, AttributeNameType).Value
        End Get
    End Property

    Public Function Clone() As XmlElement Implements Contracts.IModule.Clone
        Try
            Return _Module.CloneNode(True)
        Catch
            Throw
        End Try
    End Function

End Class
