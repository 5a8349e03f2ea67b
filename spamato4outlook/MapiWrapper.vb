' Owns the MAPI33 session behind Outlook's namespace session. New initializes MAPI and opens the
' session, GetMapiMail and GetMainEMailAddress use it, and shutDown disposes it and uninitializes
' MAPI, so shutDown must come last. If the session can't be obtained it stays Nothing, and
' GetMainEMailAddress then returns Nothing.
Option Compare Text
Imports MAPI33
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Public Class MapiWrapper


    Private session As IMAPISession
    Public Shared ReadOnly SUCCESS_ERROR As [Error] = [Error].Success

    Public Sub New()

        MAPI.Initialize(Nothing)
        Try
            session = Mapi33Util.MapiUtil.getSession(Connect.mapiNameSpace.Session)
        Catch e As Exception
            session = Nothing
        End Try

    End Sub

    Public Sub shutDown()
        If Not session Is Nothing Then
            session.Dispose()
        End If
        MAPI.Uninitialize()
    End Sub

    Public Function GetMapiMail(ByRef outlookMail As Outlook.MailItem) As MapiMail
        Dim mailMapiMail As IMessage = Mapi33Util.MapiUtil.getMessage(outlookMail, session)
        ' The Outlook entry ID travels with the MAPI message so MapiMail.GetOrigMail can look the
        ' same item up again.
        Return New MapiMail(mailMapiMail, outlookMail.EntryID)
    End Function

    ''' <summary>
    ''' Opens the current identity's entry, requires an individual recipient, reads its address type
    ''' and address, and returns the address lowercased; every failure returns Nothing.
    ''' </summary>
    Public Function GetMainEMailAddress() As String

        Try
            Dim expectedType As MAPI.TYPE = MAPI.TYPE.IndividualRecipient
            Dim eIDcurrentIdentity As ENTRYID
            Dim ret As [Error]

            ret = session.QueryIdentity(eIDcurrentIdentity)
            If Not ret.Equals(SUCCESS_ERROR) Then Return Nothing

            Dim mapiType As MAPI.TYPE
            Dim resUnknown As IUnknown
            ret = session.OpenEntry(eIDcurrentIdentity, Guid.Empty, 0, mapiType, resUnknown)

            If Not ret.Equals(SUCCESS_ERROR) Then
                If Not resUnknown Is Nothing Then resUnknown.Dispose()
                Return Nothing
            End If

            If Not mapiType.Equals(expectedType) Then
                If Not resUnknown Is Nothing Then resUnknown.Dispose()
                Return Nothing
            End If

            Dim result As IMailUser = IMailUser.FromIUnknown(resUnknown)

            resUnknown.Dispose()

            Dim propTagEmailAddress As Tags = GetMapi33Tag("PR_EMAIL_ADDRESS")
            Dim propTagAddressType As Tags = GetMapi33Tag("PR_ADDRTYPE")

            Dim propvals() As MapiTypes.Value

            ' Values come back in tag order, so propvals(0) is the address type and propvals(1)
            ' the address.
            ret = result.GetProps(New Tags() {propTagAddressType, propTagEmailAddress}, 0, propvals)

            result.Dispose()

            If Not ret.Equals(SUCCESS_ERROR) Then Return Nothing

            Dim emailType As String = CType(propvals(0), MapiTypes.MapiString).Value
            Dim emailAddress As String = CType(propvals(1), MapiTypes.MapiString).Value

            Return emailAddress.ToLower

        Catch e As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The name must match a Tags member exactly, since Enum.Parse here is case-sensitive despite
    ''' Option Compare Text; an unknown name throws ArgumentException.
    ''' </summary>
    Shared Function GetMapi33Tag(ByRef TagName As String) As Tags
        Return CType([Enum].Parse(GetType(Tags), TagName), Tags)
    End Function

End Class
