' Stand-in for Outlook (Microsoft.Office.Interop.Outlook), the host program that loads the add-in.
' It keeps one mail store in memory: the folders that Outlook always has, mails made from RFC 822
' messages, the explorer window's selection and its command bars. Only the members that the
' add-in and the stand-in host call are here. The add-in reads and moves mail from background
' threads, so the folder and item lists take the store's lock.
Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports MAPI33
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
    End Enum

    Public Enum OlObjectClass
        olMail = 43
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
    End Enum

    Public Enum OlUserPropertyType
        olDateTime = 5
    End Enum

    Public Class Application
        Public ReadOnly Property Explorers As New Explorers
        Private ReadOnly mapiNameSpace As [NameSpace]

        ''' <summary>Outlook with the store of the mailbox owner and one open explorer.</summary>
        Public Sub New(ByVal ownerAddress As String)
            mapiNameSpace = New [NameSpace](ownerAddress)
            Explorers.Open(New Explorer(Explorers))
        End Sub

        Public Function ActiveExplorer() As Explorer
            Return Explorers.Active
        End Function

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            If Type <> "MAPI" Then Throw New ArgumentException(Type)
            Return mapiNameSpace
        End Function
    End Class

    Public Class Explorers
        Private windows As New List(Of Explorer)
        Public Event NewExplorer(ByVal Explorer As Explorer)

        Public ReadOnly Property Count As Integer
            Get
                Return windows.Count
            End Get
        End Property

        Friend ReadOnly Property Active As Explorer
            Get
                If windows.Count = 0 Then Return Nothing
                Return windows(windows.Count - 1)
            End Get
        End Property

        Friend Sub Open(ByVal explorer As Explorer)
            windows.Add(explorer)
            RaiseEvent NewExplorer(explorer)
        End Sub

        Friend Sub Remove(ByVal explorer As Explorer)
            windows.Remove(explorer)
        End Sub
    End Class

    Public Class Explorer
        Private ReadOnly owner As Explorers
        Public ReadOnly Property CommandBars As New CommandBars
        Public ReadOnly Property Selection As New Selection
        Public Event Close()

        Friend Sub New(ByVal owner As Explorers)
            Me.owner = owner
        End Sub

        ''' <summary>The user closes the window: Close is raised while Explorers still counts it, then it leaves.</summary>
        Public Sub CloseWindow()
            RaiseEvent Close()
            owner.Remove(Me)
        End Sub

        Public Sub ClearSelection()
            Selection.items.Clear()
        End Sub

        ''' <summary>
        ''' Any object is accepted and added to the selection, whatever folder it lies in. Outlook's
        ''' AddToSelection fails for an item that is not in the folder the explorer shows.
        ''' </summary>
        Public Sub AddToSelection(ByVal Item As Object)
            Selection.items.Add(Item)
        End Sub
    End Class

    Public Class Selection
        Implements IEnumerable
        Friend items As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return items(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of Object)(items).GetEnumerator()
        End Function
    End Class

    Public Class [NameSpace]
        Friend Shared ReadOnly StoreLock As New Object
        Private ReadOnly root As MAPIFolder
        Private ReadOnly defaults As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Private ReadOnly ownerAddress As String

        Friend Sub New(ByVal ownerAddress As String)
            Me.ownerAddress = ownerAddress
            root = New MAPIFolder("Personal Folders", Me, OlItemType.olMailItem)
            defaults(OlDefaultFolders.olFolderInbox) = root.Folders.Add("Inbox")
            defaults(OlDefaultFolders.olFolderSentMail) = root.Folders.Add("Sent Items")
            defaults(OlDefaultFolders.olFolderDeletedItems) = root.Folders.Add("Deleted Items")
            defaults(OlDefaultFolders.olFolderCalendar) = root.Folders.Add("Calendar", OlItemType.olAppointmentItem)
            defaults(OlDefaultFolders.olFolderContacts) = root.Folders.Add("Contacts", OlItemType.olContactItem)
        End Sub

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return Me
            End Get
        End Property

        ''' <summary>The Extended MAPI session of the mailbox owner.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return New IMAPISession(ownerAddress)
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return defaults(FolderType)
        End Function

        ''' <summary>Every folder of the store, the root first.</summary>
        Public Function AllFolders() As List(Of MAPIFolder)
            Dim result As New List(Of MAPIFolder)
            SyncLock StoreLock
                root.Collect(result)
            End SyncLock
            Return result
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String) As MAPIFolder
            Dim found As MAPIFolder = AllFolders().Find(Function(f) f.EntryID = EntryIDFolder)
            ' An unknown ID throws an ArgumentException here. Outlook raises a COMException
            ' instead.
            If found Is Nothing Then Throw New ArgumentException("No folder with this EntryID")
            Return found
        End Function

        Public Function GetItemFromID(ByVal EntryIDItem As String) As Object
            For Each folder As MAPIFolder In AllFolders()
                For Each mail As MailItem In folder.Items
                    If mail.EntryID = EntryIDItem Then Return mail
                Next
            Next
            ' An unknown ID throws an ArgumentException here. Outlook raises a COMException
            ' instead.
            Throw New ArgumentException("No item with this EntryID")
        End Function

        ''' <summary>Lets the user choose a folder by its path; Cancel gives Nothing.</summary>
        Public Function PickFolder() As MAPIFolder
            Dim folders As List(Of MAPIFolder) = AllFolders()
            Using dialog As New Form, list As New ComboBox, ok As New Button, cancel As New Button
                dialog.Text = "Select Folder"
                dialog.ClientSize = New System.Drawing.Size(320, 70)
                dialog.StartPosition = FormStartPosition.CenterScreen
                list.DropDownStyle = ComboBoxStyle.DropDownList
                list.SetBounds(10, 10, 300, 20)
                For Each folder As MAPIFolder In folders
                    list.Items.Add(folder.FolderPath)
                Next
                list.SelectedIndex = 0
                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                ok.SetBounds(150, 40, 75, 23)
                cancel.Text = "Cancel"
                cancel.DialogResult = DialogResult.Cancel
                cancel.SetBounds(235, 40, 75, 23)
                dialog.Controls.AddRange(New Control() {list, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                If dialog.ShowDialog() <> DialogResult.OK Then Return Nothing
                Return folders(list.SelectedIndex)
            End Using
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property DefaultItemType As OlItemType
        Public ReadOnly Property Folders As New Folders(Me)
        Public ReadOnly Property Items As New Items(Me)

        Friend Sub New(ByVal name As String, ByVal parent As Object, ByVal itemType As OlItemType)
            Me.Name = name
            Me.Parent = parent
            Me.DefaultItemType = itemType
        End Sub

        Public ReadOnly Property FolderPath As String
            Get
                If TypeOf Parent Is MAPIFolder Then Return CType(Parent, MAPIFolder).FolderPath & "\" & Name
                Return "\\" & Name
            End Get
        End Property

        ''' <summary>Made from the folder's path, so it stays the same from one start to the next.</summary>
        Public ReadOnly Property EntryID As String
            Get
                Return BitConverter.ToString(Encoding.UTF8.GetBytes(FolderPath)).Replace("-", "")
            End Get
        End Property

        ''' <summary>A message comes into this folder, unread.</summary>
        Public Function Deliver(ByVal message As String) As MailItem
            Dim mail As New MailItem(message)
            Items.Add(mail)
            Return mail
        End Function

        Friend Sub Collect(ByVal result As List(Of MAPIFolder))
            result.Add(Me)
            For Each child As MAPIFolder In Folders
                child.Collect(result)
            Next
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable
        Private ReadOnly owner As MAPIFolder
        Private ReadOnly list As New List(Of MAPIFolder)

        Friend Sub New(ByVal owner As MAPIFolder)
            Me.owner = owner
        End Sub

        Public Function Add(ByVal Name As String, Optional ByVal Type As OlItemType = OlItemType.olMailItem) As MAPIFolder
            Dim folder As New MAPIFolder(Name, owner, Type)
            SyncLock [NameSpace].StoreLock
                If list.Exists(Function(f) f.Name = Name) Then Throw New ArgumentException("The folder exists: " & Name)
                list.Add(folder)
            End SyncLock
            Return folder
        End Function

        ''' <summary>The subfolder with that name; it fails for a name that it does not hold.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As MAPIFolder
            Get
                SyncLock [NameSpace].StoreLock
                    ' Only a name finds a folder here: a number is turned into text and looked up
                    ' as a folder name. Outlook's Folders also takes a 1-based index.
                    Dim found As MAPIFolder = list.Find(Function(f) f.Name = CStr(Index))
                    If found Is Nothing Then Throw New ArgumentException("No folder named " & CStr(Index))
                    Return found
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock [NameSpace].StoreLock
                Return New List(Of MAPIFolder)(list).GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class Items
        Implements IEnumerable
        Private ReadOnly owner As MAPIFolder
        Private ReadOnly list As New List(Of MailItem)
        ''' <summary>Raised whenever a mail comes into the folder, by delivery or by Move.</summary>
        Public Event ItemAdd(ByVal Item As Object)

        Friend Sub New(ByVal owner As MAPIFolder)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock [NameSpace].StoreLock
                    Return list.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                SyncLock [NameSpace].StoreLock
                    Return list(CInt(Index) - 1)
                End SyncLock
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock [NameSpace].StoreLock
                Return New List(Of MailItem)(list).GetEnumerator()
            End SyncLock
        End Function

        Friend Sub Add(ByVal mail As MailItem)
            SyncLock [NameSpace].StoreLock
                If mail.Parent IsNot Nothing Then mail.Parent.Items.list.Remove(mail)
                mail.Parent = owner
                list.Add(mail)
            End SyncLock
            ' ItemAdd is raised at once, after the lock is released, on whichever thread added the
            ' mail, including a background thread. Outlook raises its item events on its own main
            ' thread.
            RaiseEvent ItemAdd(mail)
        End Sub
    End Class

    Public Class MailItem
        Private Shared nextID As Integer = 0
        Private ReadOnly props As New Dictionary(Of Tags, MapiTypes.Value)
        Private ReadOnly attachments As Integer
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property Size As Integer
        Public ReadOnly Property Subject As String
        Public Property UnRead As Boolean = True
        Public Property Parent As MAPIFolder
        Public ReadOnly Property UserProperties As New UserProperties

        ''' <summary>A mail made from an RFC 822 message, delivered now.</summary>
        Friend Sub New(ByVal message As String)
            EntryID = "00000000" & Threading.Interlocked.Increment(nextID).ToString("X8") & Guid.NewGuid().ToString("N")
            message = Regex.Replace(message, "\r?\n", vbCrLf)
            Size = Encoding.UTF8.GetByteCount(message)
            Dim split As Integer = message.IndexOf(vbCrLf & vbCrLf)
            Dim headers As String = If(split < 0, message, message.Substring(0, split))
            Dim body As String = If(split < 0, "", message.Substring(split + 4))
            Subject = Header(headers, "Subject")
            props(Tags.PR_TRANSPORT_MESSAGE_HEADERS) = New MapiTypes.MapiString(headers & vbCrLf)
            props(Tags.PR_SUBJECT) = New MapiTypes.MapiString(Subject)
            Dim from As Match = Regex.Match(Header(headers, "From"), "<([^>]*)>")
            props(Tags.PR_SENDER_EMAIL_ADDRESS) = New MapiTypes.MapiString(If(from.Success, from.Groups(1).Value, Header(headers, "From")))
            props(Tags.PR_DISPLAY_TO) = New MapiTypes.MapiString(Header(headers, "To"))
            props(Tags.PR_DISPLAY_CC) = New MapiTypes.MapiString(Header(headers, "Cc"))
            Dim sent As DateTimeOffset
            If DateTimeOffset.TryParse(Regex.Replace(Regex.Replace(Header(headers, "Date"), "\s*\(.*\)$", ""), "([+-]\d\d)(\d\d)$", "$1:$2"), sent) Then
                props(Tags.PR_CLIENT_SUBMIT_TIME) = New MapiTypes.MapiSysTime(sent.UtcDateTime)
            End If
            props(Tags.PR_CREATION_TIME) = New MapiTypes.MapiSysTime(DateTime.UtcNow)
            If Header(headers, "Content-Type").ToLower().StartsWith("text/html") Then
                props(Tags.PR_HTML) = New MapiTypes.MapiBinary(Encoding.UTF8.GetBytes(body))
                props(Tags.PR_BODY_A) = New MapiTypes.MapiString(Regex.Replace(body, "<[^>]*>", ""))
            Else
                props(Tags.PR_BODY_A) = New MapiTypes.MapiString(body)
                Dim html As String = "<html><head>" & vbCrLf & "<!-- Converted from text/plain format -->" & vbCrLf & "</head><body><pre>" & Net.WebUtility.HtmlEncode(body) & "</pre></body></html>"
                props(Tags.PR_HTML) = New MapiTypes.MapiBinary(Encoding.UTF8.GetBytes(html))
            End If
            attachments = Regex.Matches(body, "^Content-Disposition:\s*attachment", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Count
        End Sub

        ''' <summary>The unfolded value of the first header with that name, or "".</summary>
        Private Shared Function Header(ByVal headers As String, ByVal name As String) As String
            Dim m As Match = Regex.Match(headers, "^" & name & ":[ \t]*(.*(?:\r\n[ \t].*)*)", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Return Regex.Replace(m.Groups(1).Value, "\r\n[ \t]+", " ").Trim()
        End Function

        Public ReadOnly Property [Class] As OlObjectClass
            Get
                Return OlObjectClass.olMail
            End Get
        End Property

        ''' <summary>An Extended MAPI message over this mail's properties.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return New IMessage(props, attachments)
            End Get
        End Property

        ''' <summary>
        ''' The same object comes back with its EntryID unchanged. In Outlook, the item that Move
        ''' returns is the moved one, a different object from the one Move was called on, and its
        ''' EntryID can differ.
        ''' </summary>
        Public Function Move(ByVal DestFldr As MAPIFolder) As Object
            DestFldr.Items.Add(Me)
            Return Me
        End Function

        ''' <summary>The store is in memory: what is set on the item is kept as it is.</summary>
        Public Sub Save()
        End Sub
    End Class

    Public Class UserProperties
        Private ReadOnly list As New List(Of UserProperty)

        Public Function Find(ByVal Name As String) As UserProperty
            SyncLock list
                Return list.Find(Function(p) p.Name = Name)
            End SyncLock
        End Function

        ''' <summary>
        ''' The Type argument is ignored: Value starts as Nothing and keeps whatever is assigned to
        ''' it. Outlook's UserProperties.Add gives the property that type and converts its value to
        ''' it.
        ''' </summary>
        Public Function Add(ByVal Name As String, ByVal Type As OlUserPropertyType) As UserProperty
            Dim prop As New UserProperty(Name)
            SyncLock list
                list.Add(prop)
            End SyncLock
            Return prop
        End Function
    End Class

    Public Class UserProperty
        Public ReadOnly Property Name As String
        Public Property Value As Object

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

End Namespace
