Option Compare Text

Imports Extensibility
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading


<GuidAttribute("cd352343-1b81-4bb7-974b-6a7ddb2f6543"), ProgIdAttribute("spamato4outlook.Connect")> _
Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2

#Region "Members"

    ' references to outlook's objects (the two most important ones)
    Dim WithEvents applicationObject As Outlook.Application    ' these two should actually be first and foremost
    Dim WithEvents explorers As Outlook.Explorers              ' the communication with outlook happens here
    Dim WithEvents btnStatistics As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents btnPluginSettings As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents btnRevoke As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents explorer As Outlook.Explorer
    Dim WithEvents btnSpamato As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents btnReport As Microsoft.Office.Core.CommandBarButton
    Dim WithEvents btnCheckNow As Microsoft.Office.Core.CommandBarButton

    Dim btnSpamatoPopup As CommandBarPopup
    Dim oCommandBars As CommandBars
    Dim MyCommandBar As CommandBar

#Region "public access to outlooks native objects"
    '[static] in csharp
    Public Shared mapiNameSpace As Outlook.NameSpace
#End Region


    ''' <summary>A little wrapper for mapi-methods whoose usage sadly crashed spamato</summary>
    Public Shared mapiWrapper As MapiWrapper

    ''' <summary>this flags indicates if the plugin was initialized properly</summary>
    Dim pluginConnected As Boolean = False
    ''' <summary>well, a plugin needs a config, so here it is</summary>
    Public pluginConfig As Settings
    ''' <summary>uses pluginConfig to start browser</summary>
    Public browserUtil As BrowserUtil

    ''' <summary>holds references to all folders whose items are to be watched</summary>
    Private myWatchedFolders() As Outlook.MAPIFolder = Nothing
    ''' <summary>Holds references to items collections for current MAPIFolders</summary>
    Private myWatchedItems() As Outlook.Items = Nothing
    ''' <summary>
    ''' It starts as True, so the first read of WatchedFolders builds the list.
    ''' </summary>
    Private myWatchedFolders_needsUpdate As Boolean = True
    ''' <summary>reference on the process that runs the local spamato webserver and 
    ''' does the heavy lifting</summary>
    Dim localServerProcess As System.Diagnostics.Process

    ''' <summary>a periodically run thread which checks if mails have been classified
    ''' differently in a backup folder</summary>
    Dim reChecker As ReChecker
    ''' <summary>another regularily working thread which retrieves the current user's
    ''' statistics</summary>
    Dim statUpdater As StatisticUpdater

    ''' <summary>main thread for all incoming messages / mails</summary>
    Public Shared mailChecker As MailChecker
    ''' <summary>
    ''' Each thread object can be started only once per instance.
    ''' </summary>
    Dim localServerConnector As New Threading.Thread(AddressOf connectToLocalServer)
    Dim maxSpamSizeRequester As New Threading.Thread(AddressOf RequestMaxSpamSize)

    ''' <summary>this window can be closed when the method hideSplashDialog() is called</summary>
    Public Shared splashScreen As Splash

