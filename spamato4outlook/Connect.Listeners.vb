Option Compare Text

Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class Connect

    ''' <summary>Finds the mail folder named SPAMATO_FOLDER_NAME beside the Inbox, or creates it there.</summary>
    Private Shared Sub initSpamatoFolder()
        Dim parent As Outlook.MAPIFolder = CType(mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Parent, Outlook.MAPIFolder)
        Try
            ' Outlook's Folders indexer raises an error when no subfolder has that name, so the
            ' Catch turns a missing folder into a new one; any other failure of the lookup also
            ' ends in Add.
            mySpamatoFolder = parent.Folders(Configuration.SPAMATO_FOLDER_NAME)
        Catch ex As Exception
            mySpamatoFolder = parent.Folders.Add(Configuration.SPAMATO_FOLDER_NAME, Outlook.OlItemType.olMailItem)
        End Try
    End Sub

    ''' <summary>Hands every item that comes into one of the folders to handleIncomingMail.</summary>
    Private Sub RegisterAsListener(ByRef folders() As Outlook.MAPIFolder)
        If folders Is Nothing Then Return
        ' ItemAdd is an event of an Items collection, not of a folder, so the handler goes on each
        ' Items object held in myWatchedItems after the call above has run.
        HoldReferenceToItemsForFolders(folders)
        For Each items As Outlook.Items In myWatchedItems
            If items IsNot Nothing Then AddHandler items.ItemAdd, AddressOf handleIncomingMail
        Next
    End Sub

    Private Sub UnregisterAsListener(ByRef folders() As Outlook.MAPIFolder)
        If folders Is Nothing Then Return
        HoldReferenceToItemsForFolders(folders)
        For Each items As Outlook.Items In myWatchedItems
            If items IsNot Nothing Then RemoveHandler items.ItemAdd, AddressOf handleIncomingMail
        Next
    End Sub

    ''' <summary>Reports or revokes each mail selected in the active explorer.</summary>
    Private Sub ReportRevokeMessages(ByVal msgType As Configuration.MESSAGE_TYPE)
        ' Only MailItem entries of the selection are handled; meetings, contacts and other item
        ' types selected with them are skipped.
        For Each item As Object In applicationObject.ActiveExplorer.Selection
            If TypeOf item Is Outlook.MailItem Then
                Dim mail As MapiMail = mapiWrapper.GetMapiMail(CType(item, Outlook.MailItem))
                ReportRevokeOneMessage(msgType, mail)
                ' Each wrapper is disposed as soon as its mail is handled, before the next
                ' selected item is wrapped.
                mail.Dispose()
            End If
        Next
    End Sub

End Class
