''' <summary>The add-in's internal browser window, for the server's web console.</summary>
Public Class SettingsBrowser
    Inherits Form
    Private browser As New WebBrowser

    Public Sub New()
        Text = "Spamato"
        ClientSize = New Size(800, 600)
        browser.Dock = DockStyle.Fill
        Controls.Add(browser)
    End Sub

    Public Sub setURL(ByVal url As String)
        Text = "Spamato - " & url
        browser.Navigate(url)
    End Sub
End Class
