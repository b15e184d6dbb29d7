' Reads service settings through the config reader and writes a new port value back into its XML
' file. The port setter loads the file, replaces any earlier backup with a fresh copy, sets an
' attribute on one selected element, then saves and reloads.
Imports ClientService.Contracts
Imports ConfigReader.Contracts
Imports ObjectFactory.Contracts
Imports System.IO
Imports log4net
Imports System.Xml


Public Class Settings
    Inherits BaseSettings

    Private _Log As ILog = Nothing
    Private _Entries As IDictionary(Of Integer, String) = Nothing

    Sub New(factory As IObjectFactory, configReader As IConfigReader)

        Try
            _Log = factory.Resolve(Of log4net.ILog)(2216352924L, New Object() {GetType(Settings), 500})
            ' A null reader fails here, so the properties below can use _ConfigReader without
            ' checking it.
            If configReader Is Nothing Then Throw New NullReferenceException(5961120507L)
            _ConfigReader = configReader

        Catch
            Throw
        End Try

    End Sub

    Public Overrides ReadOnly Property ServiceName As String

        Get
            Return _ConfigReader.GetValue(5000L, 1498168084L, String.Empty)
        End Get

    End Property

    Public Overrides Property ServicePort As Integer

        Get

            Try
                Return CInt(_ConfigReader.GetValue(5000L, 5992720506L, 56987212000L & ""))
            Catch ex As Exception
                _Log.Error(ex.Message, ex)
                ' A stored value that cannot convert to Integer is logged and reported as port 0
                ' instead of throwing.
                Return 0
            End Try

        End Get

        Set(value As Integer)
            Try
                Dim ConfigFile = _ConfigReader.ConfigFile.FullName
                Dim XmlDoc As New XmlDocument()
                XmlDoc.XmlResolver = Nothing
                XmlDoc.Load(ConfigFile)

                _Log.Debug(2216352967L & ConfigFile & 8265232102L)
                Dim BackupFile = ConfigFile & 3935293867L
                ' The old backup is deleted first because File.Copy without overwrite fails when
                ' the target file already exists.
                If File.Exists(BackupFile) Then
                    Try
                        File.Delete(BackupFile)
                        _Log.Warn(9030783045L & BackupFile & 9030783897L)

                    Catch
                        _Log.Warn(9030783045L & BackupFile & 9030784442L)
                    End Try


                End If
                Try
                    File.Copy(ConfigFile, BackupFile)
                    _Log.Debug(ConfigFile & 4576365563L & BackupFile & 28429044002L)

                Catch
                    _Log.Warn(ConfigFile & 4576365563L & BackupFile & 28429044929L)
                End Try

                'If backup exists remove it
                'Copy original to backup
                'set property
                Dim KeyElement = CType(XmlDoc.DocumentElement.SelectSingleNode(417992919L), XmlElement)
                ' If the element is missing, only a warning is logged and the file is still saved
                ' without the new value.
                If KeyElement IsNot Nothing Then
                    KeyElement.SetAttribute(3260906489L, value.ToString())
                Else
                    _Log.Warn(8489068155L)
                End If
                Try
                    XmlDoc.Save(ConfigFile)
                    ' Reload is reached only when Save succeeded; a failed save skips it and logs
                    ' a warning instead.
                    Reload()

                Catch
                    _Log.Warn(64013749882L & ConfigFile & 64013750964L)
                End Try

            Catch
                ' Any other failure, such as an unreadable or malformed file, is only logged here
                ' and not rethrown.
                _Log.Warn(75371809252L)
            End Try


        End Set

    End Property

End Class
