Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Host
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>Forward takes the saved files along again; Reply and Reply All drop the links.</summary>
Public Class ResponseTests
    Inherits HostTest

    ''' <summary>Saves the attachments of a mail with these files, which stays selected.</summary>
    Private Sub SaveMail(ParamArray files As String())
        For Each name As String In files
            MakeFile(name, name)
        Next
        ' The settings come before the delivery and the click, so they are in place when the mail
        ' is saved; SavePath "Saved\" is what makes the saved copies land under InboxSaveFolder.
        Start("set SavePath Saved\", "set OptionalRenameWanted 0", "deliver Inbox Report " & String.Join(" ", files), "select Inbox", "click")
    End Sub

    ''' <summary>
    ''' Opened is read anew each time from the active inspector, so a response must be kept in a
    ''' local before another one is opened.
    ''' </summary>
    Private ReadOnly Property Opened As OutlookItem
        Get
            Return CType(Program.Outlook.ActiveInspector().CurrentItem, OutlookItem)
        End Get
    End Property

    ''' <summary>A field of the module; a WithEvents field's value is kept under its name with "_" before it.</summary>
    Private Function ModuleField(ByVal name As String) As Object
        ' The plain name is tried first and the "_" name second; if neither exists the field is
        ' Nothing and GetValue throws, so a Nothing result means the field exists and is empty.
        Dim type As Type = Program.LoadedModule.GetType()
        Dim field As FieldInfo = If(type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance), type.GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance))
        Return field.GetValue(Program.LoadedModule)
    End Function

    <Fact>
    Public Sub AnOpenedMailForwardsWithItsFilesAndRepliesWithoutLinks()
        ' Each file's name is also its content, and the sorted comparison below does not rely on
        ' the order the files were attached in.
        SaveMail("report.txt", "budget.csv")
        Perform("open 1", "forward")
        Dim forward As OutlookItem = Opened
        Perform("close", "reply")
        Dim reply As OutlookItem = Opened
        ' The reply-all is left open, so Opened in the loop below is the reply-all, checked
        ' alongside the forward and reply kept earlier.
        Perform("close", "replyall")

        Assert.Equal("FW: Report", forward.Subject)
        Assert.Equal({"budget.csv", "report.txt"}, Attached(forward).OrderBy(Function(name) name))
        Assert.Equal("Drafts", forward.Parent.Name)
        For Each response As OutlookItem In {forward, reply, Opened}
            ' The saved-file note must be gone from the HTML body while the mail's own text still
            ' reaches the plain body.
            Assert.DoesNotContain("Attachment saved to", response.HTMLBody)
            Assert.Contains("Mail about Report", response.Body)
        Next
        Assert.Equal("RE: Report", reply.Subject)
        Assert.Empty(Attached(reply))
    End Sub

    <Fact>
    Public Sub AReplyOrForwardStartedInTheReadingPaneIsProcessedToo()
        SaveMail("report.txt")
        ' Selecting instead of opening makes the forward start from the reading pane; the
        ' selection is made again after close before the reply.
        Perform("select Inbox 1", "forward")
        Dim forward As OutlookItem = Opened
        Perform("close", "select Inbox 1", "reply")

        Assert.Equal({"report.txt"}, Attached(forward))
        Assert.DoesNotContain("Attachment saved to", forward.Body)
        Assert.Equal("RE: Report", Opened.Subject)
        Assert.DoesNotContain("Attachment saved to", Opened.Body)
    End Sub

    <Fact>
    Public Sub WriteSendAndCloseKeepTheSlotsAndLists()
        SaveMail("report.txt")
        Perform("open 1", "save")
        ' After "save" on the opened mail, its EntryID is kept in the saved list.
        Assert.Contains(Item(OlDefaultFolders.olFolderInbox).EntryID, CType(ModuleField("m_userSavedList"), Collection(Of String)))
        Perform("close")
        Assert.Null(ModuleField("m_olMailItem1"))

        Perform("select Inbox 1", "reply")
        ' The slot holds the very response object shown in the inspector, and the pending list
        ' names that slot.
        Assert.Same(Opened, ModuleField("m_olMailItem1"))
        Assert.Contains("m_olMailItem1", CType(ModuleField("m_pendingList"), Collection(Of String)))
        Perform("send")
        Assert.Null(ModuleField("m_olMailItem1"))

        Perform("select Inbox 1", "reply")
        Dim reply As OutlookItem = Opened
        Perform("close")
        ' Closing an unsent reply records it as saved and leaves nothing pending.
        Assert.Contains(reply.EntryID, CType(ModuleField("m_userSavedList"), Collection(Of String)))
        Assert.Empty(CType(ModuleField("m_pendingList"), Collection(Of String)))
    End Sub

    <Fact>
    Public Sub AReplyGoneFromTheReadingPaneBeforeItIsTakenLeavesNothingToDo()
        SaveMail("report.txt")
        ' The count is taken after SaveMail, so only dialogs shown by the response are compared.
        Dim dialogsShown As Integer = Dialogs.Shown.Count
        ' The reply is started on the Inbox item directly, with no inspector left open for the
        ' module to take.
        Item(OlDefaultFolders.olFolderInbox).UserRespond("reply")
        Perform("folders")

        Assert.Equal(dialogsShown, Dialogs.Shown.Count)
        Assert.Null(Program.Outlook.ActiveInspector())
    End Sub

    <Fact>
    Public Sub APlainTextMailForwardsWithItsFilesToo()
        SaveMail("report.txt")
        ' The format is changed on the delivered mail before it is opened, so the forward starts
        ' from plain text.
        Item(OlDefaultFolders.olFolderInbox).BodyFormat = OlBodyFormat.olFormatPlain
        Perform("open 1", "forward")

        Assert.Equal(OlBodyFormat.olFormatPlain, CType(Opened.BodyFormat, OlBodyFormat))
        Assert.Equal({"report.txt"}, Attached(Opened))
        Assert.DoesNotContain("Attachment saved to", Opened.Body)
    End Sub

    <Fact>
    Public Sub ALinkToAFileThatIsGoneIsDroppedWithoutTheFile()
        SaveMail("report.txt", "budget.csv")
        ' The path is relative to the working folder, which the base class made current.
        File.Delete(InboxSaveFolder & "report.txt")
        Perform("open 1", "forward")

        Assert.Equal({"budget.csv"}, Attached(Opened))
        Assert.DoesNotContain("Attachment saved to", Opened.Body)
    End Sub

    <Fact>
    Public Sub NothingIsDoneInTheOutboxOrWhenReattachingIsOff()
        SaveMail("report.txt")
        ' The mail is opened first and the Outbox then selected, so the forward starts with the
        ' Outbox selected and keeps the note and the paperclip attachment.
        Perform("open 1", "select Outbox", "forward")
        Assert.Contains("Attachment saved to", Opened.Body)
        Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(Opened))

        Perform("close", "select Inbox", "set AutomaticReattachWanted 0", "forward")
        Assert.Contains("Attachment saved to", Opened.Body)
    End Sub

    <Fact>
    Public Sub WithAllTenSlotsTakenAnotherOpenedMailIsLeftAlone()
        SaveMail("report.txt")
        ' With the mail from SaveMail these make eleven mails, each carrying report.txt, which
        ' already exists in the working folder.
        For i As Integer = 2 To 11
            Perform("deliver Inbox Copy" & i & " report.txt")
        Next
        Perform("select Inbox 2 3 4 5 6 7 8 9 10 11 1")
        For i As Integer = 1 To 11
            ' Eleven mails are opened against ten slots, so the forward from the last one finds no
            ' free slot and keeps its note.
            Perform("open " & i)
        Next
        Perform("forward")

        Assert.Equal("FW: Report", Opened.Subject)
        Assert.Contains("Attachment saved to", Opened.Body)
    End Sub
End Class
