Imports EActivationType = jallaLia.Contracts.IActivator.EActivationType
Imports EInfoType = jallaLia.Contracts.IActivator.EInfoType
Imports System.Xml
Imports System.Text
Imports jallaLia.Contracts

''' <summary>
''' Holds one activation's state and converts it to and from two forms: an XML element read through
''' Activator helpers, and a Base64 text of "name*@*value" fields joined by "^^", which Serialize
''' writes and the String constructor reads back by position.
''' </summary>
Friend NotInheritable Class ActivationData

    Implements IActivation

    ''' <summary>
    ''' Names the XML attribute that holds the GUID, the same attribute name the XML constructor
    ''' reads.
    ''' </summary>
    Friend Const IdentAttribute As String = "guid"
#Region "Properties"
    ''' <summary>
    ''' Set only by the constructor that receives an owner Activator; otherwise it stays Nothing.
    ''' </summary>
    Dim m_ParentActivator As jallaLia.Activator.Activator = Nothing

    ''' <summary>
    ''' Every constructor creates this list, the String one through Me.New, so Modules, ModulesValue
    ''' and SetModulesValue never see Nothing.
    ''' </summary>
    Dim m_Modules As IList(Of IModule) = Nothing

    Dim m_ActivationCode As String
    Dim m_ActivationType As EActivationType
    Dim m_Deactivated As Boolean
    ''' <summary>
    ''' Holds a Date for itDate and itTime or an Integer for itCount, matching m_InfoType; Serialize
    ''' and the String constructor both pick their conversion from that type.
    ''' </summary>
    Dim m_Info As Object
    Dim m_InfoType As EInfoType
    Dim m_IsDemo As Boolean

    Dim m_PrCode As String
    Dim m_GUID As String
    Dim m_LicenceNumber As String = String.Empty
    Dim m_Params As String = String.Empty

    Public Property ActivationCode As String Implements IActivation.ActivationCode
        Get
            Return m_ActivationCode
        End Get
        Set(value As String)
            m_ActivationCode = value
        End Set
    End Property

    Public Sub New()
        m_Modules = New List(Of IModule)
    End Sub

    ''' <summary>
    ''' Builds the record from an XML element whose attributes hold each field as text; any failure
    ''' is rethrown to the caller.
    ''' </summary>
    Public Sub New(ByVal XMLFileNode As XmlElement)
        Try
            ''get Deserialization
            m_Modules = New List(Of IModule)
            ' Fills m_Modules from the "modules" child element, using Module as the concrete type
            ' of each entry.
            jallaLia.Activator.Activator.Convert(Of jallaLia.Activator.[Module], IModule)(XMLFileNode.SelectSingleNode("modules"), m_Modules)

            GUID = jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "guid").Value
            ' The attribute stores the enum's integer value as text, for example "1", which is
            ' converted to Integer and then to the enum.
            m_ActivationType = CType(jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "activationType").Value, Integer)
            m_InfoType = CType(jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "infoType").Value, Integer)
            m_Info = jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "info").Value
            m_IsDemo = CBool(jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "isDemo").Value)
            m_Deactivated = CBool(jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "deactivated").Value)
            m_PrCode = jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "prcode").Value
            m_ActivationCode = jallaLia.Activator.Activator.GetAttribute(XMLFileNode, "activationCode").Value
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new record as a date-limited demonstration whose Info is today's date at midnight,
    ''' and keeps the owner and the parameter text given by the caller.
    ''' </summary>
    Public Sub New(ByVal ownerActivator As jallaLia.Activator.Activator, ByVal ActivationParams As String)
        Try
            m_Modules = New List(Of IModule)
            m_ParentActivator = ownerActivator
            m_Params = ActivationParams
            m_ActivationType = EActivationType.atDemonstration
            m_InfoType = EInfoType.itDate
            m_Info = Today.Date
        Catch
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds a record from Serialize-style text: Base64 of fields separated by "^^", followed by
    ''' the Base64 module XML.
    ''' </summary>
    Public Sub New(ByVal SerializedActivationString As String)
        ''Default constructor
        Me.New()
        Try
            ' Decodes with the system default code page, the same encoding
            ' SerializeModulesToXmlString uses for the module XML.
            Dim decoded As String = Encoding.Default.GetString(Convert.FromBase64String(SerializedActivationString))
            Dim Sep2 As String = "^^"

            Dim List() As String = Split(decoded, Sep2)
            Dim Sep1 As String = "*@*"

            ' Fields are read by position, not by name: each part is split on "*@*" and index 1 is
            ' the value, so "isdemo*@*True" gives "True" and CBool turns it into True.
            Me.ActivationType = CInt(Split(List(0), Sep1)(1))
            Me.InfoType = CInt(Split(List(1), Sep1)(1))
            Dim val As String = Split(List(2), Sep1)(1)
            ' Any other InfoType leaves Info at its default of Nothing.
            Select Case Me.InfoType
                Case EInfoType.itDate
                    Me.Info = Date.Parse(val)
                Case EInfoType.itTime
                    Me.Info = Date.Parse(val)
                Case EInfoType.itCount
                    Me.Info = CInt(val)
            End Select

            Me.IsDemo = CBool(Split(List(3), Sep1)(1))
            Me.Deactivated = CBool(Split(List(4), Sep1)(1))

            Me.LicenceNumber = Split(List(5), Sep1)(1)
            Me.ProductCode = Split(List(6), Sep1)(1)
            Me.ActivationCode = Split(List(7), Sep1)(1)
            Me.GUID = Split(List(8), Sep1)(1)

            ' Each "^^"-separated piece of this part is Base64 of one module's XML, which becomes
            ' one Module.
            Dim DL() As String = Split(List(9), "^^")
            Dim toXmlDoc As New XmlDocument
            For Each ss As String In DL
                Dim dc As String = Encoding.Default.GetString(Convert.FromBase64String(ss))
                ' LoadXml replaces the previous content, so a single XmlDocument serves every
                ' piece and each Module receives that iteration's root element.
                toXmlDoc.LoadXml(dc)
                m_Modules.Add(New jallaLia.Activator.[Module](toXmlDoc.DocumentElement))
            Next
        Catch
            Throw
        End Try
    End Sub

