' Opens web pages either in a reusable SettingsBrowser window or in the system's default browser,
' chosen by the "browser" setting. showDialog first asks the local Spamato server over TCP for the
' web console's port, then builds an http URL on the server address and passes it to showURL. The
' port starts at 8574 and is queried whenever portChecked is False. The SettingsBrowser instance
' is kept between calls so an open window is reused.
Imports Microsoft.Win32
Imports System.Net.Sockets
Public Class BrowserUtil
    Private settings As Settings
    Private settingsBrowser As SettingsBrowser
    Private portChecked As Boolean = False
    Private port As Integer = 8574
    Public Sub New(ByRef settings As Settings)
        Me.settings = settings
    End Sub

    ''' <summary>
    ''' Reads the HTTP open command from the registry, lowercases it, strips quotes and cuts after
    ''' ".exe"; e.g. "C:\x\b.exe" -- "%1" becomes c:\x\b.exe -- %1, then c:\x\b.exe. Errors are not
    ''' caught here, so they reach the caller.
    ''' </summary>
    Protected Shared Function getDefaultBrowser() As String
        Dim browserName As String = "iexplore.exe"
        Dim key As RegistryKey = Nothing

        Try
            key = Registry.ClassesRoot.OpenSubKey("HTTP\shell\open\command", False)

            'trim off quotes

            browserName = key.GetValue(Nothing).ToString().ToLower().Replace("""", "")
            If Not browserName.ToLower().EndsWith("exe") Then
                browserName = browserName.Substring(0, browserName.ToLower().LastIndexOf(".exe") + 4)
            End If
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        getDefaultBrowser = browserName
    End Function

    Public Sub showURLIE(ByVal url As String)
        If settingsBrowser Is Nothing Then
            'IE is the first time used in this addin session: create window and set url
            settingsBrowser = New SettingsBrowser
        ElseIf Not settingsBrowser.Visible() Then
            'IE was used before in this addin session but user closed the window
            'this forces reload of URL (netting two opened windows)
            settingsBrowser.Close()
            settingsBrowser = New SettingsBrowser
        Else
            'window is open: just push it to front
        End If
        ' The URL is set on every path, so a window already on screen also navigates to the new
        ' address.
        settingsBrowser.setURL(url)
        settingsBrowser.Show()
        settingsBrowser.BringToFront()
    End Sub

    Public Sub showURLSystem(ByVal url As String)
        Try
            Dim proc As New System.Diagnostics.Process
            ' Any failure, registry lookup included, is swallowed, so nothing opens and no error
            ' is shown.
            proc.StartInfo.FileName = getDefaultBrowser()
            proc.StartInfo.Arguments = url
            proc.Start()
        Catch ex As Exception
            'well.....
        End Try
    End Sub
    Public Sub showURL(ByVal url As String)
        Dim browser As String = settings.GetValue("browser")
        ' A missing setting falls back to the internal window, and so does any value other than
        ' exactly "system" (a case-sensitive comparison).
        If browser Is Nothing Then
            browser = "internal"
        End If
        Try
            If "system".Equals(browser) Then
                showURLSystem(url)
            Else
                showURLIE(url)
            End If
        Catch ex As Exception
            'no luck on this
        End Try
    End Sub

    Protected Sub showDialog(ByVal url As String)
        ' Without a server connection nothing is shown, not even with the default port.
        If Not Connect.connectedToLocalServer Then
            Exit Sub 'no connection
        End If
        If Not portChecked Then
            'ask the server for the webconsole's port
            Dim stream As NetworkStream = Nothing
            Dim client As TcpClient = Nothing
            Try
                client = New TcpClient()
                client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
                stream = client.GetStream()
                If stream.CanWrite And stream.CanRead Then
                    ' Message names come from MESSAGE_TYPES indexed by the enum: ConfigPortRequest
                    ' is 14, giving "configportrequest", and the answer must be
                    ' "configportanswer".
                    Dim helo As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.ConfigPortRequest))
                    'send HELO msg
                    Dim outBa As Byte() = helo.getMessageAsBytes()
                    stream.Write(outBa, 0, outBa.Length())
                    Dim answer As XMLMessage = XMLMessage.readFrom(stream)
                    If Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.ConfigPortAnswer).Equals(answer.getMessageType()) Then
                        ' On any other answer type or an exception, port keeps its previous value.
                        port = CInt(answer.getConfigPort())
                    End If
                End If
            Catch e As Exception
                'well good pleasure to try
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
                If Not client Is Nothing Then
                    client.Close()
                End If
            End Try
        End If
        showURL("http://" + Configuration.ServerAddress + ":" + CStr(port) + "/" + url)
    End Sub
    ''' <summary>
    ''' Both this and openStatDialog pass an empty path, so both open the console root.
    ''' </summary>
    Public Sub openConfigDialog()
        showDialog("")
    End Sub
    Public Sub openStatDialog()
        showDialog("")
    End Sub
End Class
