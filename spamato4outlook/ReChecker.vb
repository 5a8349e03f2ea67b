Imports Outlook = Microsoft.Office.Interop.Outlook
''' <summary>
''' A periodically run thread which checks if mails have been classified differently: it hands
''' the unread mails of the watched folders that are not checked yet to the MailChecker, and checks
''' again those whose check is younger than RECHECK_INTERVAL_TICKS.
''' </summary>
Public Class ReChecker
    Private connectModule As Connect
    Private thread As Threading.Thread
    Private alive As Boolean = True
    Private forced As Boolean = False
    Private lastCheckTimestamp As Long = Now.Ticks
    ''' <summary>The ReChecker's own worker for rerequests, made at the first pass.</summary>
    Private worker As PooledMailThread

    Public Sub New(ByVal connectInstance As Connect)
        connectModule = connectInstance
        thread = New Threading.Thread(AddressOf run)
        thread.IsBackground = True
        thread.Priority = Threading.ThreadPriority.BelowNormal
        thread.Start()
    End Sub

    ''' <summary>An item has arrived: the next timed pass waits until the folders are quiet.</summary>
    Public Sub updateLastCheckTimestamp()
        lastCheckTimestamp = Now.Ticks
    End Sub

    Private Sub run()
        ' This first read registers the listeners of the watched folders.
        Dim folders() As Outlook.MAPIFolder = connectModule.WatchedFolders
        While alive
            Try
                Threading.Thread.Sleep(Configuration.CHECK_INTERVAL_MS)
            Catch e As Threading.ThreadInterruptedException
            End Try
            If alive AndAlso Connect.connectedToLocalServer AndAlso (forced OrElse Now.Ticks - lastCheckTimestamp > Configuration.CHECK_INTERVAL_TICKS) Then
                forced = False
                Try
                    checkWatchedFolders()
                Catch e As Exception
                    Connect.logAtSpamato("[ReChecker:run] " & e.ToString)
                End Try
            End If
        End While
    End Sub

    Private Sub checkWatchedFolders()
        Dim folders() As Outlook.MAPIFolder = connectModule.WatchedFolders
        If folders Is Nothing Then Return
        For Each folder As Outlook.MAPIFolder In folders
            If folder Is Nothing Then Continue For
            For Each item As Object In folder.Items
                If Not alive Then Return
                If TypeOf item Is Outlook.MailItem AndAlso CType(item, Outlook.MailItem).UnRead Then
                    Dim mail As Outlook.MailItem = CType(item, Outlook.MailItem)
                    Dim checkTime As Object = SimpleMailReference.getCheckTime(mail)
                    If checkTime Is Nothing Then
                        Connect.mailChecker.addMail(mail)
                    ElseIf Now.Ticks - CDate(checkTime).Ticks < Configuration.RECHECK_INTERVAL_TICKS Then
                        recheck(mail)
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub recheck(ByVal mail As Outlook.MailItem)
        If worker Is Nothing Then worker = New PooledMailThread(Connect.mailChecker)
        While alive And Not worker.available
            Try
                Threading.Thread.Sleep(100)
            Catch e As Threading.ThreadInterruptedException
            End Try
        End While
        If alive Then worker.checkMail(New SimpleMailReference(mail, False))
    End Sub

    ''' <summary>Cuts the wait short; with force the pass is made whatever the time.</summary>
    Public Sub wakeUp(ByVal force As Boolean)
        forced = forced Or force
        thread.Interrupt()
    End Sub

    Public Sub shutDown()
        alive = False
        thread.Interrupt()
        If worker IsNot Nothing Then worker.stopThread()
    End Sub
End Class