#End Region
#Region "Public Interface"
    ''' <summary>
    ''' The setters of ActivationType, Deactivated, Info, InfoType, IsDemo and ProductCode call this
    ''' after storing their value; the GUID, LicenceNumber and Params setters do not.
    ''' </summary>
    Private Sub UpdateActivator()
    End Sub
    Public Property ActivationType As EActivationType Implements IActivation.ActivationType
        Get
            Return m_ActivationType
        End Get
        Set(value As EActivationType)
            m_ActivationType = value
            UpdateActivator()
        End Set
    End Property
    Public Property Deactivated As Boolean Implements IActivation.Deactivated
        Get
            Return m_Deactivated
        End Get
        Set(value As Boolean)
            m_Deactivated = value
            UpdateActivator()
        End Set
    End Property
    Public Property Info As Object Implements IActivation.Info
        Get
            Return m_Info
        End Get
        Set(value As Object)
            m_Info = value
            UpdateActivator()
        End Set
    End Property
    Public Property InfoType As EInfoType Implements IActivation.InfoType
        Get
            Return m_InfoType
        End Get
        Set(value As EInfoType)
            m_InfoType = value
            UpdateActivator()
        End Set
    End Property
    Public Property IsDemo As Boolean Implements IActivation.IsDemo
        Get
            Return m_IsDemo
        End Get
        Set(value As Boolean)
            m_IsDemo = value
            UpdateActivator()
        End Set
    End Property
    Public Property ProductCode As String Implements IActivation.ProductCode
        Get
            Return m_PrCode
        End Get
        Set(value As String)
            m_PrCode = value
            UpdateActivator()
        End Set
    End Property
    Public Property GUID As String Implements IActivation.GUID
        Get
            Return m_GUID
        End Get
        Set(value As String)
            m_GUID = value
        End Set
    End Property

    Public Property LicenceNumber As String Implements IActivation.LicenceNumber
        Get
            Return m_LicenceNumber
        End Get
        Set(value As String)
            m_LicenceNumber = value
        End Set
    End Property

    Public Property Params As String Implements IActivation.Params
        Get
            Return m_Params
        End Get
        Set(value As String)
            m_Params = value
        End Set
    End Property

    Public ReadOnly Property Modules As IList(Of IModule) Implements IActivation.Modules
        Get
            Return m_Modules
        End Get
    End Property
    ''' <summary>
    ''' Adds up the Value of every held module; when each module carries a distinct bit, the sum
    ''' equals the mask given to SetModulesValue, for example 1 + 4 = 5.
    ''' </summary>
    Public ReadOnly Property ModulesValue As Integer Implements IActivation.ModulesValue
        Get
            Dim tot As Integer = 0
            For Each md As IModule In m_Modules
                tot += md.Value
            Next
            Return tot
        End Get
    End Property

    ''' <summary>
    ''' Treats value as a bit mask over the product's modules: with value 5 and modules worth 1, 2
    ''' and 4, the modules worth 1 and 4 are kept, because 5 And 2 is 0.
    ''' </summary>
    Public Sub SetModulesValue(ByVal product As IProduct, value As Integer) Implements IActivation.SetModulesValue
        Try
            ' Clearing first makes the list reflect only this mask, not earlier selections.
            m_Modules.Clear()
            For Each md As IModule In product.Modules
                If (value And md.Value) <> 0 Then
                    ' Stores a Module built from a clone, so the record never shares the product's
                    ' own module instance.
                    m_Modules.Add(New jallaLia.Activator.[Module](md.Clone))
                End If
            Next
        Catch
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Joins each module's element XML, encoded with the default code page and then Base64, using
    ''' "^^" as the separator.
    ''' </summary>
    Private Function SerializeModulesToXmlString() As String
        Try
            Dim ss As String = String.Empty
            For Each m As IModule In m_Modules
                If Not String.IsNullOrEmpty(ss) Then
                    ss += "^^"
                End If
                ss += Convert.ToBase64String(Encoding.Default.GetBytes(CType(m, jallaLia.Activator.[Module]).GetElement().OuterXml))
            Next
            Return ss
        Catch
            ' Any exception, such as an IModule that is not a Module failing the CType, yields an
            ' empty module part.
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Writes the fields in the order the String constructor reads them, each as "name*@*value^^",
    ''' and appends the module part last.
    ''' </summary>
    Public Function Serialize() As String Implements IActivation.Serialize
        Try
            Dim parametriString As String = "activationType*@*" & CType(m_ActivationType, Integer).ToString & "^^"
            parametriString += "infoType*@*" & CType(m_InfoType, Integer).ToString & "^^"
            ' The info field is written only when m_Info is set.
            If (Not m_Info Is Nothing) Then
                Select Case m_InfoType
                    Case EInfoType.itDate
                        ' Dates keep only the day, while itTime keeps the time to the second; both
                        ' forms are read back with Date.Parse.
                        parametriString += "info*@*" & Format(CDate(m_Info), "yyyy-MM-dd") & "^^"
                    Case EInfoType.itTime
                        parametriString += "info*@*" & Format(CDate(m_Info), "yyyy-MM-dd HH:mm:ss") & "^^"
                    Case EInfoType.itCount
                        parametriString += "info*@*" & CInt(m_Info).ToString & "^^"
                End Select
            End If
            ' Boolean.ToString gives "True" or "False", which CBool accepts when the text is read
            ' back.
            parametriString += "isdemo*@*" & m_IsDemo.ToString & "^^"
            parametriString += "deactivated*@*" & m_Deactivated.ToString & "^^"
            parametriString += "lcncnmbr*@*" & m_LicenceNumber & "^^"
            parametriString += "prcode*@*" & m_PrCode & "^^"
            parametriString += "actcode*@*" & m_ActivationCode & "^^"
            parametriString += "actcode*@*" & m_GUID & "^^"
            parametriString += SerializeModulesToXmlString()

            Return parametriString
        Catch
            Throw
        End Try
    End Function
End Class
