Imports ClientService.Contracts
Imports ConfigReader.Contracts
Imports Security.Contracts

''' <summary>
''' The licence web service connection, read from the "Connection" section of the licence config.
''' </summary>
Public Class ConnectionSettings
    Inherits WorkerSettings

    ''' <summary>
    ''' Every key below is read from this section.
    ''' </summary>
    Private Const Section As String = "Connection"

    ''' <summary>
    ''' Only the reader is kept; the security argument is not stored.
    ''' </summary>
    Public Sub New(ByVal configReader As IConfigReader, ByVal security As ISecurity)
        _ConfigReader = configReader
    End Sub

    Public ReadOnly Property WebServiceUrl As String
        Get
            ' Each property queries the reader on every access, so a reload shows up on the next
            ' read. The literal is what comes back when the key is missing.
            Return _ConfigReader.GetValue(Section, "WebServiceUrl", "http://localhost:8733/LizenzService/")
        End Get
    End Property

    Public ReadOnly Property WsAESkey As String
        Get
            Return _ConfigReader.GetValue(Section, "WsAESkey", String.Empty)
        End Get
    End Property

    Public ReadOnly Property APNHash As String
        Get
            Return _ConfigReader.GetValue(Section, "APNHash", String.Empty)
        End Get
    End Property

    Public ReadOnly Property WebServiceCredentialUser As String
        Get
            Return _ConfigReader.GetValue(Section, "WebServiceCredentialUser", String.Empty)
        End Get
    End Property

    Public ReadOnly Property WebServiceCredentialPass As String
        Get
            Return _ConfigReader.GetValue(Section, "WebServiceCredentialPass", String.Empty)
        End Get
    End Property

    Public ReadOnly Property UseWSCredentials As Boolean
        Get
            ' CBool accepts "True" or "False" in any case, and numeric text; any other text throws
            ' InvalidCastException.
            Return CBool(_ConfigReader.GetValue(Section, "UseWSCredentials", "False"))
        End Get
    End Property

    Public ReadOnly Property UseDefaultWSCredentials As Boolean
        Get
            Return CBool(_ConfigReader.GetValue(Section, "UseDefaultWSCredentials", "False"))
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds before the first poll for an answer.
    ''' </summary>
    Public ReadOnly Property WaitTime1 As Integer
        Get
            ' CInt throws on non-numeric text, so a bad entry fails on each read and does not fall
            ' back to the default.
            Return CInt(_ConfigReader.GetValue(Section, "WaitTime1", "100"))
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds to wait for an answer at most.
    ''' </summary>
    Public ReadOnly Property WaitMaxTime As Integer
        Get
            Return CInt(_ConfigReader.GetValue(Section, "WaitMaxTime", "2000"))
        End Get
    End Property

    Public ReadOnly Property WsConnectTimeOut As Integer
        Get
            ' Read with the same CInt conversion as the wait times; it defaults to 30000.
            Return CInt(_ConfigReader.GetValue(Section, "WsConnectTimeOut", "30000"))
        End Get
    End Property

End Class
