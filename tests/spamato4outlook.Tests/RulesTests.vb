Imports System.IO
Imports System.Text
Imports Microsoft.Office.Core
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The rules that the jobs rest on: the settings file, the protocol's messages, the mail's fields and its check mark.</summary>
<Collection("AddIn")>
Public Class RulesTests
    Private Shared Function NewMail(ByVal message As String) As Outlook.MailItem
        Dim app As New Outlook.Application("Owner@Example.org")
        Connect.mapiNameSpace = app.GetNamespace("MAPI")
        Return Connect.mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Deliver(message)
    End Function

    <Fact>
    Public Sub SettingsAreWrittenAndReadBack()
        ' The folder does not exist yet. GetValue on the empty settings yields Nothing, and
        ' WriteToFile has to create the folder.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim file As String = Path.Combine(folder, Configuration.ADDONCONFIG_NAME)
        Dim settings As New Settings(file)
        Assert.Null(settings.GetValue(Configuration.KEY_BROWSER))
        ' The enum is stored as its number, so msoBarBottom reads back as "3".
        settings.SetValue(Configuration.KEY_TOOLBAR_POS, MsoBarPosition.msoBarBottom)
        settings.SetValue(Configuration.KEY_TOOLBAR_LEFT, 42)
        ' The value holds XML special characters and quotes, which must come back unchanged.
        settings.SetValue(Configuration.KEY_BROWSER, "system <&> ""x""")
        settings.WriteToFile(file)
        Dim again As New Settings(file)
        Assert.Equal("3", again.GetValue(Configuration.KEY_TOOLBAR_POS))
        Assert.Equal("42", again.GetValue(Configuration.KEY_TOOLBAR_LEFT))
        Assert.Equal("system <&> ""x""", again.GetValue(Configuration.KEY_BROWSER))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub MessageFromMailKeepsTypeAndFields()
        ' The subject carries XML special characters, and the body carries a tab and a control
        ' character. All of them must survive the XML round trip.
        Dim mail As Outlook.MailItem = NewMail("From: Bob <bob@example.org>" & vbCrLf & "To: you@example.org" & vbCrLf & "Cc: eve@example.org" & vbCrLf &
            "Subject: <Tom & Jerry>" & vbCrLf & "Date: Tue, 15 Dec 2026 10:00:00 +0100" & vbCrLf & vbCrLf & "line 1" & vbCrLf & "tab" & vbTab & " bell" & ChrW(7))
        Dim wrapper As New MapiWrapper
        Dim mapiMail As MapiMail = wrapper.GetMapiMail(mail)
        Dim bytes As Byte() = XMLMessage.CreateXMLMessageAsBytes(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Rerequest), mapiMail)
        Dim message As XMLMessage = XMLMessage.parseBytes(bytes, 0, bytes.Length)
        Assert.Equal("rerequest", message.getMessageType())
        Assert.Equal("<Tom & Jerry>", message.getElement("Subject"))
        Assert.Equal("bob@example.org", message.getElement("Sender"))
        Assert.Equal("you@example.org", message.getElement("Receiver"))
        Assert.Equal("eve@example.org", message.getElement("CarbonCopy"))
        Assert.Equal("line 1" & vbCrLf & "tab" & vbTab & " bell" & ChrW(7), message.getElement("PlainTextBody"))
        Assert.Equal(mapiMail.HeaderLines, message.getElement("HeaderLines"))
        Assert.Equal("plain", message.getElement("BodyFormat"))
        Assert.Equal(mapiMail.HTMLBody, message.getElement("HTMLBody"))
        ' The Date header's 10:00 at +0100 is 09:00 UTC, which is read back from SentOn.
        Assert.Equal(New DateTime(2026, 12, 15, 9, 0, 0), Xml.XmlConvert.ToDateTime(message.getElement("SentOn"), Xml.XmlDateTimeSerializationMode.Utc))
        Assert.Equal("0", message.getElement("AttachmentCount"))
        Assert.Equal("owner@example.org", wrapper.GetMainEMailAddress())
        mapiMail.Dispose()

        Dim replyBytes As Byte() = Encoding.UTF8.GetBytes("xx<message type=""done""/>")
        ' Parsing starts at offset 2, past the "xx". A reply of type done is not a request answer
        ' and has no result.
        Dim reply As XMLMessage = XMLMessage.parseBytes(replyBytes, 2, replyBytes.Length - 2)
        Assert.NotEqual(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.RequestAnswer), reply.getMessageType())
        Assert.Null(reply.getResult())

        ' A reply that comes in two pieces is read whole.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Configuration.ServerPort)
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                                                   Dim stream As Stream = client.GetStream()
                                                   stream.Read(New Byte(65535) {}, 0, 65536)
                                                   For Each piece As String In {"<message type=""shortstatsanswer""><shortS", "tats>1/0/0</shortStats></message>"}
                                                       ' The pieces are ASCII, so each string's length
                                                       ' equals its byte count.
                                                       stream.Write(Encoding.UTF8.GetBytes(piece), 0, piece.Length)
                                                       Threading.Thread.Sleep(200)
                                                   Next
                                               End Using
                                           End Sub)
        server.Start()
        Assert.Equal("1/0/0", New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.GetStats)).sendToServer().getShortStats())
        listener.Stop()
    End Sub

    <Fact>
    Public Sub HtmlMailTellsItsFormatAndCountsAttachments()
        Dim mail As Outlook.MailItem = NewMail("From: x@example.org" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<p>Hi</p>" & vbCrLf &
            "Content-Disposition: attachment; filename=a.txt" & vbCrLf)
        Dim mapiMail As MapiMail = New MapiWrapper().GetMapiMail(mail)
        Assert.Equal("html", mapiMail.BodyFormat)
        Assert.StartsWith("<p>Hi</p>", mapiMail.HTMLBody)
        Assert.Equal(1, mapiMail.AttachmentCount)
        ' A large body, read in pieces, keeps a character that falls across two of them.
        Dim body As String = New String("a"c, 9999) & "é" & New String("b"c, 30000)
        Assert.Equal(body, New MapiWrapper().GetMapiMail(NewMail("Subject: big" & vbCrLf & vbCrLf & body)).PlainTextBody)
        ' A mail with a plain body alone.
        Dim plain As New MapiMail(New MAPI33.IMessage(New Dictionary(Of MAPI33.Tags, MAPI33.MapiTypes.Value) From {{MAPI33.Tags.PR_BODY_A, New MAPI33.MapiTypes.MapiString("Hi")}}, 0), "")
        Assert.Equal("plain", plain.BodyFormat)
        Dim bytes As Byte() = XMLMessage.CreateXMLMessageAsBytes("request", plain)
        Assert.Equal("Hi", XMLMessage.parseBytes(bytes, 0, bytes.Length).getElement("PlainTextBody"))
    End Sub

    <Fact>
    Public Sub CheckMarkIsKeptOnTheMail()
        Dim mail As Outlook.MailItem = NewMail("Subject: s" & vbCrLf & vbCrLf & "b")
        ' A freshly delivered mail has no check mark.
        Assert.False(SimpleMailReference.isCheckedBySpamato(mail))
        SimpleMailReference.markCheckedBySpamato(mail)
        SimpleMailReference.saveMail(mail)
        ' The mail is looked up again from a reference, so the mark must have been saved on the
        ' stored mail and not only on this object.
        Dim found As Outlook.MailItem = SimpleMailReference.getOriginalMail(New SimpleMailReference(mail, True))
        Assert.True(SimpleMailReference.isCheckedBySpamato(found))
        ' The check time is expected to fall within the last minute.
        Assert.InRange(CDate(SimpleMailReference.getCheckTime(found)), Now.AddMinutes(-1), Now)
        mail.Move(Connect.SpamatoFolder)
        Assert.Equal("spamato", mail.Parent.Name)
        ' The spamato folder is expected to be the Inbox's sibling of that name, and the same
        ' object that Connect holds.
        Assert.Same(Connect.SpamatoFolder, CType(Connect.mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Parent, Outlook.MAPIFolder).Folders("spamato"))
    End Sub
End Class
