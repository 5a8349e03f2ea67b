Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>One test a job, through the add-in as its host starts it.</summary>
<Collection("AddIn")>
Public Class JobTests

    <Fact>
    Public Sub StartShowsTheToolbarAndTalksToTheServer()
        AddIn.Reset(maxSpamSizeKB:=200)
        ' A server still up from before answers at once, before the add-in's own is up.
        AddIn.StartServer()
        ' Start is called only once this server accepts connections, so Start's wait for
        ' connectedToLocalServer is met by this server.
        AddIn.WaitFor(AddressOf AddIn.ServerIsUp)
        Using a As New AddIn
            a.Start()
            Dim tags As New List(Of String)
            ' Button searches the toolbar and one level of popups by tag and yields Nothing for a
            ' tag it does not find, so a count of 6 means all six tags were found.
            For Each tag As String In {"Plugin", "Spamato", "CheckNow", "Report", "Revoke", "Statistics"}
                If a.Button(tag) IsNot Nothing Then tags.Add(tag)
            Next
            Assert.Equal(6, tags.Count)
            Assert.True(a.Toolbar.Visible)
            AddIn.WaitFor(Function() Connect.maxSpamSize = 200 * 1024)
            ' On the fresh config the caption is expected to show the server's short stats as
            ' 0/0/0: nothing checked, judged spam or reported.
            AddIn.WaitFor(Function() a.Button("Statistics").Caption = "0/0/0")
            Dim port As String = AddIn.ConsolePort()
            AddIn.WaitFor(Function() New WebClient().DownloadString("http://localhost:" & port & "/").Contains("User: you@example.org"))
        End Using
    End Sub

    <Fact>
    Public Sub NewMailWithReportedContentIsMovedToTheSpamatoFolder()
        AddIn.Reset()
        Using a As New AddIn
            ' A mail that comes before the server is up (its port answers nothing yet) waits for it.
            Dim notYet As New TcpListener(IPAddress.Loopback, Configuration.ServerPort)
            ' The plain listener holds the server port, so the port takes connections but gives no
            ' reply. The early mail cannot be judged until the listener stops and the real server
            ' starts.
            notYet.Start()
            a.Start(Sub()
                        ' WatchedFolders is expected to be set before the callback runs, so the
                        ' Deliver below lands in a folder the add-in already watches.
                        Assert.NotNull(a.Plugin.WatchedFolders)
                        a.Deliver("Early", "Came while the server started")
                        ' The pause gives the add-in time to try the early mail against the silent
                        ' port before the port is freed.
                        Thread.Sleep(1000)
                        notYet.Stop()
                        AddIn.StartServer()
                    End Sub)
            AddIn.ReportElsewhere("Cheap pills", "Buy cheap pills now!")
            ' A rule files a read mail into the spamato folder right behind the spam.
            Dim filed As Outlook.MailItem = Nothing
            ' The handler runs for each item added to the spamato folder. Only the moved spam
            ' triggers the read mail, so the filed mail arrives right after it in the same folder.
            AddHandler Connect.SpamatoFolder.Items.ItemAdd, Sub(item)
                                                                If item.Subject <> "Cheap pills" Then Return
                                                                filed = a.Deliver("Minutes", "Filed by a rule", "spamato")
                                                                filed.UnRead = False
                                                            End Sub
            Dim spam As Outlook.MailItem = a.Deliver("Cheap pills", "Buy cheap pills now!")
            Dim good As Outlook.MailItem = a.Deliver("Lunch", "Shall we meet at noon?")
            ' In 3/1/1, Early, Cheap pills and Lunch are checked, Cheap pills is judged spam, and
            ' ReportElsewhere's report is counted. The mail filed straight into the spamato folder
            ' is not counted as checked.
            AddIn.WaitFor(Function() AddIn.Stats() = "3/1/1")
            ' The spam is expected to arrive unread. The filed mail must keep its read flag, so
            ' moving the spam leaves the other items in the folder as they are.
            AddIn.WaitFor(Function() spam.Parent.Name = "spamato" And spam.UnRead)
            Assert.False(filed.UnRead)
            Assert.Equal("Inbox", good.Parent.Name)
        End Using
    End Sub

    <Fact>
    Public Sub SpamButtonReportsAndMovesTheSelectedMails()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            Dim first As Outlook.MailItem = a.Deliver("Offer", "Great offer")
            Dim second As Outlook.MailItem = a.Deliver("Another offer", "Greater offer")
            ' Both mails are checked before the button is used, so the report adds only to the
            ' reported count.
            AddIn.WaitFor(Function() AddIn.Stats() = "2/0/0")
            a.SelectMails(first, second)
            ' The asserts follow Execute without any wait, so the reports, the moves and the read
            ' flags must be done when Execute returns.
            a.Button("Report").Execute()
            Assert.Equal("spamato", first.Parent.Name)
            Assert.Equal("spamato", second.Parent.Name)
            Assert.False(first.UnRead Or second.UnRead)
            ' 2/0/2 means both earlier checks stay, nothing is judged spam, and one report is
            ' counted per selected mail.
            Assert.Equal("2/0/2", AddIn.Stats())
        End Using
    End Sub

    <Fact>
    Public Sub NotSpamButtonRevokesAndMovesBackToTheInbox()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            AddIn.ReportElsewhere("Newsletter", "News of the week")
            Dim mail As Outlook.MailItem = a.Deliver("Newsletter", "News of the week")
            ' The content was reported before delivery, so the check files the mail into the
            ' spamato folder.
            AddIn.WaitFor(Function() mail.Parent.Name = "spamato")
            a.SelectMails(mail)
            a.Button("Revoke").Execute()
            Assert.Equal("Inbox", mail.Parent.Name)
            Assert.False(mail.UnRead)
            Dim again As Outlook.MailItem = a.Deliver("Newsletter", "News of the week")
            ' In 2/1/1, both deliveries are checked, only the first is judged spam, and the
            ' reported count ends at 1. After the revoke, the same content stays in the Inbox.
            AddIn.WaitFor(Function() AddIn.Stats() = "2/1/1")
            Assert.Equal("Inbox", again.Parent.Name)
        End Using
    End Sub

    <Fact>
    Public Sub CheckNowChecksUnreadMailsAndRechecksJudgedOnes()
        AddIn.Reset()
        Using a As New AddIn
            ' This mail is delivered before Start, while nothing watches the Inbox, so it is not
            ' checked and carries no check mark.
            Dim unseen As Outlook.MailItem = a.Deliver("Came in while Outlook was off", "Win a car")
            a.Start()
            Dim judged As Outlook.MailItem = a.Deliver("Judged good", "Win a boat")
            ' Only the mail delivered after Start is counted here, as 1/0/0.
            AddIn.WaitFor(Function() AddIn.Stats() = "1/0/0")
            Assert.False(SimpleMailReference.isCheckedBySpamato(unseen))
            AddIn.ReportElsewhere("Came in while Outlook was off", "Win a car")
            AddIn.ReportElsewhere("Judged good", "Win a boat")
            ' Both contents are reported only after their mails were handled, so only CheckNow can
            ' move them. It checks the unread, unmarked mail for the first time and checks the
            ' already judged mail again.
            a.Button("CheckNow").Execute()
            ' The shorter 5-second limit expects CheckNow to finish well within the usual wait.
            AddIn.WaitFor(Function() unseen.Parent.Name = "spamato" And judged.Parent.Name = "spamato", 5)
            Assert.True(unseen.UnRead And judged.UnRead)
        End Using
    End Sub

    <Fact>
    Public Sub StatisticsButtonShowsTheCountsAndOpensTheConsole()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            a.Deliver("Hello", "How are you?")
            AddIn.WaitFor(Function() AddIn.Stats() = "1/0/0")
            ' Clicking Statistics is expected to refresh the caption with the server's counts and
            ' to open the console in a SettingsBrowser whose title ends with the console address.
            a.Button("Statistics").Execute()
            AddIn.WaitFor(Function() a.Button("Statistics").Caption = "1/0/0")
            Dim port As String = AddIn.ConsolePort()
            AddIn.WaitForForm(Function(f) TypeOf f Is SettingsBrowser AndAlso f.Text.EndsWith("http://localhost:" & port & "/"))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigureSpamatoOpensTheConsoleAtTheServersPort()
        AddIn.Reset()
        ' Port 8574 is held if it is free, so the server must report a different console port. If
        ' the port is already in use, the listener is dropped and the port assert is skipped.
        Dim taken As New TcpListener(IPAddress.Loopback, 8574)
        Try
            taken.Start()
        Catch e As SocketException
            taken = Nothing
        End Try
        Using a As New AddIn
            a.Start()
            ' The internal browser is chosen so that the console opens as a SettingsBrowser form,
            ' which the test can find among the open forms.
            a.Plugin.pluginConfig.SetValue(Configuration.KEY_BROWSER, "internal")
            a.Button("Spamato").Execute()
            Dim port As String = AddIn.ConsolePort()
            If taken IsNot Nothing Then Assert.NotEqual("8574", port)
            AddIn.WaitForForm(Function(f) TypeOf f Is SettingsBrowser AndAlso f.Text.EndsWith("http://localhost:" & port & "/"))
        End Using
        ' The port is freed only after the add-in and its server are shut down.
        If taken IsNot Nothing Then taken.Stop()
    End Sub

    <Fact>
    Public Sub AddOnSettingsAreSavedAndReadAtTheNextStart()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            ' Execute blocks while the settings dialog is open, so it runs on a background thread.
            ' This thread drives the dialog through Invoke and BeginInvoke on the dialog's own
            ' thread.
            Dim clicking As New Thread(Sub() a.Button("Plugin").Execute())
            clicking.IsBackground = True
            clicking.Start()
            Dim dialog As Form = AddIn.WaitForForm(Function(f) TypeOf f Is PluginSettingsForm)
            ' BeginInvoke is used because the Add Folder click opens the folder picker, and a
            ' blocking Invoke would not return until the picker closed.
            dialog.BeginInvoke(New Action(Sub() CType(dialog.Controls.Find("AddFolderButton", True)(0), Button).PerformClick()))
            Dim picker As Form = AddIn.WaitForForm(Function(f) f.Text = "Select Folder")
            picker.Invoke(New Action(Sub()
                                         picker.Controls.OfType(Of ComboBox)().First().SelectedItem = "\\Personal Folders\Sent Items"
                                         CType(picker.AcceptButton, Button).PerformClick()
                                     End Sub))
            Dim folders As ListBox = CType(dialog.Controls.Find("FolderListBox", True)(0), ListBox)
            ' The list is read on the dialog's thread. Two entries are expected once Sent Items
            ' has been added.
            AddIn.WaitFor(Function() CInt(dialog.Invoke(New Func(Of Integer)(Function() folders.Items.Count))) = 2)
            dialog.Invoke(New Action(Sub()
                                         CType(dialog.Controls.Find("systembrowser_radio", True)(0), RadioButton).Checked = True
                                         CType(dialog.Controls.Find("OKButton", True)(0), Button).PerformClick()
                                     End Sub))
            ' The join succeeds only once OK has closed the dialog and Execute has returned,
            ' within 20 seconds.
            Assert.True(clicking.Join(20000))
        End Using
        Using a As New AddIn
            a.Start()
            ' The second AddIn starts from the config written when the first one closed. Both the
            ' browser choice and the added folder are expected to survive the restart.
            Assert.Equal("system", a.Plugin.pluginConfig.GetValue(Configuration.KEY_BROWSER))
            AddIn.ReportElsewhere("Sent spam", "Spam in the sent items")
            ' Sent Items is watched after the restart, so spam delivered there is expected to be
            ' moved as well.
            Dim mail As Outlook.MailItem = a.Deliver("Sent spam", "Spam in the sent items", "Sent Items")
            AddIn.WaitFor(Function() mail.Parent.Name = "spamato")
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheLastExplorerWritesTheConfigAndStopsTheServer()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            ' Closing is expected to write 42 into the config, where it is read back as the string
            ' "42", and the next start is expected to place the toolbar there.
            a.Toolbar.Left = 42
        End Using
        Assert.False(AddIn.ServerIsUp())
        Assert.Equal("42", New Settings(Connect.GetPluginPath(True)).GetValue(Configuration.KEY_TOOLBAR_LEFT))
        Using a As New AddIn
            a.Start()
            Assert.Equal(42, a.Toolbar.Left)
        End Using
    End Sub

    <Fact>
    Public Sub LoggedLinesAreWrittenToTheServersLog()
        AddIn.Reset()
        Using a As New AddIn
            a.Start()
            ' The line is sent to the server, which is expected to write it to spamato.log in the
            ' config folder. The wait also covers the file not existing yet.
            Connect.logAtSpamato("[JobTests] a logged line")
            Dim log As String = Path.Combine(AddIn.ConfigFolder, "spamato.log")
            AddIn.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("[JobTests] a logged line"))
        End Using
    End Sub
End Class
