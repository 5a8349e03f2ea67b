' Runs one pooled spam-check worker. A background thread at below-normal priority idles in
' one-second sleeps until it is given a mail reference. It then sends that message to the
' configured server over TCP and moves it to the Spamato folder if the answer is spam. The public
' checkMail marks the worker busy, stores the reference and interrupts the sleep so the work
' starts at once. After each check, even a failed one, the worker clears the reference, marks
' itself free and wakes the owning checker.
Imports Extensibility
Imports System.Threading
Imports System.Net.Sockets
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualBasic.ControlChars

Public Class PooledMailThread

    Private checker As MailChecker
    Private workerThread As Thread
    Private mail As SimpleMailReference
    Private busy As Boolean = False
    Private alive As Boolean = True
    Public Shared moveLock As New Object

    Sub New(ByRef mailChecker As MailChecker)
        Me.checker = mailChecker
        workerThread = New Thread(New ThreadStart(AddressOf waitForMail))
        workerThread.IsBackground = True
        workerThread.Priority = ThreadPriority.BelowNormal
        workerThread.Start()
    End Sub

    Private Sub waitForMail()

        While alive
            If (mail IsNot Nothing) Then
                Try
                    checkMail()
                Catch ex As Exception
                    Connect.logAtSpamato("[PooledMailThread:WaitForMail] " + ex.Message)
                    Connect.logAtSpamato(ex.StackTrace)
                Finally
                    ' This runs even when the check throws, so a failed check still frees the
                    ' worker. Busy is cleared before the checker is woken, so the checker sees
                    ' this worker as available.
                    mail = Nothing
                    setBusy(False)
                    checker.wakeUp()
                End Try
            Else
                Try
                    ' An Interrupt from checkMail or stopThread ends this sleep early with an
                    ' exception. The exception is swallowed, so the loop re-tests mail and alive
                    ' at once.
                    Thread.Sleep(1000)
                Catch ex As Exception
                End Try
            End If
        End While

    End Sub

    Public Sub checkMail(ByRef mail As SimpleMailReference)
        ' Busy is set first, so isBusy and available report the worker as taken from here until
        ' the worker thread clears the flag.
        setBusy(True)
        Me.mail = mail
        Me.workerThread.Interrupt()
    End Sub

    Private Sub checkMail()
        Dim mapiMessage As MapiMail
        Dim networkStream As NetworkStream

        If alive Then
            Dim tcpClient As New TcpClient
            Try
                tcpClient.Connect(Configuration.ServerAddress, Configuration.ServerPort)
                networkStream = tcpClient.GetStream()
                If (networkStream.CanWrite And networkStream.CanRead) Then
                    Dim messageType As String
                    ' The first check of a message sends a Request, and later checks of the same
                    ' reference send a Rerequest.
                    If (mail.isFirstCheck()) Then
                        messageType = Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Request)
                    Else
                        messageType = Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Rerequest)
                    End If
                    Dim outlookMail As Outlook.MailItem = SimpleMailReference.getOriginalMail(mail)

                    mapiMessage = SimpleMailReference.getMapiMail(outlookMail)
                    Dim requestMessage As Byte() = XMLMessage.CreateXMLMessageAsBytes(messageType, mapiMessage)
                    networkStream.Write(requestMessage, 0, requestMessage.Length)
                    ' The message is disposed as soon as the request bytes are written. It is then
                    ' cleared so the Finally block does not dispose it a second time.
                    mapiMessage.Dispose()
                    mapiMessage = Nothing

                    Dim responseMessage As XMLMessage = XMLMessage.readFrom(networkStream)
                    ' Only a RequestAnswer reply is acted on, and any other reply type leaves the
                    ' message where it is.
                    If (Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.RequestAnswer).Equals(responseMessage.getMessageType)) Then
                        Dim folder As Outlook.MAPIFolder = CType(outlookMail.Parent, Outlook.MAPIFolder)
                        ' The message is moved only if it is still unread, still in the folder
                        ' recorded in the reference, and the result is exactly "spam". A mail the
                        ' user has already opened or moved elsewhere stays put.
                        If (Not outlookMail Is Nothing And outlookMail.UnRead And mail.getFolderID.Equals(folder.EntryID) AndAlso "spam".Equals(responseMessage.getResult)) Then
                            moveMessage()
                        End If
                    End If
                End If
            Catch ex As Exception
                Connect.logAtSpamato("[PooledMailThread:checkMail] " + ex.Message)
                Connect.logAtSpamato(ex.StackTrace)
            Finally
                ' If Connect throws, no stream was obtained and this is still Nothing, so only the
                ' client gets closed.
                If (networkStream IsNot Nothing) Then
                    networkStream.Close()
                    networkStream = Nothing
                End If
                If (tcpClient IsNot Nothing) Then
                    tcpClient.Close()
                    tcpClient = Nothing
                End If
                If (mapiMessage IsNot Nothing) Then
                    mapiMessage.Dispose()
                    mapiMessage = Nothing
                End If
            End Try
        End If
    End Sub

    Private Sub moveMessage()
        If alive Then
            ' The shared lock keeps pooled threads from moving mail at the same time.
            SyncLock PooledMailThread.moveLock
                Try
                    Dim outlookMail As Outlook.MailItem = SimpleMailReference.getOriginalMail(mail)
                    If outlookMail Is Nothing Then
                        Exit Sub
                    End If
                    outlookMail.UnRead = False
                    ' Move returns the moved message. It was marked read before the move and is
                    ' marked unread again here.
                    Dim newMail As Outlook.MailItem = outlookMail.Move(Connect.SpamatoFolder)
                    newMail.UnRead = True
                Catch ex As Exception
                    Connect.logAtSpamato("[PooledMailThread:moveMessage] " + ex.Message)
                    Connect.logAtSpamato(ex.ToString)
                End Try
            End SyncLock
        End If
    End Sub

    Private Sub setBusy(ByVal busy As Boolean)
        Me.busy = busy
    End Sub

    Public Function isBusy()
        Return Me.busy
    End Function

    Public ReadOnly Property available() As Boolean
        Get
            Return Not Me.busy
        End Get
    End Property

    Public Sub stopThread()
        ' Clearing alive stops the loop and makes checkMail and moveMessage skip their work. The
        ' interrupt wakes a sleeping worker so it exits without waiting out the second.
        Me.alive = False
        Me.workerThread.Interrupt()
    End Sub

End Class
