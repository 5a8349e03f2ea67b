Imports Microsoft.Office.Core
''' <summary>
''' Another regularily working thread which retrieves the current user's statistics and shows
''' them as the button's caption: "#checked/#spam/#reported".
''' </summary>
Public Class StatisticUpdater
    ''' <summary>
    ''' Its Caption is written from this class's background thread, not from the thread that created
    ''' the button.
    ''' </summary>
    Private button As CommandBarButton
    Private thread As Threading.Thread
    Private alive As Boolean = True

    Public Sub New(ByVal button As CommandBarButton)
        Me.button = button
        thread = New Threading.Thread(AddressOf run)
        thread.IsBackground = True
        thread.Priority = Threading.ThreadPriority.BelowNormal
        thread.Start()
    End Sub

    ''' <summary>
    ''' The update runs before the sleep, so the caption is filled right after start-up; an
    ''' interrupt that lands while no sleep is running ends the next sleep at once.
    ''' </summary>
    Private Sub run()
        While alive
            If Connect.connectedToLocalServer Then updateStatistics()
            Try
                Threading.Thread.Sleep(Configuration.STAT_UPDATE_INTERVAL_MS)
            Catch e As Threading.ThreadInterruptedException
            End Try
        End While
    End Sub

    Private Sub updateStatistics()
        Try
            Dim request As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.GetStats))
            Dim answer As XMLMessage = request.sendToServer()
            ' A reply of any other type leaves the caption as it was.
            If Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.ShortStatsAnswer).Equals(answer.getMessageType()) Then
                button.Caption = answer.getShortStats()
            End If
        Catch e As Exception
            Connect.logAtSpamato("[StatisticUpdater:updateStatistics] " & e.Message)
        End Try
    End Sub

    Public Sub wakeUp()
        thread.Interrupt()
    End Sub

    Public Sub shutDown()
        ' alive is cleared before the interrupt, so the woken loop sees it and ends instead of
        ' running another update.
        alive = False
        thread.Interrupt()
    End Sub
End Class
