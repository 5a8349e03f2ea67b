''' <summary>
''' The start-up window. It is shown modally on a thread of its own and hidden and disposed from
''' the add-in's thread: both are passed to the thread that shows it.
''' </summary>
Public Class Splash
    Inherits Form
    Private gate As New Object

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        BackColor = Color.White
        ClientSize = New Size(320, 100)
        Dim title As New Label
        title.Text = "Spamato" & vbCrLf & "Version " & Configuration.Version
        title.Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)
        title.TextAlign = ContentAlignment.MiddleCenter
        title.Dock = DockStyle.Fill
        Controls.Add(title)
    End Sub

    ''' <summary>Shows nothing when the window was disposed before its thread got here, and
    ''' disposes the window once its dialog ends.</summary>
    Public Shadows Function ShowDialog() As DialogResult
        SyncLock gate
            If IsDisposed Then Return DialogResult.None
            CreateHandle()
        End SyncLock
        Dim result As DialogResult = MyBase.ShowDialog()
        Dispose()
        Return result
    End Function

    ''' <summary>From another thread, this is passed on to the window's thread without waiting.</summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        SyncLock gate
            If IsDisposed Then Return
            If Not InvokeRequired Then
                MyBase.SetVisibleCore(value)
            Else
                PassOn(New Action(Of Boolean)(AddressOf SetVisibleCore), value)
            End If
        End SyncLock
    End Sub

    ''' <summary>From another thread, this closes the dialog, and the window's thread disposes it;
    ''' a window without a dialog running is disposed at once.</summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        SyncLock gate
            If disposing AndAlso InvokeRequired AndAlso PassOn(New Action(AddressOf Close)) Then Return
            MyBase.Dispose(disposing)
        End SyncLock
    End Sub

    ''' <summary>Posts the call to the window's thread; False when its window is already gone.</summary>
    Private Function PassOn(ByVal method As [Delegate], ByVal ParamArray args() As Object) As Boolean
        If Not IsHandleCreated Then Return False
        Try
            BeginInvoke(method, args)
            Return True
        Catch e As InvalidOperationException
            Return False
        End Try
    End Function
End Class
