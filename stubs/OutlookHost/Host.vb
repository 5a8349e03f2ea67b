' Stand-in for Outlook as the program that loads the add-in. It builds the Outlook stand-in with
' one open explorer, connects the add-in as Outlook does and runs a WinForms message loop on its
' main thread. Typed commands on standard input do what a user does in Outlook:
'   deliver FILE         the RFC 822 message in FILE comes into the Inbox, unread
'   folders              each folder with its mails: number, unread or read, subject
'   select FOLDER N...   selects those mails of the folder in the explorer
'   click TAG            presses the toolbar button with that Tag
'   toolbar              the SPAMATO toolbar's controls with their captions
'   quit                 closes the explorer (the add-in shuts down) and exits
' Argument: the mailbox owner's address (USER@localhost when none is given).
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook

Module Host
    Private app As Outlook.Application
    Private mapi As Outlook.NameSpace
    Private invoker As New Control

    <STAThread>
    Sub Main(ByVal args As String())
        app = New Outlook.Application(If(args.Length > 0, args(0), "USER@localhost"))
        mapi = app.GetNamespace("MAPI")
        invoker.CreateControl()
        Dim handle As IntPtr = invoker.Handle
        Dim addIn As New spamato4outlook.Connect
        Dim custom As Array = New Object() {}
        addIn.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
        addIn.OnStartupComplete(custom)
        Dim input As New Thread(AddressOf ReadCommands)
        input.IsBackground = True
        input.Start()
        Application.Run()
    End Sub

    Private Sub ReadCommands()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim command As String = line.Trim()
            If command <> "" Then invoker.Invoke(New Action(Sub() RunCommand(command)))
            line = Console.ReadLine()
        End While
        invoker.Invoke(New Action(AddressOf Quit))
    End Sub

    Private Sub RunCommand(ByVal line As String)
        Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Try
            Select Case words(0)
                Case "deliver"
                    Dim mail As Outlook.MailItem = mapi.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox).Deliver(File.ReadAllText(line.Substring(8).Trim()))
                    Console.WriteLine("delivered: " & mail.Subject)
                Case "folders"
                    For Each folder As Outlook.MAPIFolder In mapi.AllFolders()
                        Console.WriteLine(folder.FolderPath)
                        Dim n As Integer = 0
                        For Each mail As Outlook.MailItem In folder.Items
                            n += 1
                            Console.WriteLine("  " & n & " " & If(mail.UnRead, "unread", "read") & " " & mail.Subject)
                        Next
                    Next
                Case "select"
                    Dim folder As Outlook.MAPIFolder = mapi.AllFolders().Find(Function(f) f.Name = words(1))
                    app.ActiveExplorer.ClearSelection()
                    For i As Integer = 2 To words.Length - 1
                        app.ActiveExplorer.AddToSelection(folder.Items(CInt(words(i))))
                    Next
                    Console.WriteLine("selected: " & app.ActiveExplorer.Selection.Count)
                Case "click"
                    Dim button As CommandBarButton = FindButton(app.ActiveExplorer.CommandBars("SPAMATO").Controls, words(1))
                    button.Execute()
                    Console.WriteLine("clicked: " & button.Caption)
                Case "toolbar"
                    ListControls(app.ActiveExplorer.CommandBars("SPAMATO").Controls, "")
                Case Else
                    Console.WriteLine("unknown command: " & words(0))
            End Select
        Catch e As Exception
            Console.WriteLine("error: " & e.Message)
        End Try
    End Sub

    Private Function FindButton(ByVal controls As CommandBarControls, ByVal tag As String) As CommandBarButton
        For Each control As CommandBarControl In controls
            If TypeOf control Is CommandBarPopup Then
                Dim inner As CommandBarButton = FindButton(CType(control, CommandBarPopup).Controls, tag)
                If inner IsNot Nothing Then Return inner
            ElseIf control.Tag = tag Then
                Return CType(control, CommandBarButton)
            End If
        Next
        Return Nothing
    End Function

    Private Sub ListControls(ByVal controls As CommandBarControls, ByVal indent As String)
        For Each control As CommandBarControl In controls
            Console.WriteLine(indent & "[" & control.Tag & "] " & control.Caption)
            If TypeOf control Is CommandBarPopup Then ListControls(CType(control, CommandBarPopup).Controls, indent & "  ")
        Next
    End Sub

    Private Sub Quit()
        If app.ActiveExplorer IsNot Nothing Then app.ActiveExplorer.CloseWindow()
        Console.WriteLine("bye")
        Application.Exit()
    End Sub
End Module
