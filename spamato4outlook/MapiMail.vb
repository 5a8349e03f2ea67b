' Wraps a MAPI33 IMessage opened for an Outlook mail and exposes its headers, addresses, dates,
' bodies and attachment count as properties. Each property asks GetProps for one named MAPI tag.
' When that direct read fails, string and binary reads fall back to opening the property as an
' IStream and reading it in chunks. The Outlook entry ID kept alongside lets GetOrigMail fetch the
' same mail back through the Outlook namespace. Dispose releases the MAPI message, after which the
' properties can no longer be read.
Option Compare Text
Imports MAPI33
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Text
Imports System.Text.RegularExpressions
Imports Outlook = Microsoft.Office.Interop.Outlook
Public Class MapiMail
    ''' <summary>
    ''' Owned by this object and released only in Dispose.
    ''' </summary>
    Private Mapi33Mail As IMessage
    Private OrigMailID As String
    Private ReadOnly PR_BODY As Tags = Mapi33Util.MapiUtil.getTagForNr(268435486)

    Public Sub New(ByRef mail As IMessage, ByVal origID As String)

        Mapi33Mail = mail
        OrigMailID = origID

    End Sub
    Public Sub Dispose()
        If Not Mapi33Mail Is Nothing Then
            Mapi33Mail.Dispose()
            Mapi33Mail = Nothing
        End If
        OrigMailID = Nothing
    End Sub

    Public Function GetOrigMail() As Outlook.MailItem
        Return Connect.mapiNameSpace.GetItemFromID(OrigMailID)
    End Function


    Public ReadOnly Property ReceivedTime() As DateTime
        Get
            Return GetDate("PR_CREATION_TIME")
        End Get
    End Property

    Public ReadOnly Property SentOn() As DateTime
        Get
            Return GetDate("PR_CLIENT_SUBMIT_TIME")
        End Get
    End Property

    ''' <summary>
    ''' Any failure, such as a non-success result or a value of another type, returns Nothing, which
    ''' a DateTime receives as DateTime.MinValue; there is no stream fallback here.
    ''' </summary>
    Private Function GetDate(ByVal tagName As String) As DateTime
        Try
            Dim result As MapiTypes.Value() = GetProps(tagName)
            If Not result Is Nothing Then
                Return CType(result(0), MapiTypes.MapiSysTime).Value
            End If
        Catch e As Exception

        End Try
        Return Nothing
    End Function


    Public ReadOnly Property HeaderLines() As String
        Get
            Return GetString("PR_TRANSPORT_MESSAGE_HEADERS")
        End Get
    End Property

    Public ReadOnly Property Sender() As String
        Get
            ' The first header line starting with "from:" in any case decides the result, even if
            ' its regex finds no address and "" is returned. With no headers, Split yields one
            ' empty line, so the PR_SENDER_EMAIL_ADDRESS fallback is used.
            Dim lines() As String = Split(HeaderLines, vbCrLf, , CompareMethod.Text)
            For Each line As String In lines
                If line.ToLower.StartsWith("from:") Then
                    Return ExtractEmailAddress(line)
                End If
            Next
            Return GetString("PR_SENDER_EMAIL_ADDRESS")
        End Get
    End Property

    Private Function ExtractEmailAddress(ByVal text As String) As String


        ' The local part and domain allow letters, digits, underscore, hyphen and dot; the domain
        ' backtracks so the final dot is followed by 2 to 5 letters. Only the first match is
        ' returned.
        Dim regex As Regex = New Regex("([a-zA-Z0-9_\-\.]+)@([a-zA-Z0-9_\-\.]+)\.([a-zA-Z]{2,5})")

        Dim matches As MatchCollection = regex.Matches(text)
        If matches.Count > 0 Then
            Return matches(0).Value
        Else
            Return ""
        End If

    End Function

    Public ReadOnly Property Receiver() As String
        Get
            Return GetString("PR_DISPLAY_TO")
        End Get
    End Property
    Public ReadOnly Property CarbonCopy() As String
        Get
            Return GetString("PR_DISPLAY_CC")
        End Get
    End Property

    Public ReadOnly Property BodyFormat() As String
        Get
            ' "html" only when a PR_HTML body exists and lacks the marker comment, which is
            ' matched case-insensitively through ToLower; otherwise "plain".
            Dim body As String = HTMLBody
            If body Is Nothing Then
                Return "plain"
            ElseIf body.ToLower.IndexOf("<!-- converted from text/plain format -->") = -1 Then
                Return "html"
            Else
                Return "plain"
            End If
        End Get
    End Property

    Public ReadOnly Property HTMLBody() As String
        Get
            ' The bytes are decoded as UTF-8 whatever charset the HTML itself declares.
            Dim binBody() As Byte = GetBinary("PR_HTML")
            If binBody Is Nothing Then Return Nothing
            Return System.Text.Encoding.UTF8.GetString(binBody)
        End Get
    End Property
    Public ReadOnly Property PlainTextBody() As String
        Get
            Return GetString("PR_BODY_A")
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return GetString("PR_SUBJECT")
        End Get
    End Property

    Public ReadOnly Property AttachmentCount() As Integer
        Get
            ' Returns 0 when the attachment table can't be opened; GetRowCount's result is not
            ' checked, so rowCount then keeps its default of 0.
            Dim ret As [Error]
            Dim rowCount As Integer

            Dim amt As IMAPITable
            ret = Mapi33Mail.GetAttachmentTable(0, amt)
            If Not ret = MapiWrapper.SUCCESS_ERROR Then Return 0

            amt.GetRowCount(rowCount)
            amt.Dispose()
            Return rowCount

        End Get
    End Property


    Private Function GetString(ByVal tagName As String) As String
        Dim tag As Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetString(tag)
    End Function
    ''' <summary>
    ''' A cast failure also lands in the Catch, for example when the returned value is not a
    ''' MapiString. Any exception, including GetProps' non-success throw, switches to reading the
    ''' property as a stream.
    ''' </summary>
    Private Function GetString(ByVal tag As Tags) As String
        Try
            Dim result As MapiTypes.Value() = GetProps(tag)
            If result Is Nothing Then Return Nothing
            Return CType(result(0), MapiTypes.MapiString).Value
        Catch e As Exception
            Return GetStreamedPropAsString(tag)
        End Try
    End Function

    Private Function GetBinary(ByVal tagName As String) As Byte()
        Try
            Dim result As MapiTypes.Value() = GetProps(tagName)
            If result Is Nothing Then Return Nothing
            Return CType(result(0), MapiTypes.MapiBinary).Value
        Catch e As Exception
            ' On the fallback path the streamed text is re-encoded as UTF-8, so HTMLBody's UTF-8
            ' decode gives back that text.
            Return GetStreamedPropAsBinary(tagName)
        End Try
    End Function

    Private Function GetProps(ByVal tagName As String) As MapiTypes.Value()
        Dim tag As Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetProps(tag)
    End Function

    Private Function GetProps(ByVal tag As Tags) As MapiTypes.Value()
        Dim ret As [Error]
        Dim res As MapiTypes.Value()

        ' A one-element tag list, so result(0) is always the value for this tag.
        Dim taglist(0) As Tags
        taglist(0) = tag

        ret = Mapi33Mail.GetProps(taglist, 0, res)

        ' Only an exact Success passes; anything else throws so that callers' Catch blocks choose
        ' their fallback.
        If Not ret = MapiWrapper.SUCCESS_ERROR Then Throw New Exception("Exception in GetProps, MAPI-wrapping failed!")

        Return res

    End Function


    Private Function GetStreamedPropAsString(ByVal tagName As String) As String
        Dim tag As Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetStreamedPropAsString(tag)
    End Function

    Private Function GetStreamedPropAsString(ByVal tag As Tags) As String
        Dim ret As [Error]
        Dim unknown As IUnknown
        ' On failure this logs and returns Nothing, as for a missing property.
        ret = Mapi33Mail.OpenProperty(tag, IStream.IID, 0, 0, unknown)

        If Not ret = MapiWrapper.SUCCESS_ERROR Then
            Connect.logAtSpamato("[MapiMail:GetStreamedPropAsString] " & ret.ToString & " " & tag.ToString)
            If Not unknown Is Nothing Then unknown.Dispose()
            Return Nothing
        End If

        ' The IStream holds its own reference, so the IUnknown can be released at once; the stream
        ' is disposed after reading.
        Dim IStrm As IStream = IStream.FromIUnknown(unknown)
        unknown.Dispose()

        Dim theRead As Integer = 0
        ' buf has 10001 bytes, but each read asks for 10000. A 25,000-byte property reads 10000,
        ' 10000 and 5000, then a read of 0 ends the loop. A non-success result also ends it,
        ' keeping what was read so far.
        Dim buf(10000) As Byte
        Dim res As New IO.MemoryStream
        Do
            ret = IStrm.Read(buf, 10000, theRead)
            If Not ret = MapiWrapper.SUCCESS_ERROR Then Exit Do
            If theRead = 0 Or theRead = -1 Then Exit Do
            res.Write(buf, 0, theRead)

        Loop

        IStrm.Dispose()
        ' The bytes are decoded all at once: a string8 property's in the ANSI code page, any
        ' other's as UTF-8.
        If (tag And &HFFFF) = &H1E Then Return System.Text.Encoding.Default.GetString(res.ToArray())
        Return System.Text.Encoding.UTF8.GetString(res.ToArray())
    End Function

    Private Function GetStreamedPropAsBinary(ByVal tagName As String) As Byte()
        Dim tag As Tags = MapiWrapper.GetMapi33Tag(tagName)
        Return GetStreamedPropAsBinary(tag)
    End Function

    ''' <summary>
    ''' The result is the UTF-8 encoding of the decoded text, not the raw stream bytes.
    ''' </summary>
    Private Function GetStreamedPropAsBinary(ByVal tag As Tags) As Byte()
        Dim stringProp As String = GetStreamedPropAsString(tag)
        If stringProp Is Nothing Then
            Connect.logAtSpamato("[MapiMail:GetStreamedPropAsBinary] UNKNOWN " & tag.ToString)
            Return Nothing
        End If
        Return System.Text.Encoding.UTF8.GetBytes(stringProp)
    End Function

End Class
