Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
''' <summary>
''' A message of the local server's protocol: one small UTF-8 XML document,
''' &lt;message type="..."&gt; with one child element for each named value.
''' </summary>
Public Class XMLMessage
    Private messageType As String
    ''' <summary>
    ''' One value per name: setting a name again overwrites it, and the written order of the
    ''' elements follows the Hashtable's enumeration, not the order of the setElement calls.
    ''' </summary>
    Private elements As New Hashtable

    Public Sub New(ByVal type As String)
        messageType = type
    End Sub

    Public Sub setElement(ByVal name As String, ByVal value As String)
        elements(name) = value
    End Sub

    Public Function getElement(ByVal name As String) As String
        ' Nothing for a name that was never set or that the reply did not carry.
        Return CType(elements(name), String)
    End Function

    Public Function getMessageType() As String
        Return messageType
    End Function

    ''' <summary>
    ''' The getters below read named children of a reply; each gives Nothing when the reply lacks
    ''' that element.
    ''' </summary>
    Public Function getResult() As String
        Return getElement("result")
    End Function

    Public Function getMaxSpamSize() As String
        Return getElement("maxSpamSize")
    End Function

    Public Function getConfigPort() As String
        Return getElement("port")
    End Function

    Public Function getShortStats() As String
        Return getElement("shortStats")
    End Function

    Public Function getMessageAsBytes() As Byte()
        Dim settings As New XmlWriterSettings
        ' No byte order mark, so the bytes begin directly with the XML declaration, which names
        ' UTF-8.
        settings.Encoding = New UTF8Encoding(False)
        ' Control characters and line ends are written as character references, so any text
        ' comes back as it was.
        settings.CheckCharacters = False
        settings.NewLineHandling = NewLineHandling.Entitize
        Dim buffer As New MemoryStream
        ' The writer is closed before ToArray so that its buffered output and the end tags are in
        ' the buffer; the MemoryStream itself stays usable.
        Using writer As XmlWriter = XmlWriter.Create(buffer, settings)
            writer.WriteStartElement("message")
            writer.WriteAttributeString("type", messageType)
            For Each name As String In elements.Keys
                ' A Nothing value is written as an empty element, so after parseBytes it comes
                ' back as an empty string, not Nothing.
                writer.WriteElementString(name, CStr(elements(name)))
            Next
            writer.WriteEndElement()
        End Using
        Return buffer.ToArray()
    End Function

    ''' <summary>Sends this message to the local server and gives its one reply.</summary>
    Public Function sendToServer() As XMLMessage
        Using client As New TcpClient
            ' Each message opens its own connection, which the Using closes once the reply has
            ' been read.
            client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
            Dim stream As NetworkStream = client.GetStream()
            Dim writebytes As Byte() = getMessageAsBytes()
            ' No length prefix is sent and the sending side stays open, so the receiver can find
            ' the end of the request only from the document itself.
            stream.Write(writebytes, 0, writebytes.Length)
            Return readFrom(stream)
        End Using
    End Function

    ''' <summary>Reads one message, in as many pieces as it comes, until its document is whole
    ''' or the stream ends.</summary>
    Public Shared Function readFrom(ByVal stream As Stream) As XMLMessage
        Dim received As New MemoryStream
        Dim buffer(8191) As Byte
        Do
            ' Read blocks until some bytes arrive and returns 0 only at the end of the stream.
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            received.Write(buffer, 0, count)
            Try
                ' Everything received so far is parsed again after each read; GetBuffer gives the
                ' internal array, which can be longer than the data, hence the explicit length. A
                ' 10000-byte reply read as 8192 and then 1808 bytes fails the first parse and
                ' passes the second.
                Return parseBytes(received.GetBuffer(), 0, CInt(received.Length))
            Catch e As XmlException
                ' An incomplete document is an error only once the stream has ended; otherwise the
                ' loop reads on. Exceptions other than XmlException pass straight out.
                If count = 0 Then Throw
            End Try
        Loop
    End Function

    Public Shared Function parseBytes(ByVal bytes As Byte(), ByVal offset As Integer, ByVal length As Integer) As XMLMessage
        Dim settings As New XmlReaderSettings
        ' Matches the writer's CheckCharacters setting, so control characters written as character
        ' references are accepted.
        settings.CheckCharacters = False
        Dim doc As New XmlDocument
        Using reader As XmlReader = XmlReader.Create(New MemoryStream(bytes, offset, length), settings)
            doc.Load(reader)
        End Using
        ' The root's name is not checked; a missing type attribute gives an empty type.
        Dim message As New XMLMessage(doc.DocumentElement.GetAttribute("type"))
        For Each element As XmlNode In doc.DocumentElement.ChildNodes
            ' Only element children become values, each by its text; text, comments and other
            ' nodes are ignored, and a repeated name keeps its last value.
            If TypeOf element Is XmlElement Then message.setElement(element.Name, element.InnerText)
        Next
        Return message
    End Function

    ''' <summary>A message of the given type that carries every field of the mail.</summary>
    Public Shared Function CreateXMLMessageAsBytes(ByVal type As String, ByVal mail As MapiMail) As Byte()
        Dim message As New XMLMessage(type)
        message.setElement("Subject", mail.Subject)
        message.setElement("Sender", mail.Sender)
        message.setElement("Receiver", mail.Receiver)
        message.setElement("CarbonCopy", mail.CarbonCopy)
        message.setElement("HeaderLines", mail.HeaderLines)
        message.setElement("BodyFormat", mail.BodyFormat)
        message.setElement("PlainTextBody", mail.PlainTextBody)
        message.setElement("HTMLBody", mail.HTMLBody)
        ' RoundtripKind keeps the DateTimeKind: a UTC time ends in Z, a local one carries its
        ' offset, and an unspecified one has neither.
        message.setElement("ReceivedTime", XmlConvert.ToString(mail.ReceivedTime, XmlDateTimeSerializationMode.RoundtripKind))
        message.setElement("SentOn", XmlConvert.ToString(mail.SentOn, XmlDateTimeSerializationMode.RoundtripKind))
        message.setElement("AttachmentCount", CStr(mail.AttachmentCount))
        Return message.getMessageAsBytes()
    End Function
End Class
