Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The add-in in its host, joined as Outlook joins it: the Outlook stand-in with one open explorer,
''' Connect's OnConnection and OnStartupComplete, and the spamato.exe stand-in beside the add-in.
''' </summary>
Public Class AddIn
    Implements IDisposable
    Public ReadOnly App As New Outlook.Application("You@Example.org")
    Public ReadOnly Plugin As New Connect
    Public Shared ReadOnly ConfigFolder As String = Connect.GetPluginPath(False)

    ''' <summary>A new config, past the first-start dialog, and the server's largest spam size.</summary>
    Public Shared Sub Reset(Optional ByVal maxSpamSizeKB As Integer = 100)
        If Directory.Exists(ConfigFolder) Then Directory.Delete(ConfigFolder, True)
        Dim settings As New Settings(Connect.GetPluginPath(True))
        settings.SetValue(Configuration.KEY_FIRST_START_FINISHED, "true")
        settings.WriteToFile(Connect.GetPluginPath(True))
        File.WriteAllText(Path.Combine(ConfigFolder, "spamato.properties"), "maxSpamSize=" & maxSpamSizeKB)
    End Sub

    ''' <summary>A server of the test's own, started as the add-in starts its spamato.exe.</summary>
    Public Shared Sub StartServer()
        Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "spamato.exe"), """" & ConfigFolder & """")
    End Sub

    ''' <summary>Starts the add-in; what is given meanwhile runs before it is connected to its server.</summary>
    Public Sub Start(Optional ByVal meanwhile As Action = Nothing)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Connect.connectedToLocalServer = False
        Dim custom As Array = New Object() {}
        Plugin.OnConnection(App, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        Plugin.OnStartupComplete(custom)
        If meanwhile IsNot Nothing Then meanwhile()
        WaitFor(Function() Connect.connectedToLocalServer)
    End Sub

    Public Function Folder(ByVal name As String) As Outlook.MAPIFolder
        Return App.GetNamespace("MAPI").AllFolders().Find(Function(f) f.Name = name)
    End Function

    Public Function Deliver(ByVal subject As String, ByVal body As String, Optional ByVal folderName As String = "Inbox") As Outlook.MailItem
        Return Folder(folderName).Deliver("From: Sender <sender@example.org>" & vbCrLf & "To: you@example.org" & vbCrLf & "Subject: " & subject & vbCrLf & vbCrLf & body)
    End Function

    Public Sub SelectMails(ByVal ParamArray mails As Outlook.MailItem())
        App.ActiveExplorer.ClearSelection()
        For Each mail As Outlook.MailItem In mails
            App.ActiveExplorer.AddToSelection(mail)
        Next
    End Sub

    Public ReadOnly Property Toolbar As CommandBar
        Get
            Return App.ActiveExplorer.CommandBars("SPAMATO")
        End Get
    End Property

    Public Function Button(ByVal tag As String) As CommandBarButton
        For Each control As CommandBarControl In Toolbar.Controls
            If TypeOf control Is CommandBarPopup Then
                For Each inner As CommandBarControl In CType(control, CommandBarPopup).Controls
                    If inner.Tag = tag Then Return CType(inner, CommandBarButton)
                Next
            ElseIf control.Tag = tag Then
                Return CType(control, CommandBarButton)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>What another user of the collaborative filter does: reports a content as spam.</summary>
    Public Shared Sub ReportElsewhere(ByVal subject As String, ByVal body As String)
        Dim message As New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.Report))
        message.setElement("Subject", subject)
        message.setElement("PlainTextBody", body)
        Assert.Equal("ok", message.sendToServer().getResult())
    End Sub

    ''' <summary>The server's "#checked/#spam/#reported".</summary>
    Public Shared Function Stats() As String
        Return New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.GetStats)).sendToServer().getShortStats()
    End Function

    ''' <summary>The port of the server's web console, as the server gives it.</summary>
    Public Shared Function ConsolePort() As String
        Return New XMLMessage(Configuration.MESSAGE_TYPES(Configuration.MESSAGE_TYPE.ConfigPortRequest)).sendToServer().getConfigPort()
    End Function

    Public Shared Function ServerIsUp() As Boolean
        Try
            Using client As New TcpClient
                client.Connect(Configuration.ServerAddress, Configuration.ServerPort)
            End Using
            Return True
        Catch e As SocketException
            Return False
        End Try
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim until As DateTime = Now.AddSeconds(seconds)
        While Not condition() And Now < until
            Thread.Sleep(100)
        End While
        Assert.True(condition(), "waited " & seconds & " s in vain")
    End Sub

    ''' <summary>The open window of that kind, once it is there.</summary>
    Public Shared Function WaitForForm(ByVal fits As Func(Of Form, Boolean)) As Form
        Dim found As Form = Nothing
        WaitFor(Function()
                    found = Application.OpenForms.Cast(Of Form)().FirstOrDefault(fits)
                    Return found IsNot Nothing
                End Function)
        Return found
    End Function

    ''' <summary>The user closes the last explorer; the add-in shuts down and so does the server.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If App.Explorers.Count > 0 Then App.ActiveExplorer.CloseWindow()
        WaitFor(Function() Not ServerIsUp())
        For Each browser As Form In Application.OpenForms.OfType(Of SettingsBrowser)().ToList()
            browser.Dispose()
        Next
    End Sub
End Class
