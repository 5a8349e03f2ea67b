Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' A reference to an Outlook mail that a worker thread resolves later: the mail's EntryID, its
''' folder's EntryID and whether this is its first check.
''' </summary>
Public Class SimpleMailReference
    ''' <summary>The user property on the mail that holds the time of its check by Spamato.</summary>
    Public Const CHECKED_PROPERTY As String = "SpamatoChecked"

    Private mailID As String
    Private folderID As String
    Private firstCheck As Boolean

    Public Sub New(ByVal mail As Outlook.MailItem, ByVal firstCheck As Boolean)
        Me.mailID = mail.EntryID
        Me.folderID = CType(mail.Parent, Outlook.MAPIFolder).EntryID
        Me.firstCheck = firstCheck
    End Sub

    Public Function isFirstCheck() As Boolean
        Return firstCheck
    End Function

    Public Function getFolderID() As String
        Return folderID
    End Function

    ''' <summary>The mail again, or Nothing when it is gone.</summary>
    Public Shared Function getOriginalMail(ByVal reference As SimpleMailReference) As Outlook.MailItem
        Try
            Return CType(Connect.mapiNameSpace.GetItemFromID(reference.mailID), Outlook.MailItem)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function getMapiMail(ByVal mail As Outlook.MailItem) As MapiMail
        Return Connect.mapiWrapper.GetMapiMail(mail)
    End Function

    Public Shared Function isCheckedBySpamato(ByVal mail As Outlook.MailItem) As Boolean
        Return mail.UserProperties.Find(CHECKED_PROPERTY) IsNot Nothing
    End Function

    ''' <summary>The time of the mail's check, or Nothing when it has none.</summary>
    Public Shared Function getCheckTime(ByVal mail As Outlook.MailItem) As Object
        Dim prop As Outlook.UserProperty = mail.UserProperties.Find(CHECKED_PROPERTY)
        If prop Is Nothing Then Return Nothing
        Return prop.Value
    End Function

    Public Shared Sub markCheckedBySpamato(ByVal mail As Outlook.MailItem)
        Dim prop As Outlook.UserProperty = mail.UserProperties.Find(CHECKED_PROPERTY)
        If prop Is Nothing Then prop = mail.UserProperties.Add(CHECKED_PROPERTY, Outlook.OlUserPropertyType.olDateTime)
        prop.Value = Now
    End Sub

    ''' <summary>Saves the item, so that its mark lasts.</summary>
    Public Shared Sub saveMail(ByVal mail As Outlook.MailItem)
        mail.Save()
    End Sub
End Class
