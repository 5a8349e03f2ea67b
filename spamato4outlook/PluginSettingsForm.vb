' Implements the settings dialog for watched mail folders and the browser choice. The constructor
' fills a list box and a parallel folder list from the Connect instance's watched folders, and
' reads the browser setting from its plugin config. The add and remove handlers edit both lists
' together. OK writes the folders back as an array and stores the browser value, while Cancel
' discards everything.
Option Compare Text
Imports Microsoft.Office.Interop.Outlook

Public Class PluginSettingsForm
    Inherits System.Windows.Forms.Form

    Private connectModule As Connect
    ''' <summary>
    ''' Parallel to FolderListBox.Items, so position i in one is the same folder as position i in
    ''' the other. AddFolder and RemoveFolder are the only places that change both, which keeps them
    ''' in step.
    ''' </summary>
    Private folderList As New ArrayList

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Me.New must run first so the controls exist. connectModule must be set before initView,
    ''' because initView reads the watched folders and config through it.
    ''' </summary>
    Sub New(ByRef connectInstance As Connect)
        Me.New()
        connectModule = connectInstance
        initView()
        Me.Text = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.AddOnSettings)
    End Sub

#End Region


    ' Gets everything ready for the user to make choices.
    Private Sub initView()
        Me.VersionLabel.Text &= Configuration.Version
        ' Fill the folderlistbox
        Dim folders() As MAPIFolder = connectModule.WatchedFolders
        Dim folder As MAPIFolder
        If Not folders Is Nothing Then
            For Each folder In folders
                AddFolder(folder)
            Next
        End If
        AdaptEnabling()
        ' A missing value falls back to "internal", and any value other than "system" also selects
        ' the internal browser.
        Dim browserString As String = connectModule.pluginConfig.GetValue("browser")
        If browserString Is Nothing Then
            browserString = "internal"
        End If
        If browserString.Equals("system") Then
            systembrowser_radio.Checked = True
        Else
            internalbrowser_button.Checked = True
        End If
    End Sub

    ' Saves the settings that got chosen
    Private Sub SaveData()
        ' Save watched folders
        If folderList.Count > 0 Then
            ' VB arrays are declared by upper bound, so three folders give folder(2), with indices
            ' 0 through 2.
            Dim folder(folderList.Count - 1) As MAPIFolder
            Dim i As Integer
            For i = 0 To UBound(folder)
                folder(i) = folderList.Item(i)
            Next
            connectModule.WatchedFolders = folder
        Else
            ' An empty list is stored as Nothing rather than an empty array, and initView skips a
            ' Nothing array.
            connectModule.WatchedFolders = Nothing
        End If
        If systembrowser_radio.Checked Then
            connectModule.pluginConfig.SetValue("browser", "system")
        Else
            connectModule.pluginConfig.SetValue("browser", "internal")
        End If
    End Sub

    ' Clicking OK Button saves the Data
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        SaveData()
        Me.Visible = False
        Dispose()
    End Sub

    ' Clicking Cancel Button hides the Form
    Private Sub MyCancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyCancelButton.Click
        Me.Visible = False
        Me.Close()
        Dispose()
    End Sub

    ' Clicking Add Folder Button opens the folder picker and adds the chosen folder
    Private Sub AddFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddFolderButton.Click
        ' PickFolder returns Nothing when the user cancels the picker, which the first branch
        ' ignores.
        Dim Folder As MAPIFolder = Connect.mapiNameSpace.PickFolder()
        If Folder Is Nothing Then
            ' Abgebrochen
        ElseIf Folder.DefaultItemType <> OlItemType.olMailItem Then
            MsgBox("The selected Folder is not a Mail-Folder" & vbNewLine & _
                "and can therefore not be watched by spamato.")
        ElseIf FolderListBox.Items.Contains(Folder.FolderPath) Then
            MsgBox("The chosen Folder is already on the list.")
        ElseIf Folder.EntryID.Equals(Connect.SpamatoFolder.EntryID) Then
            MsgBox("The Spamato Folder can not be watched, since it" & vbNewLine & "is used to hold Spam Messages.")
        Else
            AddFolder(Folder)
        End If
    End Sub

    ' Clicking Remove Folder Button removes a Folder
    Private Sub RemoveFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveFolderButton.Click
        Dim selectionCount As Integer = FolderListBox.SelectedIndices.Count
        If selectionCount = 0 Then Exit Sub
        ' Refuses any selection that would leave the list empty. For example, with 3 items and 3
        ' selected, 3 - 3 = 0 and nothing is removed.
        If FolderListBox.Items.Count - selectionCount <= 0 Then
            MsgBox("There needs to be at least one Folder" & vbNewLine & "to be watched by spamato.")
            Exit Sub
        End If
        Dim selectedIndices(selectionCount - 1) As Int32
        ' The indices are copied out first, because removing items changes SelectedIndices while
        ' the loop runs.
        FolderListBox.SelectedIndices.CopyTo(selectedIndices, 0)
        Array.Sort(selectedIndices)
        ' Removal runs from the highest index down, so earlier removals never shift the ones still
        ' pending. With four items and {1,3} selected, ascending order would remove 1 and then
        ' find index 3 out of range.
        Array.Reverse(selectedIndices)
        FolderListBox.BeginUpdate()
        Dim i As Integer
        Dim Folder As MAPIFolder
        For Each i In selectedIndices
            Dim keepFolder As Boolean = False
            Folder = folderList.Item(i)
            ' The default inbox is matched by EntryID, and the user is asked before it is removed.
            If Folder.EntryID.Equals(Connect.mapiNameSpace.GetDefaultFolder( _
                OlDefaultFolders.olFolderInbox).EntryID) Then
                Dim res As MsgBoxResult = MsgBox(Folder.FolderPath & " is the default Folder for incoming mail." & vbNewLine & _
                        "Do you really want to remove it from your List?", MsgBoxStyle.YesNo)
                ' Answering No keeps the inbox.
                If res = MsgBoxResult.No Then
                    keepFolder = True
                End If
            End If

            If Not keepFolder Then
                RemoveFolder(i)
            End If
        Next
        FolderListBox.EndUpdate()
    End Sub

    ' Selecting folders in the FolderListBox
    Private Sub FolderListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FolderListBox.SelectedIndexChanged
        AdaptListBoxEnabling()
    End Sub

    ' Sooner or later i will hold down the shift key and the Button will be enabled!
    Private Sub AdaptListBoxEnabling()
        RemoveFolderButton.Enabled = FolderListBox.SelectedIndices.Count > 0
    End Sub

    Private Sub AdaptEnabling()
        AdaptListBoxEnabling()
    End Sub

    ' Adds a given Folder to the View
    Private Sub AddFolder(ByRef Folder As MAPIFolder)
        ' A Nothing folder is skipped, so that neither list gets an entry the other lacks.
        If Folder Is Nothing Then Exit Sub
        FolderListBox.Items.Add(Folder.FolderPath)
        folderList.Add(Folder)
    End Sub

    ' Removes a given Folder from the View
    Private Sub RemoveFolder(ByVal Index As Int32)
        FolderListBox.Items.RemoveAt(Index)
        folderList.RemoveAt(Index)
    End Sub

    ' The "my default webbrowser" Radio Button is checked
    Private Sub systembrowser_radio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles systembrowser_radio.CheckedChanged
        ' The two radio handlers mirror each other. Setting the other button fires its handler,
        ' which writes a value this button already has, so CheckedChanged does not fire again and
        ' the chain stops.
        internalbrowser_button.Checked = Not systembrowser_radio.Checked
    End Sub

    ' The "interal Browser" Radio Button is checked
    Private Sub internalbrowser_button_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles internalbrowser_button.CheckedChanged
        systembrowser_radio.Checked = Not internalbrowser_button.Checked
    End Sub

End Class