#End Region
#Region "Initialization"
    Dim initLock As New Object
    Dim init As Boolean = False
    ''' <summary>Initialization procedure of the plugin</summary>
    Private Sub InitSpamato()

        ' The flag is set before any work. A failure partway through is therefore not retried,
        ' and later calls return at once.
        SyncLock initLock
            Try
                If init Then
                    Return
                End If
                init = True

                ' pluginConnected is false when OnConnection found no explorer or could not
                ' start the server. In that case only the splash is closed.
                If Not pluginConnected Then
                    hideSplashDialog()
                    Exit Sub
                End If

                ' pluginConfig must exist before SetupToolBar, because
                ' readPositionArgsIfExisting returns early without it.
                pluginConfig = New Settings(GetPluginPath(True))
                SetupToolBar()

                mapiNameSpace = applicationObject.GetNamespace("MAPI")
                mapiWrapper = New MapiWrapper
                ' StatisticUpdater needs btnStatistics, which SetupToolBar creates.
                statUpdater = New StatisticUpdater(btnStatistics)

                ' The connector wakes mailChecker and statUpdater when it connects, so both have
                ' to exist before this starts.
                mailChecker = New MailChecker
                localServerConnector.IsBackground = True
                localServerConnector.Start()
                reChecker = New ReChecker(Me)
                MyCommandBar.Visible = True
                hideSplashDialog()

                ' The flag is written only after the dialog closes. If an exception escapes
                ' first, the dialog appears again on the next start.
                If Not "true".Equals(pluginConfig.GetValue("firstStart.finished")) Then
                    Dim settingsFrm As New PluginSettingsForm(Me)
                    settingsFrm.ShowDialog()
                    pluginConfig.SetValue("firstStart.finished", "true")
                End If

                browserUtil = New BrowserUtil(pluginConfig)

            Catch ex As Exception
                hideSplashDialog()
                MsgBox("Could not initialize Spamato: " + ex.Message)
                logAtSpamato("Could not initialize Spamato: " + ex.ToString())
            End Try
        End SyncLock

    End Sub

     
    Private Sub SetupToolBar()
        ' Any COM call that fails in here is skipped silently. Later statements may then see
        ' Nothing or an unchanged field.
        On Error Resume Next
        ' CommandBars is reached late-bound on the Application. The active explorer's bars are
        ' the fallback.
        oCommandBars = CType(applicationObject, Object).CommandBars
        If oCommandBars Is Nothing Then
            oCommandBars = applicationObject.ActiveExplorer.CommandBars
        End If
        ' Check for existing toolbar
        If MyCommandBar Is Nothing Then
            ' The final True makes the toolbar temporary, so Office does not keep it. Its
            ' position is restored from the config instead.
            MyCommandBar = oCommandBars.Add("SPAMATO", MsoBarPosition.msoBarTop, , True)
            readPositionArgsIfExisting()
            If MyCommandBar Is Nothing Then
                MyCommandBar = oCommandBars.Item("Standard")
                If MyCommandBar Is Nothing Then
                    MyCommandBar = oCommandBars.Item("Database")
                End If
            End If
        End If
        btnSpamatoPopup = CType(MyCommandBar.Controls("SpamatoPopup"), CommandBarPopup)
        ' Setup plugin toolbar
        If btnSpamatoPopup Is Nothing Then
            btnSpamatoPopup = CType(MyCommandBar.Controls.Add(MsoControlType.msoControlPopup, , , , True), CommandBarPopup)

            With btnSpamatoPopup
                ' Caption and tooltip indices 0 to 6 map to popup, settings, Spamato,
                ' check-now, report, revoke and statistics. The IconHelper indices use the
                ' same numbering.
                .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.Configure)
                .Visible = True
                .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.Configure)

                btnPluginSettings = CType(.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)

                With btnPluginSettings
                    .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.AddOnSettings)
                    .Style = MsoButtonStyle.msoButtonIconAndCaption
                    .Tag = "Plugin"
                    .BeginGroup = False
                    ' Every button shares this OnAction. Clicks arrive through the WithEvents
                    ' Click handlers tied to the button fields.
                    .OnAction = "!<Spamato.Connect>"
                    .Visible = True
                    .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.AddOnSettings)
                End With
                IconHelper.LoadPicture(btnPluginSettings, Configuration.ButtonIndex.AddOnSettings)

                btnSpamato = CType(.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)

                With btnSpamato
                    .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.SpamatoSettings)
                    .Style = MsoButtonStyle.msoButtonIconAndCaption
                    .Tag = "Spamato"
                    .BeginGroup = False
                    .OnAction = "!<Spamato.Connect>"
                    .Visible = True
                    .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.SpamatoSettings)
                End With
                IconHelper.LoadPicture(btnSpamato, Configuration.ButtonIndex.SpamatoSettings)
                btnCheckNow = CType(.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)

                With btnCheckNow
                    .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.CheckNow)
                    .Style = MsoButtonStyle.msoButtonIconAndCaption
                    .Tag = "CheckNow"
                    .BeginGroup = False
                    .OnAction = "!<Spamato.Connect>"
                    .Visible = True
                    .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.CheckNow)
                End With

            End With
        End If


        ' Setup report button
        If btnReport Is Nothing Then
            btnReport = CType(MyCommandBar.Controls.Add(, , , , True), CommandBarButton)

            With btnReport
                .BeginGroup = True
                .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.Spam)
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .Tag = "Report"
                .OnAction = "!<Spamato.Connect>"
                .Visible = True
                .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.Spam)
            End With
        End If
        ' The icon is loaded even when the button already existed.
        IconHelper.LoadPicture(btnReport, Configuration.ButtonIndex.Spam)

        ' Setup revoke button
        If btnRevoke Is Nothing Then
            btnRevoke = CType(MyCommandBar.Controls.Add(, , , , True), CommandBarButton)

            With btnRevoke
                .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.NoSpam)
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .Tag = "Revoke"
                .OnAction = "!<Spamato.Connect>"
                .Visible = True
                .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.NoSpam)
            End With
        End If
        IconHelper.LoadPicture(btnRevoke, Configuration.ButtonIndex.NoSpam)

        'statistics button
        If btnStatistics Is Nothing Then
            btnStatistics = CType(MyCommandBar.Controls.Add(, , , , True), CommandBarButton)

            With btnStatistics
                .BeginGroup = True
                .Caption = Configuration.BUTTON_CAPTIONS(Configuration.ButtonIndex.Stats)
                .Style = MsoButtonStyle.msoButtonIconAndCaption
                .Tag = "Statistics"
                .OnAction = "!<Spamato.Connect>"
                .Visible = True
                .TooltipText = Configuration.BUTTON_TOOLTIPS(Configuration.ButtonIndex.Stats)
            End With
        End If
        IconHelper.LoadPicture(btnStatistics, Configuration.ButtonIndex.Stats)
    End Sub

    ''' <summary>Does what it says on the tin.
    ''' </summary>
    ''' 
    ''' <returns>false if Java is not present or cannot be started</returns>
    Private Function startJavaPart() As Boolean

        Dim CommandLine As String
        Dim ProgrammPath As String
        Dim ConfigPath As String
        Dim ConfigDir As String
        Dim Name As String
        Dim port As String

        ' Any process named "spamato" is killed first, so only the one started here is
        ' running.
        Dim oldProcesses = System.Diagnostics.Process.GetProcessesByName("spamato")

        If (oldProcesses.Length > 0) Then
            For Each oldProcess In oldProcesses
                oldProcess.Kill()
            Next
        End If

        ProgrammPath = GetProgrammPath()
        ConfigPath = """" & GetPluginPath(False) & """"
        ConfigDir = """plugins"""
        Name = """" & Configuration.OUTLOOK_ADDIN_CLIENT_ID & """"
        port = """" & Configuration.SPAMATO_LOCK_PORT & """"
        ' CommandLine is four quoted arguments: "<plugin dir>" "plugins" "s4o_0.99.9" "7999".
        CommandLine = ConfigPath & " " & ConfigDir & " " & Name & " " & port
        Try
            localServerProcess = New System.Diagnostics.Process()
            ' spamato.exe is expected in the add-in assembly's folder, which is used as the
            ' working directory.
            localServerProcess.StartInfo.WorkingDirectory = ProgrammPath
            localServerProcess.StartInfo.FileName = "spamato.exe"
            localServerProcess.StartInfo.Arguments = CommandLine
            localServerProcess.Start()
            ' PriorityClass can only be set on a running process, so this must follow Start.
            localServerProcess.PriorityClass = System.Diagnostics.ProcessPriorityClass.BelowNormal

        Catch ex As Exception
            MsgBox("Could not start the Java part of Spamato." & vbCrLf & _
            "Please make sure that " & ProgrammPath & "\" & "spamato.exe" & " is accessible." & vbCrLf & vbCrLf & "ErrorOutput:" & vbCrLf & ex.ToString())
            Return False
        End Try

        Return True
    End Function


#End Region
#Region "Startup/Shutdown and Connection"

    ''' <summary>called when the addIn gets connected, that is, started by the user</summary>
    Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Dim outlookApp As Outlook.Application = CType(application, Outlook.Application)
        ' With no explorer window the add-in stays unconnected. InitSpamato and explorer_Close
        ' then do nothing.
        If outlookApp.Explorers.Count < 1 Then ' there needs to be some window
        Else
            ' the normal behaviour: it works...
            showSplash()
            explorer = outlookApp.ActiveExplorer()
            explorers = outlookApp.Explorers

            ' On failure applicationObject stays unset and pluginConnected stays false.
            If Not (startJavaPart()) Then Exit Sub

            ' set pluginConnected
            applicationObject = outlookApp
            pluginConnected = True
        End If
    End Sub

    ''' <summary>called when the plugin shuts down (i.e. outlook goes down)</summary>
    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

    End Sub

    ''' <summary>this method gets called when the whole UI is ready and loaded</summary>
    Public Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        ' guess we are ready for starting up
        Try
            ' Initialization waits until here so the Outlook UI is loaded first.
            InitSpamato()
        Catch ex As Exception
            logAtSpamato("Exception in OnStartupComplete: " + ex.Message)
        End Try
    End Sub


