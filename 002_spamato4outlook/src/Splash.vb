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

    ''' <summary>Shows nothing when the window was disposed before its thread got here.</summary>
    Public Shadows Function ShowDialog() As DialogResult
        SyncLock gate
            If IsDisposed Then Return DialogResult.None
            CreateHandle()
        End SyncLock
        Return MyBase.ShowDialog()
    End Function

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        If InvokeRequired Then
            Invoke(New Action(Of Boolean)(AddressOf SetVisibleCore), value)
        Else
            SyncLock gate
                MyBase.SetVisibleCore(value)
            End SyncLock
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso InvokeRequired Then
            Invoke(New Action(Of Boolean)(AddressOf Dispose), disposing)
        Else
            SyncLock gate
                MyBase.Dispose(disposing)
            End SyncLock
        End If
    End Sub
End Class
