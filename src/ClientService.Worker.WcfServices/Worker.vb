Imports ObjectFactory.Contracts
Imports System.IO
Imports log4net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml
Imports System.ServiceModel
Imports ClientService.Contracts
Imports Security.Contracts
Imports ConfigReader.Contracts
Imports LizenzService.Contracts

Public Class Worker
    Inherits ClientService.Contracts.BaseWorker
    ''' <summary>
    ''' Resolved in RunBeforeInit and passed to ConnectionSettings; DoWork also uses it to decode
    ''' the Base64 payload of command 200.
    ''' </summary>
    Private m_Security As ISecurity = Nothing
    ''' <summary>
    ''' Supplies HexFromString and StringFromHex, which carry error text inside "Err:" replies; it
    ''' is resolved in Initialize.
    ''' </summary>
    Private m_Core As ClientService.Contracts.ICore = Nothing
    Private m_GlobalSettings As ClientService.Contracts.ISettings = Nothing
    Private m_ConfigFile As FileInfo = Nothing
    ''' <summary>
    ''' Connection values read from the license configuration file in RunBeforeInit. WebServiceUrl,
    ''' the wait times, the timeouts, the key and the credentials used by the other methods all come
    ''' from here.
    ''' </summary>
    Private m_Settings As ConnectionSettings = Nothing
    ''' <summary>
    ''' Web service client built by InitLizenz; every forwarded command goes through its Responder.
    ''' RemoteRequest checks it for Nothing; the other senders rely on InitLizenz having succeeded.
    ''' </summary>
    Private m_Client As LizenzService.Contracts.IWCFClient = Nothing
    Private m_Log As ILog = Nothing
    ''' <summary>
    ''' When True, RemoteRequest logs each answer it waits for. RunAfterInit sets it from the
    ''' settings, and it stays False until then or when the value does not parse.
    ''' </summary>
    Private m_DebugAnswers As Boolean = False
    ''' <summary>
    ''' The license configuration file on disk, read and rewritten by DeserializeSettings and
    ''' SetProxySettings.
    ''' </summary>
    Private m_LizenzConfigFile As FileInfo = Nothing
    ''' <summary>
    ''' Cache for GetClientServiceWorker; it stays Nothing until a resolve succeeds.
    ''' </summary>
    Private m_ServiceWorker As ClientService.Contracts.IServiceWorker = Nothing
    ''' <summary>
    ''' Cache for GetClientServiceConfig, filled from the reply to command 1001.
    ''' </summary>
    Private m_LizenzConfig As XmlDocument = Nothing
    ''' <summary>
    ''' Initialization vector shared by Encrypt and Decrypt; both must use the same bytes for a
    ''' value written by Encrypt to be read back by Decrypt.
    ''' </summary>
    Private m_IV() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

    ''' <summary>
    ''' Entry point for one command: Data carries the payload in and the reply out. The command ID
    ''' picks the handler, and IDs not listed below leave Data as it came in. Any exception ends in
    ''' the outer catch, which turns Data into "Err:" followed by the hex form of the stack trace.
    ''' </summary>
    Public Overrides Sub DoWork(ByVal Message As ClientService.Contracts.IMessage, ByRef Data As String)
        Try
            m_Log.Info("Worker ID: " & Message.WorkerID.ToString() & ", Command ID: " & Message.CommandID.ToString() & ", Request: " & Message.IsRequest.ToString() & ": " & DateTime.Now.ToLongTimeString())
            ' _IsInit becomes True only at the end of RunAfterInit, so every command before that
            ' is answered with an error reply.
            If Not _IsInit Then
                Data = String.Empty
                Throw New Exception(Name & " is not initialized!")
            End If

            If Message Is Nothing Then
                Throw New ArgumentException("Argument Message is nothing!")
            End If
            Dim sMsg() As String
            ' An empty or Nothing payload is never dispatched; it only produces a warning, and
            ' Data stays as it is.
            If Not String.IsNullOrEmpty(Data) Then
                Select Case Message.CommandID
                    ' Both remote request kinds share one parser. RemoteRequest tells them apart
                    ' by CommandID and uses IsRequest to decide whether to wait for a result.
                    Case 1, 2
                        Me.RemoteRequest(Message.CommandID, Message.IsRequest, Data)

                    ' The payload is forwarded unchanged and replaced by the reply.
                    Case 4
                        Me.WriteInDatabase(Data)

                    ' Data becomes the value written into the first attribute of the client XML
                    ' that AppUpdate fetches.
                    Case 5
                        Me.AppUpdate(Data)
                    ' Data holds the file name, the folder and the content separated by '|'.
                    Case 101
                        Me.WriteFile(Data)

                    ' The worker's name is appended before sending. An error reply arrives as
                    ' "Err:" plus hex; it is decoded back to plain text with the prefix dropped,
                    ' so the caller gets the message without the marker.
                    Case 32
                        Data = Data & ", My Name: " & Me.Name
                        Data = Me.m_Client.Responder.SendRequest(3544, Data)
                        ' Replies shorter than four characters are passed back unchanged.
                        If (Data.Length >= 4) Then
                            If (Data.Substring(0, 4) = "Err:") Then
                                Data = Me.m_Core.StringFromHex(Data.Substring(4))
                            End If
                        End If
                    ' The payload is Base64 text, and after decoding only the part before the
                    ' first '@' is kept. For example, a decoded "abc@def" gives "abc". A decode
                    ' error is swallowed and leaves Data as received.
                    Case 200
                        Try
                            sMsg = Me.m_Security.FromBase64(m_Security.GetBytes(Data)).Split("@"c)
                            Dim Dat As String = String.Empty
                            If sMsg.Count > 0 Then
                                Dat = sMsg(0)
                            End If
                            Data = Dat
                        Catch

                        End Try

                    ' Forwarded with 3000 added to the ID, so command 305 goes out as 3305. IDs
                    ' 310 and 320 are outside these ranges and fall through with Data unchanged.
                    Case 300 To 309, 311 To 319, 321 To 399
                        Data = Me.m_Client.Responder.SendRequest(3000 + Message.CommandID, Data)
                    ' The payload is a serialized proxy settings object. A parse error comes back
                    ' as "Err:" plus the exception message, not the hex stack trace used by the
                    ' outer catch.
                    Case 400
                        Try
                            Dim ps As ClientService.Contracts.IProxySettings = ClientService.Contracts.ProxySettings.Deserialize(Data)
                            Data = Me.SetProxySettings(ps)
                        Catch ex As Exception
                            Data = "Err:" & ex.Message
                        End Try

                End Select
            Else
                ' Log-only branch; no reply is built.
                If Message.IsRequest Then
                    m_Log.Warn("No data for RemoteRequest received!")
                Else
                    Select Case Message.CommandID
                        Case Else
                            m_Log.Warn(StringTable.GetString(689207277))
                    End Select

                End If

            End If
            ' This second log line marks when the reply is ready, pairing with the first line for
            ' timing.
            m_Log.Info("Worker ID: " & Message.WorkerID.ToString() & ", Command ID: " & Message.CommandID.ToString() & ", Request: " & Message.IsRequest.ToString() & ", Answer: " & DateTime.Now.ToLongTimeString())
        Catch ex As Exception
            m_Log.Error(ex.Message, ex)
            ' Hex keeps the multi-line stack trace in one string, and receivers can still test the
            ' first four characters for "Err:".
            Data = "Err:" & Me.m_Core.HexFromString(ex.StackTrace.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Remote Request auf einen Service ausfuehren
    ''' </summary>
    ''' <param name="msg">Services, Methode, Message(Parameter) getrennt durch | </param>
    ''' <remarks></remarks>
    Private Sub RemoteRequest(ByVal CommandID As Integer, ByVal request As Boolean, ByRef msg As String)
        ' msg is split on '|'. Field 0 must convert with CInt, and field 1 is passed on as text;
        ' the method name and the optional parameter sit further right depending on the layout.
        ' Exceptions are rethrown, so DoWork turns them into an "Err:" reply.
        Try

            Dim sMsg() As String = Split(msg, "|")
            Dim LastRequest As String = String.Empty
            Dim Answer As String = String.Empty
            Try
                Try
                    Dim sMethode As String
                    Dim Message As String
                    '1 Remote Request
                    '2 RemoteVersionUpdate

                    Dim sMsgTypes As Integer = 0
                    ' The layout is chosen by marker text in msg. IndexOf > 0 means a marker at
                    ' the very first character does not count, and without either marker the call
                    ' fails.
                    If (msg.IndexOf("Request/DoNothing") > 0) Then
                        sMsgTypes = 9
                    ElseIf (msg.IndexOf(StringTable.GetString(689207087)) > 0) Then
                        sMsgTypes = 8
                    Else
                        Throw New ArgumentException("No Messagetype found in " & msg & StringTable.GetString(689207047))
                    End If
                    sMethode = String.Empty
                    Message = String.Empty
                    ' In the "Request/DoNothing" layout at least five fields are needed. The
                    ' method name is the fixed string-table prefix plus field 4, and field 5, if
                    ' present, is the parameter.
                    If (sMsgTypes = 9) Then
                        'Version 2

                        If (sMsg.Length > 4) Then
                            sMethode = StringTable.GetString(689207087) & sMsg(4)
                            If (sMsg.Length > 5) Then
                                Message = sMsg(5)
                            End If
                        Else
                            Throw New ArgumentException(StringTable.GetString(689207167) & msg & StringTable.GetString(689207047))
                        End If
                    Else
                        'Version 1
                        If (sMsg.Length > 3) Then
                            ' In the other layout at least four fields are needed; field 2 is the
                            ' method and field 3 the parameter. For "a|b|c|d" this gives method c
                            ' and parameter d.
                            sMethode = sMsg(2)
                            If (sMsg.Length > 3) Then
                                Message = sMsg(3)
                            End If
                        Else
                            Throw New ArgumentException(StringTable.GetString(689207130) & msg & StringTable.GetString(689207047))
                        End If
                    End If

                    ' This check comes after parsing, so malformed input is reported before a
                    ' missing client. Both missing-client cases return a hex "Err:" reply instead
                    ' of throwing.
                    If (Me.m_Client Is Nothing) Then
                        msg = "RemoteRequest: Service is nothing!"
                        Me.m_Log.Error(msg)
                        msg = "Err:" & Me.m_Core.HexFromString(msg)
                        Exit Sub
                    Else
                        If (Me.m_Client.Responder Is Nothing) Then
                            msg = "RemoteRequest: Responder is nothing!"
                            Me.m_Log.Error(msg)
                            msg = "Err:" & Me.m_Core.HexFromString(msg)
                            Exit Sub
                        End If
                    End If
                    ' Command 1 always sends without a parameter. Command 2 adds the parameter
                    ' only when it is non-empty; otherwise it behaves like command 1.
                    Select Case CommandID
                        Case 1
                            'Message = methode|data|conid
                            LastRequest = Me.m_Client.Responder.Request(CInt(sMsg(0)), sMsg(1), sMethode)
                        Case 2
                            'Message = methode||data|conid
                            If (Not String.IsNullOrEmpty(Message)) Then
                                LastRequest = Me.m_Client.Responder.Request2(CInt(sMsg(0)), sMsg(1), sMethode, Message)
                            Else
                                LastRequest = Me.m_Client.Responder.Request(CInt(sMsg(0)), sMsg(1), sMethode)
                            End If

                    End Select
                Catch ex As Exception
                    m_Log.Error(ex.Message, ex)
                    Throw
                End Try

                ' An "Err:" reply from the send is passed straight back. Any other reply is kept
                ' in Answer and used to poll for the result.
                If Left(LastRequest, 4) = "Err:" Then
                    msg = LastRequest
                Else
                    Answer = LastRequest
                    m_Log.Debug("Request-Antwort = " & Answer)

                    LastRequest = String.Empty
                    ' Only requests wait for a result; non-requests return an empty msg once the
                    ' send has succeeded.
                    If (request) Then
                        Dim DTNOW As DateTime = Now
                        ' Polling with a growing pause: each sleep is three times the previous
                        ' one, so with WaitTime1 = 100 ms the pauses are 100, 300, 900 and 2700
                        ' ms. The loop ends when Response returns a non-empty value or when the
                        ' elapsed time reaches WaitMaxTime ms. A pause that has already started
                        ' still finishes, so the total can exceed WaitMaxTime.
                        Dim SleepTime As Integer = Me.m_Settings.WaitTime1
                        While (String.IsNullOrEmpty(LastRequest) And Now - DTNOW < New TimeSpan(0, 0, 0, 0, Me.m_Settings.WaitMaxTime))
                            System.Threading.Thread.Sleep(SleepTime)
                            SleepTime = SleepTime + (SleepTime + SleepTime)
                            m_Log.Debug("Wait Answer from remote Server (" & DateTime.Now.ToString("HH:mm:ss"))
                            Try
                                ' An error from Response is logged together with the first reply
                                ' and rethrown, which ends the wait.
                                LastRequest = Me.m_Client.Responder.Response(Answer)
                            Catch
                                m_Log.Error("Error by Response of  = " & Answer)
                                Throw
                            End Try
                        End While
                        ' On timeout, msg becomes an "Err:" text that quotes the first reply;
                        ' unlike the other error paths it is not hex-encoded.
                        If (String.IsNullOrEmpty(LastRequest)) Then
                            msg = "Err: No Answer from Request(" & Answer & StringTable.GetString(689206881)
                            If (Me.m_DebugAnswers) Then
                                m_Log.Debug("Answer is empty: " & Answer)
                            End If
                        Else
                            ' The polled result becomes the reply as is, including any "Err:" text
                            ' it carries.
                            msg = LastRequest
                            If (Me.m_DebugAnswers) Then
                                m_Log.Debug("The Answer of " & Answer & " is " & msg)
                            End If
                        End If
                    Else
                        msg = String.Empty

                    End If
                End If
            Catch
                Throw
            End Try
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Consolen App mit Daten starten
    ''' </summary>
    ''' <param name="msg">Message mit AppName|Appdata</param>
    ''' <remarks></remarks>
    Private Sub AppUpdate(ByRef msg As String)
        ' Fetches the client XML from the IServiceWorker by sending it command 1514, puts msg into
        ' the root element's first attribute and forwards the changed XML with ID 3004. Every
        ' failure, including a root element without attributes, becomes "Err:" plus the exception
        ' message instead of being rethrown.
        Try

            Dim fBody As System.Text.UTF8Encoding = New System.Text.UTF8Encoding

            ' Resolved anew on each call rather than through the cache in GetClientServiceWorker.
            Dim ClientServiceWorker As ClientService.Contracts.IServiceWorker = ServiceLocator.Resolve(Of ClientService.Contracts.IServiceWorker)(StringTable.GetString(689205650), New Object() {})
            If (ClientServiceWorker IsNot Nothing) Then
                If ClientServiceWorker.IsInit Then
                    Dim smessages As String = String.Empty
                    Dim Message As ClientService.Contracts.IMessage = New ClientService.Contracts.Message(1514)
                    ClientServiceWorker.DoWork(Message, smessages)
                    ' The reply is Base64, and its bytes are read with the system default code
                    ' page, while the outgoing XML below is encoded as UTF-8.
                    Dim myString As String = System.Text.Encoding.Default.GetString(Convert.FromBase64String(smessages))
                    Dim clientxml As New Xml.XmlDocument
                    clientxml.LoadXml(myString)
                    ' Only the first attribute is changed, whatever its name, so attribute order
                    ' in the XML decides which one.
                    clientxml.DocumentElement.Attributes(0).Value = msg
                    smessages = Convert.ToBase64String(fBody.GetBytes(clientxml.OuterXml))
                    smessages = Me.m_Client.Responder.SendRequest(3004, smessages)
                    ' A reply shorter than four characters makes Substring throw, and the catch
                    ' reports that as "Err:". In all other cases the raw reply goes back to the
                    ' caller.
                    If (smessages.Substring(0, 4) <> "Err:") Then
                        m_Log.Debug(StringTable.GetString(689205635))
                    End If
                    msg = smessages
                Else
                    msg = "Err: ClientServiceWorker is not init!"
                End If
            Else
                msg = "Err: ClientServiceWorker is nothing!"
            End If
        Catch ex As Exception
            m_Log.Error(ex.Message, ex)
            msg = "Err:" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Write SQL Statement
    ''' </summary>
    ''' <param name="sSqlStats"></param>
    ''' <remarks></remarks>
    Private Sub WriteInDatabase(ByRef sSqlStats As String)
        ' Forwards the statement text with ID 3004. A success reply is replaced by a fixed
        ' string-table text, and "Err:" replies pass through. Exceptions, including a reply
        ' shorter than four characters, go up to DoWork.
        Try
            sSqlStats = Me.m_Client.Responder.SendRequest(3004, sSqlStats)
            If (sSqlStats.Substring(0, 4) <> "Err:") Then
                m_Log.Debug(StringTable.GetString(689205635))
                sSqlStats = StringTable.GetString(689205506)
            End If
        Catch
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Eine Datei schreiben mit Inhalt
    ''' </summary>
    ''' <param name="msg">Filename | Pfad | Inhalt</param>
    ''' <remarks></remarks>
    Private Sub WriteFile(ByRef msg As String)
        ' Two layouts are accepted. When msg begins with the string-table marker, fields 2, 3 and
        ' 4 are name, folder and content, and the marker is put in front of the name; otherwise
        ' fields 0, 1 and 2 are used. Content containing '|' is cut at the first one, because only
        ' a single field is taken.
        Try


            Dim sFileName As String = String.Empty
            Dim sFilePath As String = String.Empty
            Dim sContent As String = String.Empty
            Dim sMsg() As String = Split(msg, "|")
            If (msg.Substring(0, 2) = StringTable.GetString(689207087)) Then
                sFileName = StringTable.GetString(689207087) & sMsg(2)
                sFilePath = sMsg(3)
                sContent = sMsg(4)
            Else
                sFileName = sMsg(0)
                sFilePath = sMsg(1)
                sContent = sMsg(2)
            End If

            ' WriteAllText creates or overwrites the file. A missing folder, too few fields or a
            ' message shorter than two characters all end in "Err:" plus the exception message.
            IO.File.WriteAllText(IO.Path.Combine(sFilePath, sFileName), sContent)


            msg = StringTable.GetString(689205506)

        Catch ex As Exception
            msg = "Err:" & ex.Message
        End Try

    End Sub

    Friend Function BuildServiceUri(ByVal Host As String, ByVal Port As String) As String
        If Not String.IsNullOrEmpty(Host) Then
            Dim ss() As String = Me.m_Settings.WebServiceUrl.Split("/"c)
            Dim path As String = ""
            If (ss.Length > 3) Then
                path = ss(3)
            End If

            Return New ClientService.Contracts.exUri(String.Format("http://{0}:{1}/{2}", Host, Port, path)).ToString()
        Else
            Return Me.m_Settings.WebServiceUrl
        End If
    End Function

    ''' <summary>
    ''' Prueft und korrigiert die Teile in der Lizenz-Konfigurationsdatei
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeserializeSettings()

        ' Works on the file on disk, not on m_LizenzConfig. Changes are made and saved only when a
        ' "Teile" node exists under the root. Failures, such as a missing or unreadable file, are
        ' logged and not thrown.
        Try
            Dim xdLizenz As New Xml.XmlDocument
            xdLizenz.Load(Me.m_LizenzConfigFile.FullName)
            Dim xnTeileList As Xml.XmlNode = xdLizenz.DocumentElement.SelectSingleNode("Teile")
            If xnTeileList IsNot Nothing Then
                Dim intPosButtonList As Integer = 0
                Dim blnG2Start As Boolean = False

                Dim xnLstButton As New List(Of Xml.XmlElement)
                ' Collects every element whose Name is "g2start" in any letter case and ORs their
                ' Visible values; a value that does not parse counts as False.
                For Each Lizp As XmlNode In xnTeileList.ChildNodes
                    If (Lizp.GetType() Is GetType(XmlElement)) Then
                        Dim xb As XmlElement = CType(Lizp, XmlElement)
                        If (xb.HasAttribute("Name")) Then
                            If xb.GetAttribute("Name").ToLower = "g2start" Then
                                If (xb.HasAttribute("Visible")) Then
                                    Dim v As Boolean = False
                                    Boolean.TryParse(xb.GetAttribute("Visible"), v)
                                    blnG2Start = blnG2Start Or v
                                End If
                                intPosButtonList = intPosButtonList + 1
                                xnLstButton.Add(xb)
                            End If
                        End If
                    End If
                Next
                ' Unless there is exactly one such element, all of them are removed and one new
                ' "G2Start" element takes their place. For example, two entries with Visible
                ' "True" and "False" become one entry with "True", and no entry at all gives one
                ' with "False".
                If intPosButtonList <> 1 Then
                    For Each xnOldButton As XmlElement In xnLstButton
                        xnTeileList.RemoveChild(xnOldButton)
                    Next
                    Dim xnButton As XmlElement = xdLizenz.CreateElement("Teil")
                    xnButton.SetAttribute("Name", "G2Start")
                    xnButton.SetAttribute("Visible", blnG2Start.ToString())

                    xnTeileList.AppendChild(xnButton)
                End If

                ' Each remaining fix sits in its own Try, so a failure is logged and the next fix
                ' still runs.
                Try
                    Dim xeTeil As XmlElement = CType(xnTeileList.SelectSingleNode(StringTable.GetString(689205393)), XmlElement)
                    If xeTeil IsNot Nothing Then
                        Dim sVisible As String = xeTeil.GetAttribute("Visible")
                        xeTeil.SetAttribute("Visible", sVisible.Replace(StringTable.GetString(689205486), ""))
                        xeTeil.SetAttribute("Visible", sVisible.Replace(StringTable.GetString(689205469), ""))
                        xeTeil.SetAttribute("Visible", sVisible.Replace(StringTable.GetString(689205448), StringTable.GetString(689205270)))
                    End If
                Catch ex As Exception
                    Me.m_Log.Error(ex.Message, ex)
                End Try

                Try
                    ' Replaces one exact Visible value with another; any other value is left
                    ' alone.
                    Dim xeTeilValue As XmlElement = CType(xnTeileList.SelectSingleNode(StringTable.GetString(689205357)), XmlElement)
                    If xeTeilValue IsNot Nothing Then
                        Dim sValue As String = xeTeilValue.GetAttribute("Visible")
                        If sValue = StringTable.GetString(689205323) Then
                            sValue = StringTable.GetString(689205315)
                            xeTeilValue.SetAttribute("Visible", sValue)
                        End If
                    End If
                Catch ex As Exception
                    Me.m_Log.Error(ex.Message, ex)
                End Try

                Try
                    ' Adds a default element when the looked-up node is missing; existing nodes
                    ' are not touched.
                    If xnTeileList.SelectSingleNode(StringTable.GetString(689206198)) Is Nothing Then
                        Dim xnNewTeil As XmlElement = xdLizenz.CreateElement("Teil")
                        xnNewTeil.SetAttribute("Name", StringTable.GetString(689206643))
                        xnNewTeil.SetAttribute("Visible", StringTable.GetString(689206156))
                        xnTeileList.AppendChild(xnNewTeil)
                    End If
                Catch ex As Exception
                    Me.m_Log.Error(ex.Message, ex)
                End Try

                ' Saving rewrites the file even when no fix changed anything.
                xdLizenz.Save(Me.m_LizenzConfigFile.FullName)
            End If

        Catch ex As Exception
            Me.m_Log.Error(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Schreibt die Proxy Einstellungen in die Lizenz-Konfigurationsdatei
    ''' </summary>
    ''' <param name="ps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SetProxySettings(ByVal ps As ClientService.Contracts.IProxySettings) As String
        ' Normalizes ps and writes its values into Visible attributes of nodes in the license
        ' file. ps is changed in place, so the caller sees the adjusted port and cleared
        ' credentials. Returns the fixed success text, or "Err:" plus the exception message.
        Dim xeNode As XmlElement
        Dim sProxyUri As String
        Dim result As String
        Try
            ' Runs the normalization first, which saves the file, and then reloads it so the edits
            ' here start from the normalized content.
            Me.DeserializeSettings()
            Dim xdLizenz As New Xml.XmlDocument
            xdLizenz.Load(Me.m_LizenzConfigFile.FullName)
            xeNode = Nothing
            Dim serviceUri As New ClientService.Contracts.exUri(Me.m_Settings.WebServiceUrl)
            ' A blank host means no proxy, so the credentials are dropped. A HostName of Nothing
            ' throws here and is reported as "Err:".
            If String.IsNullOrEmpty(ps.HostName.Trim()) Then
                ps.UseDefaultCredentials = False
                ps.UserName = String.Empty
                ps.PassWord = String.Empty
            End If
            If ps.Port = 0 Then
                ps.Port = serviceUri.Port
            End If
            If ps.UseDefaultCredentials Then
                ps.UserName = String.Empty
                ps.PassWord = String.Empty
            End If
            ' With an empty host, BuildServiceUri returns WebServiceUrl itself, and the next check
            ' turns that into an empty proxy entry.
            sProxyUri = Me.BuildServiceUri(ps.HostName, ps.Port.ToString())
            If sProxyUri = Me.m_Settings.WebServiceUrl Then
                sProxyUri = String.Empty
            End If

            ' A missing node only logs a warning; the remaining settings are still written and the
            ' file saved.
            xeNode = CType(xdLizenz.DocumentElement.SelectSingleNode(StringTable.GetString(689206144)), XmlElement)
            If xeNode IsNot Nothing Then
                xeNode.SetAttribute("Visible", sProxyUri)
                Me.m_Log.DebugFormat(StringTable.GetString(689206233), sProxyUri)
            Else
                Me.m_Log.Warn(StringTable.GetString(689206212))
            End If

            xeNode = CType(xdLizenz.DocumentElement.SelectSingleNode(StringTable.GetString(689206044)), XmlElement)
            If xeNode IsNot Nothing Then
                xeNode.SetAttribute("Visible", ps.UseDefaultCredentials.ToString())
                Me.m_Log.DebugFormat(StringTable.GetString(689206118), ps.UseDefaultCredentials)
            Else
                Me.m_Log.Warn(StringTable.GetString(689206089))
            End If

            xeNode = CType(xdLizenz.DocumentElement.SelectSingleNode(StringTable.GetString(689205921)), XmlElement)
            If xeNode IsNot Nothing Then
                xeNode.SetAttribute("Visible", ps.UseProxyCredantials.ToString())
                Me.m_Log.DebugFormat(StringTable.GetString(689205997), ps.UseProxyCredantials)
            Else
                Me.m_Log.Warn(StringTable.GetString(689206089))
            End If

            xeNode = CType(xdLizenz.DocumentElement.SelectSingleNode(StringTable.GetString(689205967)), XmlElement)
            If xeNode IsNot Nothing Then
                xeNode.SetAttribute("Visible", ps.UserName)
                Me.m_Log.DebugFormat(StringTable.GetString(689205796), ps.UserName)
            Else
                Me.m_Log.Warn(StringTable.GetString(689206089))
            End If

            xeNode = CType(xdLizenz.DocumentElement.SelectSingleNode(StringTable.GetString(689205779)), XmlElement)
            If xeNode IsNot Nothing Then
                ' A non-empty password is stored through Encrypt and masked in the log. Encrypt
                ' returns its input unchanged when encryption fails.
                If String.IsNullOrEmpty(ps.PassWord) Then
                    xeNode.SetAttribute("Visible", String.Empty)
                    Me.m_Log.DebugFormat(StringTable.GetString(689205864), String.Empty)
                Else
                    xeNode.SetAttribute("Visible", Me.Encrypt(ps.PassWord))
                    Me.m_Log.DebugFormat(StringTable.GetString(689205864), "********")
                End If
            Else
                Me.m_Log.Warn(StringTable.GetString(689205847))
            End If

            xdLizenz.Save(Me.m_LizenzConfigFile.FullName)
            Me.m_Log.InfoFormat(StringTable.GetString(689208751), Me.m_LizenzConfigFile.FullName)
            result = StringTable.GetString(689205506)
        Catch ex As Exception
            Me.m_Log.Error(ex.Message, ex)
            result = "Err:" & ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Handler for the AfterReload event of the global settings, subscribed in Initialize; its body
    ''' is empty.
    ''' </summary>
    Private Sub SetUsers()


    End Sub

    ''' <summary>
    ''' Resolves the IServiceWorker once and caches it. A failed resolve returns Nothing and leaves
    ''' the cache empty, so the next call tries again.
    ''' </summary>
    Private Function GetClientServiceWorker() As ClientService.Contracts.IServiceWorker
        Try
            If Me.m_ServiceWorker Is Nothing Then
                Me.m_ServiceWorker = ServiceLocator.ResolveWithLog(Of ClientService.Contracts.IServiceWorker)(Me.m_Log, StringTable.GetString(689205650), New Object() {})
            End If
            Return Me.m_ServiceWorker
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gibt die Xml Konfiguration von Lizenz_config zurueck
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetClientServiceConfig(ByVal blnForce As Boolean) As XmlDocument
        ' The config is requested from the service worker with command 1001 and parsed only while
        ' m_LizenzConfig is Nothing; after that the cached document is returned. An error from the
        ' call or the parse gives a warning and returns Nothing.
        Try
            If Me.m_LizenzConfig Is Nothing Or blnForce = True Then
                If Me.GetClientServiceWorker() IsNot Nothing Then
                    If Me.m_LizenzConfig Is Nothing Then
                        Dim msg As String = String.Empty
                        Me.GetClientServiceWorker().DoWork(New ClientService.Contracts.Message(1001), msg)
                        Me.m_LizenzConfig = New Xml.XmlDocument
                        Me.m_LizenzConfig.LoadXml(msg)
                    End If
                End If
            End If
            Return Me.m_LizenzConfig
        Catch
            Me.m_Log.Warn("Lizenz Konfiguration ist nicht mehr erreichbar!")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Verschlüsselt strInput.
    ''' </summary>
    ''' <param name="strInput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Encrypt(ByVal strInput As String) As String

        ' TripleDES over the UTF-8 bytes of strInput, with the key taken from APNHash in the
        ' system default code page; the result is returned as Base64. Any error, such as a key
        ' length TripleDES rejects, returns strInput unchanged.
        Dim strOutput As String
        Try
            Dim toEncryptArray As Byte() = System.Text.Encoding.Default.GetBytes(Me.m_Settings.APNHash)

            '-- Die zu verschlüsselnde Nachricht muss vom String-Typ 
            'in ein Byte-Array umgewandelt werden. 
            Dim objUTF8 As New System.Text.UTF8Encoding
            Dim messageBytes As Byte() = objUTF8.GetBytes(strInput)

            '-- Eine Instanz der TDES-Verschlüsselung erstellen und die 
            '   benötigten Schlüssel übergeben. Anschließend wird die 
            '   Verschlüsselung erzeugt. 
            Dim objTDESProvider As New TripleDESCryptoServiceProvider
            Dim objEncryptor As ICryptoTransform = objTDESProvider.CreateEncryptor(toEncryptArray, m_IV)

            '-- Für die durch CrytoStreams ermöglichte Verschlüsselung 
            '   einen Memory Stream erstellen, der die verschlüsselten
            '   Nachrichten enthalten wird. 
            Dim objMemStream As New System.IO.MemoryStream

            '-- Die Ergebnisse der Verschlüsselung werden in den speicher 
            '   geschrieben. 
            Dim objCryptStream As New CryptoStream(objMemStream, _
               objEncryptor, CryptoStreamMode.Write)

            objCryptStream.Write(messageBytes, 0, messageBytes.Length)
            ' FlushFinalBlock writes the padded last block; without it the tail of the message
            ' would be missing from the stream.
            objCryptStream.FlushFinalBlock()

            '-- Der Speicher enthält die verschlüsselte Nachricht. 

            objMemStream.Position = 0

            ' After the flush, the stream length is the full ciphertext length, a multiple of the
            ' 8-byte block size. For example, a 5-byte password gives 8 bytes, shown as 12 Base64
            ' characters.
            Dim encode() As Byte = New [Byte](objMemStream.Length - 1) {}
            objMemStream.Read(encode, 0, objMemStream.Length)

            '-- Das Cryptostream schließen. 
            objCryptStream.Close()

            '-- Die verschlüsselte Nachricht als Base 64-verschlüsselten 
            '   String darstellen. 
            strOutput = System.Convert.ToBase64String(encode)

        Catch
            strOutput = strInput


        End Try

        Return strOutput


    End Function
    Private Function Decrypt(ByVal strInput As String) As String


        ' Reverses Encrypt with the same key source and IV and reads the decrypted bytes as UTF-8.
        ' Input that is not Base64 or fails to decrypt is returned unchanged.
        Dim strOutput As String
        Try
            Dim toEncryptArray As Byte() = System.Text.Encoding.Default.GetBytes(Me.m_Settings.APNHash)

            Dim objUTF8 As New System.Text.UTF8Encoding

            '-- Eine Instanz der TDES-Verschlüsselung erstellen und die 
            '   benötigten Schlüssel übergeben. 
            Dim objTDESProvider As New TripleDESCryptoServiceProvider
            Dim objEncryptor As ICryptoTransform = objTDESProvider.CreateDecryptor(toEncryptArray, m_IV)

            '-- Für die durch CrytoStreams ermöglichte Entschlüsselung 
            '   einen Memory Stream erstellen. 
            Dim objMemStream As New System.IO.MemoryStream

            '-- Die Ergebnisse der Entschlüsselung werden in den speicher 
            '   geschrieben. 
            Dim objCryptStream As New CryptoStream(objMemStream, _
               objEncryptor, CryptoStreamMode.Write)
            Dim messageBytes As Byte() = System.Convert.FromBase64String(strInput)

            objCryptStream.Write(messageBytes, 0, messageBytes.Length)
            ' FlushFinalBlock checks and removes the padding; a wrong key usually fails here and
            ' falls back to returning the input.
            objCryptStream.FlushFinalBlock()

            '-- Der Speicher enthält die entschlüsselte Nachricht. 

            objMemStream.Position = 0

            Dim encode() As Byte = New [Byte](objMemStream.Length - 1) {}
            objMemStream.Read(encode, 0, objMemStream.Length)

            '-- Das Cryptostream schließen. 
            objCryptStream.Close()

            strOutput = objUTF8.GetString(encode)

        Catch
            strOutput = strInput


        End Try

        Return strOutput
    End Function


    Private Function GetClientCredential(ByVal settings As ConnectionSettings) As System.Net.NetworkCredential
        ' Returns Nothing unless both user and password are set; the password setting is passed
        ' through Decrypt.
        Try
            If String.IsNullOrEmpty(settings.WebServiceCredentialUser) Or String.IsNullOrEmpty(settings.WebServiceCredentialPass) Then
                Return Nothing
            Else
                Return New System.Net.NetworkCredential(settings.WebServiceCredentialUser, Decrypt(settings.WebServiceCredentialPass))
            End If
        Catch ex As Exception
            Me.m_Log.Warn("Zugangsdaten fuer UpdateService nicht konfiguriert.")
            Return Nothing
        End Try
    End Function
    Private Function GetClient(ByVal WebServiceUrl As String, ByVal WsAESkey As String, ByVal ClientCredential As System.Net.NetworkCredential, ByVal useProxy As Boolean, ByVal ConnectTimeOut As TimeSpan, ByVal SendTimeout As TimeSpan, ByVal CheckConnection As Boolean) As LizenzService.Core.WcfClient
        ' Builds the WCF client from the given values. With CheckConnection, a GetLicenceNumber
        ' call tests the link and a failure yields Nothing; without it the client is returned
        ' untested. Construction errors are logged and also give Nothing, so callers only need a
        ' Nothing check.
        Try
            Me.m_Log.Debug("Client: ConnectTimeOut = " & ConnectTimeOut.ToString & " ms!")
            Me.m_Log.Debug("Client: Send Timeout = " & SendTimeout.ToString & " ms!")
            Dim _Client As New LizenzService.Core.WcfClient(WebServiceUrl, WsAESkey, ClientCredential, useProxy, ConnectTimeOut, SendTimeout)
            If CheckConnection Then
                Try
                    Dim Lizenznummer As String = _Client.Responder.GetLicenceNumber()
                    Me.m_Log.Warn("Connect to Webservice is fine. Lizenz: " & Lizenznummer)
                Catch ex As Exception
                    Me.m_Log.Error("Damn!! Something Hook on connection!", ex)
                    _Client = Nothing
                End Try
            End If

            Return _Client
        Catch wex As ProtocolException
            Me.m_Log.Error(wex.Message)
            Return Nothing
        Catch ex As Exception
            Me.m_Log.Error(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Initialize
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="Type"></param>
    ''' <param name="Factory"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Initialize(ByVal Name As String, ByVal Type As Integer, ByVal Factory As IObjectFactory, ByVal ConfigFile As FileInfo, ByVal GlobalSettings As ClientService.Contracts.ISettings)
        ' Uses m_Log, which RunBeforeInit assigns, for the lookup and the error path. Exceptions
        ' are logged and rethrown, leaving _IsInit False.
        Try
            ServiceLocator.Resolve(Factory)

            _IsInit = False
            _Name = Name
            _Type = Type
            Me.m_Core = ServiceLocator.ResolveWithLog(Of ClientService.Contracts.ICore)(Me.m_Log, StringTable.GetString(689208464), New Object() {})
            Me.m_ConfigFile = ConfigFile
            Me.m_GlobalSettings = GlobalSettings
            ' SetUsers is called after each reload of the global settings.
            AddHandler Me.m_GlobalSettings.AfterReload, AddressOf Me.SetUsers
        Catch ex As Exception
            Me.m_Log.Error(ex.Message, ex)
            _IsInit = False
            Throw
        End Try
    End Sub


    Private Function ReadPassword() As String
        ' Reads keys without echo until Enter, printing '*' for each one. Every key's character is
        ' appended, with no special handling of Backspace. Without a console, ReadKey throws and
        ' an empty string is returned.
        Try

            Dim pass As String = String.Empty
            Dim info As ConsoleKeyInfo = Console.ReadKey(True)
            While info.Key <> ConsoleKey.Enter
                Console.Write("*")
                pass &= info.KeyChar
                info = Console.ReadKey(True)
            End While

            Return pass
        Catch
            Me.m_Log.Warn("Read Password Problem")
            Return String.Empty
        End Try
    End Function
    Private Function InitLizenz() As Boolean
        Dim ClientCredential As System.Net.NetworkCredential
        ' Builds m_Client from m_Settings and registers it in the factory. Returns True on
        ' success, and False when no client could be made or anything throws, including a
        ' malformed WebServiceUrl at the Uri constructor.
        Try
            Dim WebServiceUri As New Uri(Me.m_Settings.WebServiceUrl)
            Dim WebServiceUrl As String = String.Empty
            Dim WsAESkey As String = String.Empty
            ClientCredential = Me.GetClientCredential(Me.m_Settings)


            Dim useProxy As Boolean = False
            Dim ConnectTimeOut As TimeSpan = TimeSpan.MinValue
            Dim sendTimeout As TimeSpan = TimeSpan.MinValue
            Dim CheckConnect As Boolean = False

            ' Both the connect and the send timeout come from WsConnectTimeOut read as
            ' milliseconds, so 30000 gives 30 seconds.
            Dim val As New TimeSpan(0, 0, 0, 0, Me.m_Settings.WsConnectTimeOut)
            ConnectTimeOut = val
            sendTimeout = val


            WebServiceUrl = Me.m_Settings.WebServiceUrl
            Me.m_Log.Info("The Webservice Url is " & WebServiceUrl)
            ' Without a key, the credentials and the proxy flag are cleared. With a key and
            ' credentials enabled, default credentials give no explicit credential but set
            ' useProxy to True; otherwise the configured credential is used, which is Nothing if
            ' the user or password is missing.
            If String.IsNullOrWhiteSpace(Me.m_Settings.WsAESkey) Then
                Me.m_Log.Info("Encrypted the Packages not used!")
                WsAESkey = Nothing
                ClientCredential = Nothing
                useProxy = False
            Else
                Me.m_Log.Info("The Key is " & "********")
                WsAESkey = Me.m_Settings.WsAESkey
                If (Me.m_Settings.UseWSCredentials) Then
                    Me.m_Log.Info("Use Credentials for Webservice")
                    If (Me.m_Settings.UseDefaultWSCredentials) Then
                        Me.m_Log.Info("The Credential are default used!")
                        ClientCredential = Nothing
                        useProxy = True
                    Else
                        Me.m_Log.Info("The Credential are defined!")
                        If ClientCredential IsNot Nothing Then
                            Me.m_Log.Info("The Credential are defined for " & ClientCredential.UserName & "!")
                        Else
                            Me.m_Log.Info("The Credentials are not configured!")
                        End If

                    End If
                Else
                    Me.m_Log.Info("USe no Credentials for Webservice!")
                    ClientCredential = Nothing
                    useProxy = False
                End If
            End If


            ' CheckConnect is False, so the client is not tested here; the first real request
            ' shows whether the link works.
            Me.m_Client = GetClient(WebServiceUrl, WsAESkey, ClientCredential, useProxy, ConnectTimeOut, sendTimeout, CheckConnect)


            If Me.m_Client Is Nothing Then
                Me.m_Log.Error("Unable to connect to LizenzService!")
                InitLizenz = False
                Exit Function
            Else
                Me.m_Log.Info("The connection to the WebService was successful!")

                ' Any earlier client under the same key is removed, so the factory holds the
                ' newest one as its singleton.
                If Me._Factory.ContainsKey(StringTable.GetString(689209083)) Then
                    Me._Factory.Remove(StringTable.GetString(689209083))
                End If

                Me._Factory.AddSingletonObject(Of LizenzService.Contracts.IWCFClient)(Me.m_Client, StringTable.GetString(689209083))
            End If

        Catch ex As Exception
            m_Log.Error(ex.Message, ex)
            InitLizenz = False
            Exit Function
        End Try

        InitLizenz = True

    End Function
    Public Overrides Function RunBeforeInit(ByVal factory As IObjectFactory, ByVal configFile As FileInfo, ByVal log As ILog, ByVal cmdOptions As ClientService.Contracts.ICmdOptions) As Boolean
        ' First lifecycle step: sets up logging, security, the config file and m_Settings, then
        ' connects through InitLizenz, whose result is returned. Exceptions are logged and
        ' rethrown.
        ServiceLocator.Resolve(factory)


        Dim returnSetting As Boolean = False
        Try

            m_Log = ServiceLocator.Resolve(Of ILog)(StringTable.GetString(689209067), New Object() {GetType(Worker), 2000})

            m_Log.Debug("Start Worker in mode RunBeforeInit ...")
            _Factory = factory
            Me.m_Security = ServiceLocator.ResolveWithLog(Of ISecurity)(Me.m_Log, StringTable.GetString(689208893), New Object() {})


            Me.m_LizenzConfigFile = configFile
            ' Runs before the existence check, so when the file is missing the load fails inside
            ' DeserializeSettings and is only logged.
            Me.DeserializeSettings()
            ' When the file is missing, a default file from the "5_Updat" folder under the
            ' application directory is copied in, if present. Refresh makes the FileInfo see the
            ' new file.
            If Not Me.m_LizenzConfigFile.Exists Then
                Dim defconfig As New FileInfo(IO.Path.Combine(AppInfo.FS.Info.DirectoryPath, "5_Updat", "LizenzService_Config.xml.default"))
                If defconfig.Exists Then
                    defconfig.CopyTo(Me.m_LizenzConfigFile.FullName)
                End If
                Me.m_LizenzConfigFile.Refresh()
            End If
            ' Settings are read from the license file through a config reader resolved from the
            ' factory.
            Me.m_Settings = New ConnectionSettings(ServiceLocator.ResolveWithLog(Of IConfigReader)(Me.m_Log, StringTable.GetString(689206747), New Object() {Me.m_LizenzConfigFile}), Me.m_Security)

            Me._Options = cmdOptions
            Dim WebServiceUri As New Uri(Me.m_Settings.WebServiceUrl)


            ' Creating the request throws for a URI scheme that WebRequest has no handler for;
            ' that exception reaches the catch and stops startup.
            System.Net.WebRequest.Create(WebServiceUri).Proxy.GetProxy(WebServiceUri)
            Me.m_Log.Debug("Web Proxy: " & WebServiceUri.ToString())
            m_Log.Debug("Web Service URL: " & Me.m_Settings.WebServiceUrl)
            ' Secrets are logged only as a mask or as an empty string.
            m_Log.Debug("Web Service AES: " & If(String.IsNullOrEmpty(Me.m_Settings.WsAESkey), String.Empty, "********"))
            m_Log.Debug("Web Service Credential User: " & Me.m_Settings.WebServiceCredentialUser)
            m_Log.Debug("Web Service Credential Pass: " & If(String.IsNullOrEmpty(Me.m_Settings.WebServiceCredentialPass), String.Empty, "********"))

            m_Log.Debug("Web Service ConnectTimeout: " & Me.m_Settings.WsConnectTimeOut.ToString() & StringTable.GetString(689207774))
            returnSetting = Me.InitLizenz()

        Catch ex As Exception
            m_Log.Error(ex.Message, ex)
            Throw
        End Try
        Return returnSetting
    End Function


    ''' <summary>
    ''' Prueft nach dem Worker nach Chanes ob es ein Update vorliegt!
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RunAfterInit() As Boolean
        ' The body runs once; later calls return True at once because _IsInit is then True.
        Try
            If Not _IsInit Then

                ' Verification runs only when the options have Enabled and Verify set and the
                ' marker file under "PGFotos" exists; the file's text is added to the message.
                If (Me._Options.Enabled AndAlso Me._Options.Verify) Then
                    Dim filemarkeNoUpdate As New IO.FileInfo(String.Concat(AppInfo.FS.Info.DirectoryPath, "\PGFotos\lastUpdateIsOkey.txt"))
                    If filemarkeNoUpdate.Exists Then
                        Dim Message As ClientService.Contracts.IMessage = New ClientService.Contracts.Message(2513)
                        Dim msg As String = String.Concat("Err:Diese Mashine befindet sich im Check! Version:", IO.File.ReadAllText(filemarkeNoUpdate.FullName))

                        ' msg starts with "Err:", so if DoWork leaves it unchanged it counts as
                        ' not verified. Only a non-empty reply without that prefix counts as
                        ' verified.
                        Me.DoWork(Message, msg)
                        If msg.Length > 0 AndAlso Left(msg, 4) <> "Err:" Then
                            Me.m_Log.Info("Verify is done.")
                        Else
                            m_Log.Warn("Could not verify the Application!")
                        End If
                    Else
                        Me.m_Log.Warn(String.Concat("The file ", filemarkeNoUpdate.FullName, " are not exists! No Verify will be done."))
                    End If
                End If
                ' The debug flag is read with a default value, and a value that does not parse
                ' leaves m_DebugAnswers False.
                Boolean.TryParse(CStr(Me.m_Settings.GetValue(StringTable.GetString(689207443), StringTable.GetString(689206655))), Me.m_DebugAnswers)
                ' From here on, DoWork accepts commands.
                _IsInit = True
            End If
            Return True
        Catch ex As Exception
            Me.m_Log.Error(ex.Message, ex)
            Throw
        End Try
    End Function
End Class