#End Region
#Region "Click eventhandler"

    Private Sub BtnReport_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnReport.Click
        ReportRevokeMessages(Configuration.MESSAGE_TYPE.Report)
    End Sub

    Private Sub BtnRevoke_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnRevoke.Click
        ReportRevokeMessages(Configuration.MESSAGE_TYPE.Revoke)
    End Sub

    Private Sub btnStatistics_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnStatistics.Click
        ' The updater is woken before the dialog opens, so a refresh is requested first.
        statUpdater.wakeUp()
        browserUtil.openStatDialog()
    End Sub

    ''' <summary>results in the opening of a settings window</summary>
    Private Sub btnPluginSettings_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnPluginSettings.Click
        Dim settingsFrm As New PluginSettingsForm(Me)
        settingsFrm.ShowDialog()

    End Sub

    Private Sub BtnSpamato_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnSpamato.Click
        browserUtil.openConfigDialog()
    End Sub

    Private Sub BtnCheckNow_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, _
            ByRef CancelDefault As Boolean) _
            Handles btnCheckNow.Click
        reChecker.wakeUp(True)

    End Sub


#End Region
#Region "Watched Folders Listener configuration"
    Public Shared Property SpamatoFolder() As Outlook.MAPIFolder
        Get
            ' The folder is created lazily. Setting it to Nothing makes the next read call
            ' initSpamatoFolder again.
            If mySpamatoFolder Is Nothing Then
                initSpamatoFolder()
            End If
            Return mySpamatoFolder
        End Get
        Set(ByVal Value As Outlook.MAPIFolder)
            mySpamatoFolder = Value
        End Set
    End Property
    Private Shared mySpamatoFolder As Outlook.MAPIFolder = Nothing

    ''' <summary>Holds references to all watched folders, which are used to monitor 
    ''' the event <seealso cref="Outlook.Items.ItemAdd"/></summary>
    Public Property WatchedFolders() As Outlook.MAPIFolder()
        Get
            ' if needsUpdate, drop references and create new ones...
            If myWatchedFolders_needsUpdate Then

                ' Old listeners are removed before the list is rebuilt, so a folder is never
                ' registered twice.
                If myWatchedFolders IsNot Nothing Then
                    UnregisterAsListener(myWatchedFolders)
                End If
                ' else : nothing to dispose of
                If pluginConfig Is Nothing Then
                    ' we obviously can't do anything without the mapiNameSpace
                    If mapiNameSpace IsNot Nothing Then
                        ' if there is no mapiNamespace, we can save the trouble...
                        myWatchedFolders = New Outlook.MAPIFolder() {mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)}
                        myWatchedFolders_needsUpdate = False
                        RegisterAsListener(myWatchedFolders)
                    Else
                        ' we failed to create a default watch folder, namely the inbox..
                        myWatchedFolders_needsUpdate = True
                        ' needsUpdate stays True, so the next read tries again.
                        Return Nothing
                    End If
                Else
                    ' should be OK. we don't really want to take the risk 2 break the plugin by using pluginConfig if not needed here
                    Dim watchFolders As Object = pluginConfig.GetValue("watchedFolders")
                    ' If no watchedFolders key is stored, only the inbox is watched.
                    If watchFolders Is Nothing Then
                        Dim mapifolder As Outlook.MAPIFolder = GetDefaultWatchFolder()


                        If mapifolder Is Nothing Then
                            myWatchedFolders_needsUpdate = True
                            Return Nothing
                        End If

                        myWatchedFolders = New Outlook.MAPIFolder() {mapifolder}
                        myWatchedFolders_needsUpdate = False
                        RegisterAsListener(myWatchedFolders)
                    Else
                        Dim folderIDs() As String = parseFolderIDs(CType(watchFolders, String))
                        ' IDs that no longer resolve become Nothing entries rather than
                        ' errors.
                        myWatchedFolders = FindFoldersForIDs(folderIDs)
                        myWatchedFolders_needsUpdate = False
                        RegisterAsListener(myWatchedFolders)
                    End If
                End If
            End If
            Return myWatchedFolders
        End Get
        Set(ByVal Value As Outlook.MAPIFolder())
            ' Errors are logged and not rethrown, so a failing save leaves the new folders
            ' registered.
            Try
                UnregisterAsListener(myWatchedFolders)
                myWatchedFolders = Value
                myWatchedFolders_needsUpdate = False
                RegisterAsListener(myWatchedFolders)
                SaveWatchedFoldersToConfigFile(myWatchedFolders)
            Catch ex As Exception
                logAtSpamato(ex.ToString())
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Entry i of myWatchedItems belongs to folder i, and a Nothing folder gives a Nothing
    ''' entry. Holding the Items collections keeps their wrappers alive for the ItemAdd
    ''' listeners.
    ''' </summary>
    Private Sub HoldReferenceToItemsForFolders(ByRef folders() As Outlook.MAPIFolder)
        If folders Is Nothing Then
            myWatchedItems = Nothing
        Else
            Dim itemz(UBound(folders)) As Outlook.Items
            For i = LBound(folders) To UBound(folders)
                If folders(i) IsNot Nothing Then
                    itemz(i) = folders(i).Items
                Else
                    itemz(i) = Nothing
                End If
            Next
            myWatchedItems = itemz
        End If
    End Sub

    Private Sub SaveWatchedFoldersToConfigFile(ByRef folders() As Outlook.MAPIFolder)
        ' A Nothing array leaves the stored value unchanged.
        If folders Is Nothing Then
            Return
        End If
        ' i want a , separated list of folder ids
        Dim re As String = ""
        ' Folders that are Nothing are skipped. Two folders with IDs A and B give "A,B", which
        ' parseFolderIDs splits again.
        For Each fold As Outlook.MAPIFolder In folders
            If fold IsNot Nothing Then
                If Not re.Equals("") Then
                    re &= ","
                End If
                re &= fold.EntryID
            End If
        Next
        pluginConfig.SetValue("watchedFolders", re)
    End Sub
    Private Function parseFolderIDs(ByVal folderList As String) As String()
        If folderList Is Nothing Then
            Return Nothing
        End If
        Return folderList.Split(","c)
    End Function

    Private Function GetDefaultWatchFolder() As Outlook.MAPIFolder
        If mapiNameSpace IsNot Nothing Then
            Return mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        Else
            Return Nothing
        End If
    End Function

    Private Function FindFoldersForIDs(ByVal FolderIDs() As String) As Outlook.MAPIFolder()
        ' Each slot matches the ID at the same index.
        Dim folders(UBound(FolderIDs)) As Outlook.MAPIFolder
        For i = LBound(FolderIDs) To UBound(FolderIDs)
            If mapiNameSpace Is Nothing Then
                folders(i) = Nothing
            Else
                Try
                    folders(i) = mapiNameSpace.GetFolderFromID(FolderIDs(i))
                Catch ex As Exception
                    folders(i) = Nothing
                End Try
            End If
        Next
        Return folders
    End Function


    Private Sub readPositionArgsIfExisting()
        If MyCommandBar Is Nothing Or pluginConfig Is Nothing Then Exit Sub
        Dim tempObj As Object = pluginConfig.GetValue("toolbar.pos")
        ' An error in readPositionArgsIfExisting resumes in SetupToolBar at the next
        ' statement. The remaining position keys are then not applied.
        If tempObj IsNot Nothing Then MyCommandBar.Position = CType(CInt(tempObj), MsoBarPosition)
        tempObj = pluginConfig.GetValue("toolbar.left")
        If tempObj IsNot Nothing Then MyCommandBar.Left = CInt(tempObj)
        tempObj = pluginConfig.GetValue("toolbar.rowindex")
        If tempObj IsNot Nothing Then MyCommandBar.RowIndex = CInt(tempObj)
        tempObj = pluginConfig.GetValue("toolbar.top")
        If tempObj IsNot Nothing Then MyCommandBar.Top = CInt(tempObj)
    End Sub

