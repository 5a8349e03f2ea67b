' Stand-in for the local Spamato server (spamato.exe), a spam filter with a web console, which is
' not to be had. It answers the add-in's XML messages on localhost:7998, one message a connection.
' A mail is spam when its content (subject and body, with white space evened out) matches a content
' that was reported and not revoked since, in the manner of a collaborative checksum filter.
' Arguments: "CONFIG FOLDER" "plugins" "CLIENT ID" "LOCK PORT". The config folder holds
' spamato.log and, if the user writes it, spamato.properties with maxSpamSize=KILOBYTES.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Module Server
    Private Const PROTOCOL_PORT As Integer = 7998
    Private protocol As TcpListener
    Private configFolder As String
    Private maxSpamSize As Integer = 100
    Private consolePort As Integer
    Private ReadOnly stateLock As New Object
    Private ReadOnly reported As New HashSet(Of String)
    Private countChecked, countSpam, countReported As Integer
    Private userAddress As String = ""

    Sub Main(ByVal args As String())
        configFolder = If(args.Length > 0, args(0), ".")
        Directory.CreateDirectory(configFolder)
        Dim properties As String = Path.Combine(configFolder, "spamato.properties")
        If File.Exists(properties) Then
            Dim setting As Match = Regex.Match(File.ReadAllText(properties), "^maxSpamSize\s*=\s*(\d+)", RegexOptions.Multiline)
            If setting.Success Then maxSpamSize = Integer.Parse(setting.Groups(1).Value)
        End If
        Dim console As TcpListener
        Try
            console = New TcpListener(IPAddress.Loopback, 8574)
            console.Start()
        Catch e As SocketException
            console = New TcpListener(IPAddress.Loopback, 0)
            console.Start()
        End Try
        consolePort = CType(console.LocalEndpoint, IPEndPoint).Port
        Dim consoleThread As New Thread(Sub() Serve(console, AddressOf AnswerPage))
        consoleThread.IsBackground = True
        consoleThread.Start()
        protocol = New TcpListener(IPAddress.Loopback, PROTOCOL_PORT)
        protocol.Start()
        Try
            Serve(protocol, AddressOf AnswerMessage)
        Catch e As SocketException
            ' the listener was stopped by a shutdown message, inside AcceptTcpClient
        Catch e As InvalidOperationException
            ' or before its next call
        End Try
    End Sub

    Private Sub Serve(ByVal listener As TcpListener, ByVal answer As Action(Of TcpClient))
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub()
                                             Try
                                                 answer(client)
                                             Catch e As Exception
                                                 Log("[server] " & e.Message)
                                             Finally
                                                 client.Close()
                                             End Try
                                         End Sub)
        End While
    End Sub

    ''' <summary>Reads one message, until its document is whole, and writes the answer.</summary>
    Private Sub AnswerMessage(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim received As New MemoryStream
        Dim buffer(65535) As Byte
        Dim request As XmlDocument = Nothing
        Do
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            received.Write(buffer, 0, count)
            request = TryParse(received.ToArray())
        Loop While request Is Nothing
        Dim type As String = If(request Is Nothing, "", request.DocumentElement.GetAttribute("type"))
        Dim reply As New Dictionary(Of String, String)
        Dim replyType As String = "done"
        Select Case type
            Case "helo"
            Case "request", "rerequest"
                Dim content As String = Checksum(request)
                If content Is Nothing Then
                    replyType = "illegalmessageanswer"
                Else
                    replyType = "requestanswer"
                    SyncLock stateLock
                        If type = "request" Then countChecked += 1
                        reply("result") = If(reported.Contains(content), "spam", "good")
                        If reply("result") = "spam" Then countSpam += 1
                    End SyncLock
                End If
            Case "report", "revoke"
                Dim content As String = Checksum(request)
                If content Is Nothing Then
                    replyType = "illegalmessageanswer"
                Else
                    replyType = "reportrevokeanswer"
                    SyncLock stateLock
                        If type = "report" Then
                            reported.Add(content)
                            countReported += 1
                        Else
                            reported.Remove(content)
                        End If
                    End SyncLock
                    reply("result") = "ok"
                End If
            Case "getshortstats"
                replyType = "shortstatsanswer"
                reply("shortStats") = ShortStats()
            Case "max_spam_size"
                replyType = "max_spam_size"
                reply("maxSpamSize") = CStr(maxSpamSize)
            Case "configportrequest"
                replyType = "configportanswer"
                reply("port") = CStr(consolePort)
            Case "userMailAddress"
                SyncLock stateLock
                    userAddress = Element(request, "address")
                End SyncLock
                reply("result") = "ok"
            Case "log"
                Log(Element(request, "logText"))
                Return
            Case "shutdown"
                Write(stream, replyType, reply)
                protocol.Stop()
            Case Else
                replyType = "illegalmessageanswer"
        End Select
        Write(stream, replyType, reply)
    End Sub

    Private Function TryParse(ByVal bytes As Byte()) As XmlDocument
        Try
            Dim settings As New XmlReaderSettings
            settings.CheckCharacters = False
            Dim doc As New XmlDocument
            doc.Load(XmlReader.Create(New MemoryStream(bytes), settings))
            Return doc
        Catch e As XmlException
            Return Nothing
        End Try
    End Function

    Private Function Element(ByVal doc As XmlDocument, ByVal name As String) As String
        Dim node As XmlNode = doc.DocumentElement.SelectSingleNode(name)
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    ''' <summary>The checksum of a mail's subject and body, or Nothing when the mail has no body.</summary>
    Private Function Checksum(ByVal request As XmlDocument) As String
        If request Is Nothing Then Return Nothing
        Dim body As String = Element(request, "PlainTextBody")
        If body Is Nothing Then Return Nothing
        Dim content As String = Regex.Replace(Element(request, "Subject") & " " & body, "\s+", " ").Trim()
        Using sha As SHA1 = SHA1.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(content)))
        End Using
    End Function

    Private Function ShortStats() As String
        SyncLock stateLock
            Return countChecked & "/" & countSpam & "/" & countReported
        End SyncLock
    End Function

    Private Sub Write(ByVal stream As Stream, ByVal type As String, ByVal elements As Dictionary(Of String, String))
        Dim settings As New XmlWriterSettings
        settings.Encoding = New UTF8Encoding(False)
        Dim buffer As New MemoryStream
        Using writer As XmlWriter = XmlWriter.Create(buffer, settings)
            writer.WriteStartElement("message")
            writer.WriteAttributeString("type", type)
            For Each pair As KeyValuePair(Of String, String) In elements
                writer.WriteElementString(pair.Key, pair.Value)
            Next
            writer.WriteEndElement()
        End Using
        stream.Write(buffer.ToArray(), 0, CInt(buffer.Length))
    End Sub

    Private Sub Log(ByVal text As String)
        SyncLock stateLock
            File.AppendAllText(Path.Combine(configFolder, "spamato.log"), DateTime.Now.ToString("s") & " " & text & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>The web console: its root page shows the counts.</summary>
    Private Sub AnswerPage(ByVal client As TcpClient)
        Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
        While reader.ReadLine() <> ""
        End While
        Dim page As String
        SyncLock stateLock
            page = "<html><head><title>Spamato</title></head><body><h1>Spamato</h1><p>User: " & WebUtility.HtmlEncode(userAddress) &
                "</p><p>Checked: " & countChecked & "</p><p>Spam: " & countSpam & "</p><p>Reported: " & countReported &
                "</p><p>Contents reported: " & reported.Count & "</p></body></html>"
        End SyncLock
        Dim body As Byte() = Encoding.UTF8.GetBytes(page)
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/html; charset=utf-8" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf)
        Dim stream As NetworkStream = client.GetStream()
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub
End Module
