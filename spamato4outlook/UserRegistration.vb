''' <summary>
''' Tells the local server the user's mail address, as soon as MAPI gives it.
''' </summary>
Public Class UserRegistration
    Private Shared thread As Threading.Thread
    ''' <summary>
    ''' Shared by all calls: registerUser replaces the thread reference, so shutDown interrupts only
    ''' the latest thread, while alive stops every running one at its next check.
    ''' </summary>
    Private Shared alive As Boolean

    Public Shared Sub registerUser()
        alive = True
        thread = New Threading.Thread(AddressOf register)
        thread.IsBackground = True
        thread.Priority = Threading.ThreadPriority.BelowNormal
        thread.Start()
    End Sub

    ''' <summary>Asks for the address every USERNAME_WAIT_MS, for at most MAX_USERNAME_CHECK_TICKS.</summary>
    Private Shared Sub register()
        Dim started As Long = Now.Ticks
        ' Ticks are 100 ns units; once the elapsed time passes MAX_USERNAME_CHECK_TICKS the loop
        ' gives up without logging.
        While alive And Now.Ticks - started <= Configuration.MAX_USERNAME_CHECK_TICKS
            Try
                Dim address As String = Connect.mapiWrapper.GetMainEMailAddress()
                ' Nothing means MAPI has no address yet, so the thread sleeps and asks again.
                If address IsNot Nothing Then
                    Dim msg As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.UserMailAddress))
                    msg.setElement(Configuration.USER_MAIL_ADDRESS_ELEMENT, address)
                    msg.sendToServer()
                    ' The server's reply is not examined; one send ends the registration.
                    Return
                End If
                ' An interrupt from shutDown ends this sleep, and the empty Catch leads back to
                ' the While, which then stops on alive.
                Threading.Thread.Sleep(Configuration.USERNAME_WAIT_MS)
            Catch e As Threading.ThreadInterruptedException
            Catch e As Exception
                ' Any other failure, a failed send included, is logged and ends the thread without
                ' a retry.
                Connect.logAtSpamato("[UserRegistration:register] " & e.Message)
                Return
            End Try
        End While
    End Sub

    Public Shared Sub shutDown()
        alive = False
        If thread IsNot Nothing Then thread.Interrupt()
    End Sub
End Class