#End Region

#Region "New mail comes in handling"


    ' this method actually contacts the local spamato server, that is called Spamato as well....
    ' So we need Spamato, Spamato and Spamato...
    ' if typeByte equals REPORT, a MessageReport is sent to the server.
    ' if typeByte equals REVOKE, a MessageRevoke is sent to the server in the first place
    ''' <summary>Reports or revokes a given message and moves it either to Spamato or Inbox</summary>
    Private Sub ReportRevokeOneMessage(ByVal msgType As Configuration.MESSAGE_TYPE, ByRef mail As MapiMail)
        ' I would rather like to talk to the server in 3-way handshakes ;-)

        If connectedToLocalServer Then
            Dim client As New TcpClient
            Dim stream As NetworkStream = Nothing
            ' Every exception is swallowed, and the mail move below runs anyway.
            Try

                client.Connect(Configuration.ServerAddress, Configuration.ServerPort)

                stream = client.GetStream()
                If (stream.CanWrite) Then

                    Dim writebytes As Byte() = XMLMessage.CreateXMLMessageAsBytes(Configuration.MESSAGE_TYPES(msgType), mail)
                    stream.Write(writebytes, 0, writebytes.Length) ' send an additional object
                    XMLMessage.readFrom(stream)

                End If
            Catch ex As Exception
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                    stream = Nothing
                End If

                If client IsNot Nothing Then
                    client.Close()
                    client = Nothing
                End If

            End Try
        Else
            ' Only the server request is skipped here; the move below still runs whether or
            ' not the server was reached.
            MsgBox("Spamato has not started yet. Please try again later in order to report/revoke messages!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Spamato Error")
            ' don't do anything otherwise! we might get into synchronization problems otherwise.
        End If
        ' meanwhile move the mail to spamato/inbox
        SyncLock PooledMailThread.moveLock
            Try
                Dim oOrigMail As Outlook.MailItem = mail.GetOrigMail()
                ' set it to read
                oOrigMail.UnRead = False
                If msgType.Equals(Configuration.MESSAGE_TYPE.Revoke) Then
                    'move to inbox if it is revoked
                    oOrigMail.Move(mapiNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox))
                Else
                    ' move it to spamato if report was successfull
                    If Not DirectCast(oOrigMail.Parent, Outlook.MAPIFolder).Name.Equals("spamato") Then
                        oOrigMail.Move(SpamatoFolder)
                    End If
                End If
            Catch ex As Exception
                logAtSpamato("ReportRevokeOneMessage: Error on move! " + ex.ToString())
            End Try
        End SyncLock
    End Sub
    ''' <summary>old method putting a new mail to the mailchecker</summary>
    Private Sub handleIncomingMail(ByVal item As Object)
        Try
            ' The timestamp is updated for every added item, including non-mail items.
            reChecker.updateLastCheckTimestamp()

            If item.Class = Outlook.OlObjectClass.olMail Then
                ' see if it is checked already
                Dim mailitem As Outlook.MailItem = CType(item, Outlook.MailItem)
                ' Or evaluates both sides, so isCheckedBySpamato runs even for mails that are
                ' already read.
                If (mailitem.UnRead = False) Or (SimpleMailReference.isCheckedBySpamato(mailitem)) Then
                    Return
                End If
                mailChecker.addMail(mailitem)
            Else
                logAtSpamato("[Connect:handleIncomingMail] item is not a mail! Class: " & item.Class)
            End If

        Catch ex As Exception
            logAtSpamato("[Connect:handleIncomingMail] Exception when handling new items: " + ex.ToString())
        End Try


    End Sub
