' The start: does for the module what the suite engine and Outlook do. It makes the Outlook
' stand-in and the engine stand-in, has the engine load the module, opens the explorer, then reads
' one action a line from standard input and lets the WinForms timers run between lines.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ElnetoInterfaceEngine
Imports HookLibrary
Imports Microsoft.Office.Interop.Outlook
Imports Keys = System.Windows.Forms.Keys

Public Module Program
    ''' <summary>
    ''' Body format given to each mail NewMail builds. It starts as plain text and only the "format"
    ''' action changes it.
    ''' </summary>
    Private m_newFormat As OlBodyFormat = OlBodyFormat.olFormatPlain

    Public Property Outlook As Application
    Public Property Engine As Engine
    Public Property LoadedModule As IModuleAPI

    Public Sub Main()
        Start()
        Dim line As String = Console.ReadLine()
        ' The loop stops at the end of input or when Perform returns False after "quit". A failing
        ' action is reported by TryPerform, and reading goes on.
        While line IsNot Nothing AndAlso TryPerform(line)
            line = Console.ReadLine()
        End While
        ' When input ends without "quit", the engine is still shut down. After an explicit quit,
        ' line is not Nothing, so Shutdown is not called twice.
        If line Is Nothing Then Perform("quit")
    End Sub

    ''' <summary>Starts Outlook and the engine with the module, and opens the explorer.</summary>
    Public Sub Start(Optional ByVal subscriptionLimit As Integer = 32)
        Outlook = New Application(Environment.UserName)
        Engine = New Engine(Outlook, subscriptionLimit)
        ' The module is created by its type name from the DLL that sits beside the host
        ' executable.
        LoadedModule = Engine.LoadModule(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AttachmentSave.dll"), "CAttachmentSave_NET.CAttachmentSave")
        Engine.OpenExplorer()
    End Sub

    Private Function TryPerform(ByVal line As String) As Boolean
        Try
            Return Perform(line)
        Catch ex As Exception
            Console.WriteLine("Cannot do """ & line & """: " & ex.Message)
            ' Returning True keeps the loop going, so an action with a missing word, which raises
            ' an index error, does not end the session.
            Return True
        End Try
    End Function

    ''' <summary>Performs one action, written as words with "quotes" around those with spaces; False after quit.</summary>
    Public Function Perform(ByVal line As String) As Boolean
        ' Each match fills exactly one group: group 1 for a quoted word and group 2 for a bare
        ' word. The concatenation therefore gives the word. For example, deliver Inbox "Q3 report"
        ' a.txt gives four words: deliver, Inbox, Q3 report and a.txt.
        Dim words As List(Of String) = (From word As Match In Regex.Matches(line, """([^""]*)""|(\S+)") Select word.Groups(1).Value & word.Groups(2).Value).ToList()
        If words.Count = 0 Then Return True
        Dim explorer As Explorer = Outlook.ActiveExplorer()
        Select Case words(0)
            Case "folders"
                For Each folder As MAPIFolder In Outlook.GetNamespace("MAPI").Folders
                    Console.WriteLine(folder.FolderPath & "  EntryID " & folder.EntryID & "  StoreID " & folder.StoreID)
                Next
            Case "format"
                ' Any word other than html or rtf selects plain text, and the comparison is
                ' case-sensitive.
                m_newFormat = If(words(1) = "html", OlBodyFormat.olFormatHTML, If(words(1) = "rtf", OlBodyFormat.olFormatRichText, OlBodyFormat.olFormatPlain))
            Case "deliver"
                ' words(1) names the folder and words(2) is the subject. Every later word is a
                ' file path to attach.
                FolderNamed(words(1)).Deliver(NewMail(words(2), words.Skip(3)))
            Case "send"
                ' With no arguments, the mail open in the active inspector is sent. Otherwise a
                ' new mail is built from the subject and files.
                If words.Count = 1 Then ActiveItem().UserSend() Else NewMail(words(1), words.Skip(2)).UserSend()
            Case "select"
                Dim folder As MAPIFolder = FolderNamed(words(1))
                Dim numbers As IEnumerable(Of Integer) = words.Skip(2).Select(Function(word) CInt(word))
                ' With only a folder name, every item from 1 to Count is selected.
                If words.Count = 2 Then numbers = Enumerable.Range(1, folder.Items.Count)
                explorer.SelectItems(folder, numbers.Select(Function(number) folder.Items.Item(number)).ToList())
            Case "show"
                For i As Integer = 1 To explorer.Selection.Count
                    Show("Selected " & i, explorer.Selection(i))
                Next
                If Outlook.ActiveInspector() IsNot Nothing Then Show("Open", ActiveItem())
            Case "click"
                ' Only the first registered button is clicked. First throws when none is
                ' registered, and TryPerform reports that.
                Engine.ClickButton(Engine.Buttons.Keys.First())
            Case "key"
                Dim keyData As Keys = Keys.None
                For Each part As String In words(1).Split("+"c)
                    ' For example, "ctrl+shift+s" ORs the Control, Shift and S flags, because
                    ' names are parsed case-insensitively.
                    keyData = keyData Or CType([Enum].Parse(GetType(Keys), part, True), Keys)
                Next
                If Not Engine.PressKey(New KeyStroke(keyData)) Then Console.WriteLine("No module has the hotkey " & words(1))
            Case "open"
                CType(explorer.Selection(CInt(words(1))), OutlookItem).Display()
            Case "reply", "replyall", "forward"
                If Outlook.ActiveInspector() IsNot Nothing Then
                    Dim response As OutlookItem = ActiveItem().UserRespond(words(0))
                    If response IsNot Nothing Then response.Display()
                Else
                    ' With no open inspector, the response becomes the explorer's inline response
                    ' to the first selected item.
                    explorer.ActiveInlineResponse = CType(explorer.Selection(1), OutlookItem).UserRespond(words(0))
                End If
            Case "save"
                ActiveItem().Save()
            Case "close"
                ActiveItem().UserClose()
            Case "delete"
                ' The selection is copied to a list first, so the loop does not enumerate the
                ' selection while its items are deleted.
                For Each item As OutlookItem In Enumerable.Range(1, explorer.Selection.Count).Select(Function(i) explorer.Selection(i)).ToList()
                    item.Delete()
                Next
                explorer.SelectItems(explorer.CurrentFolder, New List(Of Object))
            Case "set"
                ' The value is stored in the "AttachmentSave" section that the module reads with
                ' GetSetting. The remaining words are joined by single spaces.
                SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AttachmentSave", words(1), String.Join(" ", words.Skip(2)))
            Case "message"
                Console.WriteLine("Module answered: """ & Engine.SendMessage(String.Join(" ", words.Skip(1))) & """")
            Case "quit"
                Engine.Shutdown()
                Return False
            Case Else
                Console.WriteLine("Unknown action: " & words(0))
        End Select
        ' Every action except quit, including an unknown one, gets about 300 ms for the module's
        ' timers before the next line is read.
        LetTimersRun()
        Return True
    End Function

    Private Function FolderNamed(ByVal name As String) As MAPIFolder
        ' The match is on top-level folder names, ignoring case. First throws when no folder
        ' matches.
        Return Outlook.GetNamespace("MAPI").Folders.First(Function(folder) String.Equals(folder.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function ActiveItem() As OutlookItem
        Return CType(Outlook.ActiveInspector().CurrentItem, OutlookItem)
    End Function

    ''' <summary>A new mail from a sender, in the format chosen last, with those files attached.</summary>
    Private Function NewMail(ByVal subject As String, ByVal files As IEnumerable(Of String)) As OutlookItem
        Dim mail As New MailItemClass(Outlook) With {.Subject = subject, .SenderName = "Sam Sender", .SenderEmailAddress = "sam@example.com"}
        mail.Body = "Mail about " & subject
        mail.BodyFormat = m_newFormat
        For Each file As String In files
            mail.Attachments.Add(Path.GetFullPath(file))
        Next
        Return mail
    End Function

    Private Sub Show(ByVal title As String, ByVal item As OutlookItem)
        ' A mail that has not been stored in a folder has no Parent, so it prints "no folder".
        Console.WriteLine(title & ": """ & item.Subject & """ in " & If(item.Parent Is Nothing, "no folder", item.Parent.Name) &
                          If(item.UnRead, ", unread", "") & ", " & New ElnetoShared.CEditorFormat().GetEditorFormat(item))
        Console.WriteLine(item.Body.TrimEnd())
        For i As Integer = 1 To item.Attachments.Count
            Console.WriteLine("  attached: " & item.Attachments.Item(i).DisplayName & " (" & item.Attachments.Item(i).Size & " bytes)")
        Next
    End Sub

    ''' <summary>Lets the WinForms timers that the module started run.</summary>
    Private Sub LetTimersRun()
        ' Messages are pumped in 10 ms steps, so WinForms timers started by the module fire on
        ' this thread.
        Dim until As Date = Now.AddMilliseconds(300)
        While Now < until
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub
End Module
