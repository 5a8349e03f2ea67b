' Queues incoming Outlook mails for checking and hands them to a fixed pool of PooledMailThread
' workers. addMail skips a mail that SimpleMailReference reports as already checked, and flags and
' saves any other. It then dispatches the mail at once to a free worker or appends it to
' mailsToCheck. A background thread running checkMails drains that queue about once a second, or
' sooner when wakeUp interrupts its sleep. Both paths touch the queue and the pool only under
' lockObject, and shutDown clears alive so the loop and later addMail calls stop.
Option Compare Text
Option Explicit On
Imports Outlook = Microsoft.Office.Interop.Outlook
Public Class MailChecker
    ''' <summary>
    ''' Filled once in New and never changed afterwards, so the number of mails in flight is capped
    ''' at CONCURRENT_CHECKS.
    ''' </summary>
    Private threadPool As New ArrayList
    ''' <summary>
    ''' FIFO of SimpleMailReference: index 0 is the oldest, which getMail takes first.
    ''' </summary>
    Private mailsToCheck As New ArrayList
    Private thread As Threading.Thread
    Private alive As Boolean = True
    Private lockObject As Object = New Object()

    Public Sub New()
        ' The pool size is fixed at CONCURRENT_CHECKS. When no worker is available, mails wait in
        ' mailsToCheck.
        For i As Integer = 1 To Configuration.CONCURRENT_CHECKS
            Dim pmt As New PooledMailThread(Me)
            threadPool.Add(pmt)
        Next

        thread = New Threading.Thread(AddressOf checkMails)
        thread.IsBackground = True
        thread.Priority = Threading.ThreadPriority.BelowNormal
        thread.Start()
    End Sub

    Public Sub addMail(ByRef mail As Outlook.MailItem)
        If Not alive Then Return
        Try
            ' The flag is set before the size test, so an oversized mail is still marked and is
            ' skipped again on any later addMail.
            If SimpleMailReference.isCheckedBySpamato(mail) Then Return
            SimpleMailReference.markCheckedBySpamato(mail)
            SimpleMailReference.saveMail(mail)

            If mail.Size <= Connect.maxSpamSize Then
                SyncLock lockObject
                    Dim smr As SimpleMailReference = New SimpleMailReference(mail, True)
                    ' While not connected, a mail is queued even if a worker is free; checkMails
                    ' dispatches it once the connection is up.
                    If Connect.connectedToLocalServer Then
                        Dim pmt As PooledMailThread = getAvailableThread()
                        If pmt Is Nothing Then
                            mailsToCheck.Add(smr)
                        Else
                            pmt.checkMail(smr)
                        End If
                    Else
                        mailsToCheck.Add(smr)
                    End If
                End SyncLock
            End If
        Catch e As Exception
            Connect.logAtSpamato("[MailChecker:addMail] " & e.Message)
            Connect.logAtSpamato(e.StackTrace)
        End Try
        ' Runs even when the mail was skipped or failed; interrupting the loop's sleep makes it
        ' dispatch queued mails without waiting out the second.
        wakeUp()
    End Sub

    Private Sub checkMails()

        While alive
            ' An Interrupt that arrives while this thread is blocked on SyncLock or is not yet
            ' sleeping raises ThreadInterruptedException at the next wait, which this empty catch
            ' absorbs so the loop just runs another pass.
            Try
                SyncLock lockObject
                    Try
                        Dim nothingLeft As Boolean = False
                        ' Once connected to the server, dispatches queued mails oldest first until
                        ' the queue is empty or no worker is free. The rest wait for the next pass.
                        While Not nothingLeft And alive And Connect.connectedToLocalServer
                            Dim pmt As PooledMailThread = getAvailableThread()
                            If pmt IsNot Nothing Then
                                Dim smr As SimpleMailReference = getMail()
                                If smr Is Nothing Then
                                    nothingLeft = True
                                Else
                                    pmt.checkMail(smr)
                                End If
                            Else
                                nothingLeft = True
                            End If
                        End While
                    Catch e As Exception
                        Connect.logAtSpamato("[MailChecker:checkMails] " & e.Message)
                        Connect.logAtSpamato(e.StackTrace)
                    End Try
                End SyncLock
            Catch e As Exception

            End Try

            ' Skipping the sleep after shutDown lets the thread exit at once; an interrupted Sleep
            ' throws and is ignored, ending the wait early.
            If alive Then
                Try
                    Threading.Thread.Sleep(1000)
                Catch e As Exception

                End Try
            End If

        End While

    End Sub

    ''' <summary>
    ''' Scans in pool order and returns the first worker whose available flag is set, or Nothing
    ''' when all are busy.
    ''' </summary>
    Private Function getAvailableThread() As PooledMailThread
        For Each pmt As PooledMailThread In threadPool
            If pmt.available Then Return pmt
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes and returns the oldest queued mail, or Nothing when the queue is empty; callers hold
    ''' lockObject.
    ''' </summary>
    Private Function getMail() As SimpleMailReference
        If mailsToCheck.Count = 0 Then Return Nothing
        Dim smr As SimpleMailReference = mailsToCheck(0)
        mailsToCheck.RemoveAt(0)
        Return smr
    End Function


    Public Sub wakeUp()
        Try
            thread.Interrupt()
        Catch e As Exception
            Connect.logAtSpamato("[MailChecker:wakeUp] " & e.Message)
            Connect.logAtSpamato(e.StackTrace)
        End Try
    End Sub

    Public Sub shutDown()
        alive = False
        wakeUp()
    End Sub

End Class