#End Region
#Region "Various Tests and utilities"
    Public Shared Function GetPluginPath(ByVal includeFileName As Boolean) As String
        Dim path As String = System.Windows.Forms.Application.UserAppDataPath
        ' Delete 1.0.0.0 subfolder....
        If Directory.Exists(path) Then
            ' Directory.Delete without the recursive flag throws if the versioned folder is
            ' not empty. The exception reaches the caller; InitSpamato catches it and aborts
            ' initialization.
            Directory.Delete(path)
        End If

        path = path.Substring(0, path.LastIndexOf(IO.Path.DirectorySeparatorChar))
        path &= ".spamato"
        If includeFileName Then
            path &= "\" & "outlook.addon.config"
        End If
        Return path
    End Function

    Public Shared Function GetProgrammPath() As String

        Dim re As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' Left cuts at the last folder separator. "C:\x\a.dll" becomes "C:\x".
        re = Left(re, re.LastIndexOf(IO.Path.DirectorySeparatorChar))
        Return re
    End Function
#End Region
#Region "dead code (or unused for the time being)"
    Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' The latest explorer is tracked, because the WithEvents field watches only one explorer's
    ''' Close.
    ''' </summary>
    Private Sub explorers_NewExplorer(ByVal Explorer As Microsoft.Office.Interop.Outlook.Explorer) Handles explorers.NewExplorer
        Me.explorer = Explorer
    End Sub


    Private Sub explorer_Close() Handles explorer.Close
        If Not pluginConnected Then
            Return
        End If

        ' The add-in shuts down only when the last explorer closes; Explorers still counts the
        ' closing one during its Close. Otherwise it rebinds to the active one.
        If applicationObject.Explorers.Count <= 1 Then
            shutDown()
        Else
            explorer = applicationObject.ActiveExplorer
        End If

    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub


#End Region
#Region "Splashscreen"
    Private Shared Sub showSplash()
        splashScreen = New Splash
        Dim splashThread As New Thread(AddressOf showSplashDialog)
        splashThread.Start()
    End Sub

    Private Shared Sub showSplashDialog()
        If splashScreen IsNot Nothing Then
            splashScreen.ShowDialog()
        End If

    End Sub

    Private Shared Sub hideSplashDialog()
        If splashScreen IsNot Nothing Then
            splashScreen.Visible = False
            splashScreen.Dispose()
        End If
    End Sub

#End Region
#Region "startup: try to connect"
    Public Shared connectedToLocalServer As Boolean = False
    ''' <summary>this method loops for an hour to connect to the local server. It checks periodically
    ''' if it is yet connected, because when it is, the loop will immediatly be exited</summary>
    Private Sub connectToLocalServer()
        Dim newStream As NetworkStream = Nothing
        Dim newClient As TcpClient = Nothing
        ' try for max an hour
        Dim i = 0
        ' i counts milliseconds in steps of 1000, so 3600000 allows 3600 attempts. Each
        ' attempt also spends time connecting, so the real duration exceeds an hour.
        While i < Configuration.MAX_MS_TO_WAIT_FOR_LOCAL_SERVER
            ' i'm not connected. check if the java server is alive
            Try
                newClient = New TcpClient
                newClient.Connect(Configuration.ServerAddress, Configuration.ServerPort)
                newStream = newClient.GetStream
                Dim msg As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Helo))
                Dim writebytes As Byte() = msg.getMessageAsBytes()
                newStream.Write(writebytes, 0, writebytes.Length)
                Dim message As XMLMessage = XMLMessage.readFrom(newStream)

                ' there needs to be a WCH-Response
                If (Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Done)).Equals(message.getMessageType()) Then
                    ' Once the handshake reply arrives, the loop returns. Start is therefore
                    ' called at most once, which a Thread object requires.
                    connectedToLocalServer = True
                    ' As a background thread, it does not keep the process alive.
                    maxSpamSizeRequester.IsBackground = True
                    maxSpamSizeRequester.Start()
                    mailChecker.wakeUp()
                    statUpdater.wakeUp()
                    UserRegistration.registerUser()
                    Return ' end the loop
                End If

            Catch ex As Exception

            Finally
                If newStream IsNot Nothing Then
                    newStream.Close()
                End If
                If newClient IsNot Nothing Then
                    newClient.Close()
                End If
            End Try
            ' something did not work out
            ' sleep for 1 second
            i = i + 1000
            Threading.Thread.Sleep(1000)

        End While
        ' This is reached only after every attempt has failed.
        MsgBox("Cannot connect to the local Spamato server", MsgBoxStyle.ApplicationModal Or MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Fatal Error")
    End Sub
#End Region
#Region "Close down and shutdown"

    ''' <summary>Shuts down the Addin, including closing of threats, frames, whatever, and empties all references. </summary>
    Private Sub shutDown()
        ' Shutdown the whole mess.
        ' Before everything else, try to close all componnents.
        ' the order is: 
        ' localServeconnector
        ' maxSpamSizeRequester
        ' pluginConfig
        ' Collection-References
        ' Toolbar References
        ' shutdown components 
        ' myself

        On Error Resume Next

        ' first: Store position of Toolbar ...
        storeCommandBarPosition()


        ' Under On Error Resume Next each step runs even if an earlier one fails.
        localServerConnector.Abort()
        localServerConnector = Nothing

        maxSpamSizeRequester.Abort()
        maxSpamSizeRequester = Nothing

        ' The toolbar position is stored before this, so this write includes it. pluginConfig
        ' must not be cleared before the write.
        pluginConfig.WriteToFile(GetPluginPath(True))
        pluginConfig = Nothing
        ' try to dispose all references which could possibly still be around...
        myWatchedFolders = Nothing
        myWatchedItems = Nothing

        applicationObject = Nothing

        oCommandBars = Nothing
        MyCommandBar = Nothing

        mapiNameSpace = Nothing
        ' This goes through the property setter. A later read would create the folder again.
        SpamatoFolder = Nothing

        mapiWrapper.shutDown()
        mapiWrapper = Nothing
        explorer = Nothing
        explorers = Nothing

        mailChecker.shutDown()
        mailChecker = Nothing

        reChecker.shutDown()
        reChecker = Nothing
        statUpdater.shutDown()
        statUpdater = Nothing

        UserRegistration.shutDown()

        btnPluginSettings = Nothing
        btnSpamato = Nothing
        btnCheckNow = Nothing
        btnReport = Nothing
        btnRevoke = Nothing
        btnStatistics = Nothing

        splashScreen = Nothing

        ' The server is stopped near the end, so components shutting down before it can still
        ' log to it.
        ShutdownLocalServer()
        localServerProcess = Nothing

        ' Released COM wrappers are finalized now rather than at some later collection.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ' Location of CommandBar

    Private Sub storeCommandBarPosition()
        If pluginConfig Is Nothing Then Exit Sub
        If MyCommandBar IsNot Nothing Then
            With MyCommandBar
                ' These keys are the ones readPositionArgsIfExisting reads on the next start.
                pluginConfig.SetValue("toolbar.left", .Left)
                pluginConfig.SetValue("toolbar.pos", .Position)
                pluginConfig.SetValue("toolbar.rowindex", .RowIndex)
                pluginConfig.SetValue("toolbar.top", .Top)
            End With
        End If
    End Sub
    ''' <summary>Tries to shut down local server. 
    ''' The best thing one can wish, is a shutdown request to the server. The fallback is to 
    ''' kill the process. </summary>
    Private Sub ShutdownLocalServer()
        ' 1 try to connect to the server
        Dim client As New TcpClient

        Try
            client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
            Dim stream As NetworkStream = client.GetStream()

            If (stream.CanWrite) Then
                ' One reply is read before the connection closes, so the request is delivered.
                ' The process is killed if the stream cannot be written or anything throws.
                Dim msg As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Shutdown))
                Dim writebytes As Byte() = msg.getMessageAsBytes
                stream.Write(writebytes, 0, writebytes.Length)
                stream.Flush()
                Dim readbuf As Byte() = New Byte(client.ReceiveBufferSize) {}
                stream.Read(readbuf, 0, client.ReceiveBufferSize)
            Else
                localServerProcess.Kill()
            End If

        Catch ex As Exception
            localServerProcess.Kill()   ' so now that didn't work.
        Finally
            client.Close()
        End Try
    End Sub
    ''' <summary>
    ''' 102400 is 100 * 1024 bytes. It applies until the server reports a value.
    ''' </summary>
    Public Shared maxSpamSize As Integer = 102400
    ''' <summary>this method retrieves the current maxMailSize restriction from the local server</summary>
    Private Sub RequestMaxSpamSize()
        ' try to open a connection to the server...
        Dim client As TcpClient = Nothing
        Dim stream As NetworkStream = Nothing
        Try

            client = New TcpClient
            client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
            stream = client.GetStream()
            ' a size request...
            Dim msg As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.MaxSpamSize))
            Dim writebytes As Byte() = msg.getMessageAsBytes()
            stream.Write(writebytes, 0, writebytes.Length)

            Dim response As XMLMessage = XMLMessage.readFrom(stream)
            ' The reply must carry the same type as the request. Otherwise the current value
            ' is kept.
            If Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.MaxSpamSize).Equals(response.getMessageType()) Then
                ' The server value is in kilobytes: "200" gives 204800. If parsing fails, the
                ' error is logged and the old value is kept.
                maxSpamSize = Int32.Parse(response.getMaxSpamSize()) * 1024
            Else
                logAtSpamato("Something went wrong requesting max spam size!")
            End If

        Catch ex As Exception
            logAtSpamato("ERROR: " + ex.Message())

        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
            If client IsNot Nothing Then
                client.Close()
            End If
        End Try
    End Sub

#End Region
#Region "Logging"
    ''' <summary>
    ''' This is fire-and-forget: no reply is read and all errors are swallowed. It can be called
    ''' from Catch blocks without raising, and messages sent before the server is up are lost.
    ''' </summary>
    Public Shared Sub logAtSpamato(ByVal logText As String)
        Dim stream As NetworkStream = Nothing
        Dim client As TcpClient = Nothing
        Try
            client = New TcpClient
            client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
            stream = client.GetStream

            Dim logMsg As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Log))
            logMsg.setElement("logText", logText)
            Dim writeBytes As Byte() = logMsg.getMessageAsBytes()
            stream.Write(writeBytes, 0, writeBytes.Length)
        Catch ex As Exception

        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
            If client IsNot Nothing Then
                client.Close()
            End If
        End Try

    End Sub
#End Region
End Class
