Imports System.IO
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>Saving the attachments of the selected mails, by toolbar button or hotkey.</summary>
Public Class ManualSaveTests
    Inherits HostTest

    ''' <summary>
    ''' Setting OptionalRenameWanted to 0 lets saves run without the rename dialog.
    ''' </summary>
    Private Const NoDialog As String = "set OptionalRenameWanted 0"

    <Fact>
    Public Sub TheButtonSavesTheAttachmentsOfTheSelectedMailsAndLinksThem()
        MakeFile("report.txt", "report")
        MakeFile("budget.csv", "1;2")
        MakeFile("photo.jpg", "jpeg")
        ' The first mail is delivered as HTML and the second as plain text. The link line is
        ' expected in the Body of both.
        Start("set SavePath Saved\", NoDialog, "format html", "deliver Inbox Report report.txt budget.csv",
              "format text", "deliver Inbox Photos photo.jpg", "select Inbox", "click")

        Assert.Equal("report", File.ReadAllText(InboxSaveFolder & "report.txt"))
        Assert.Equal("1;2", File.ReadAllText(InboxSaveFolder & "budget.csv"))
        Assert.Equal("jpeg", File.ReadAllText(InboxSaveFolder & "photo.jpg"))
        ' The index follows delivery order: 1 is Report, 2 is Photos. Each mail keeps only the
        ' placeholder.
        For Each mail As OutlookItem In {Item(OlDefaultFolders.olFolderInbox, 1), Item(OlDefaultFolders.olFolderInbox, 2)}
            Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(mail))
        Next
        Assert.Contains("Attachment saved to <file:///" & InboxSaveFolder & "budget.csv>", Item(OlDefaultFolders.olFolderInbox, 1).Body)
        Assert.Contains("Attachment saved to <file:///" & InboxSaveFolder & "photo.jpg>", Item(OlDefaultFolders.olFolderInbox, 2).Body)
        ' The count covers every selected mail: two files in Report plus one in Photos gives 3.
        Assert.Contains("3 attachments were saved", Dialogs.Text)
        ' A manual save reports Busy and then Ready directly, with no Processing line in between.
        Assert.Contains("EngineQueue: AttachmentSave; Status:Busy" & vbLf & "EngineQueue: AttachmentSave; Status:Ready", Output.ToString().Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub TheHotkeySavesTheSelectedMail()
        MakeFile("report.txt", "report")
        ' HotkeyEnabled is stored before the run starts and no HotkeyKeystroke is set. F3 is the
        ' key this test expects to work without one.
        SetSetting("HotkeyEnabled", "1")
        Start("set SavePath Saved\", NoDialog, "deliver Inbox Report report.txt", "select Inbox", "key F3")

        Assert.True(File.Exists(InboxSaveFolder & "report.txt"))
        Assert.Contains("1 attachment was saved", Dialogs.Text)
    End Sub

    <Fact>
    Public Sub WithoutSaveAllOnlyAttachmentsPassingTheSubjectNameOrSizeFilterAreSaved()
        MakeFile("invoice.txt", "invoice")
        MakeFile("photo.jpg", "jpeg")
        MakeFile("notes.txt", "notes")
        MakeFile("scan.bin", New String("x"c, 2000))
        MakeFile("menu.txt", "menu")
        ' Filters: "Invoice 42" passes *invoice*, which also shows the subject match ignores case.
        ' photo.jpg passes *.jpg, and scan.bin, 2000 characters, passes the size filter. notes.txt
        ' and menu.txt pass none of them.
        Start("set SavePath Saved\", NoDialog, "set SaveAllAttachments 0",
              "set SubjectLineEnabled 1", "set SubjectLine *invoice*", "set AttachmentNameEnabled 1", "set AttachmentName *.jpg",
              "set AttachmentSizeEnabled 1", "set AttachmentSize 1",
              "deliver Inbox ""Invoice 42"" invoice.txt", "deliver Inbox Photos photo.jpg notes.txt",
              "deliver Inbox Scan scan.bin", "deliver Inbox Lunch menu.txt", "select Inbox", "click")

        Assert.True(File.Exists(InboxSaveFolder & "invoice.txt"))
        Assert.True(File.Exists(InboxSaveFolder & "photo.jpg"))
        Assert.True(File.Exists(InboxSaveFolder & "scan.bin"))
        Assert.False(File.Exists(InboxSaveFolder & "notes.txt"))
        Assert.False(File.Exists(InboxSaveFolder & "menu.txt"))
        ' Contains is used because the Photos mail also gets the placeholder for its saved
        ' photo.jpg. The Lunch mail saves nothing and keeps exactly its one file.
        Assert.Contains("notes.txt", Attached(Item(OlDefaultFolders.olFolderInbox, 2)))
        Assert.Equal({"menu.txt"}, Attached(Item(OlDefaultFolders.olFolderInbox, 4)))
    End Sub

    <Fact>
    Public Sub ExcludedFilesStayAttached()
        MakeFile("report.txt", "report")
        MakeFile("budget.csv", "1;2")
        ' The list is separated by semicolons. *.csv keeps budget.csv attached, while *.tmp
        ' matches nothing here.
        Start("set SavePath Saved\", NoDialog, "set ExclusionList *.tmp;*.csv", "deliver Inbox Report report.txt budget.csv", "select Inbox", "click")

        Assert.True(File.Exists(InboxSaveFolder & "report.txt"))
        Assert.False(File.Exists(InboxSaveFolder & "budget.csv"))
        Assert.Contains("budget.csv", Attached(Item(OlDefaultFolders.olFolderInbox)))
    End Sub

    <Fact>
    Public Sub KeywordsNameTheFileAndAnExistingNameIsNumbered()
        MakeFile("report.txt", "new")
        ' The keywords give the sender name, " - ", and then the attachment name. An existing file
        ' with that name gets "-1" before the extension.
        Start("set SavePath Saved\", NoDialog, "set AutomaticRenameKeywords <sender name> - <attachment name>",
              "deliver Inbox Report report.txt", "select Inbox")
        ' The clashing file is written after the mail is selected but before the click, so the
        ' save meets it.
        File.WriteAllText(InboxSaveFolder & "Sam Sender - report.txt", "old")
        Perform("click")

        Assert.Equal("old", File.ReadAllText(InboxSaveFolder & "Sam Sender - report.txt"))
        Assert.Equal("new", File.ReadAllText(InboxSaveFolder & "Sam Sender - report-1.txt"))
    End Sub

    <Fact>
    Public Sub AnExistingFileIsReplacedOnlyWhenOverwritingIsWanted()
        MakeFile("report.txt", "new")
        Start("set SavePath Saved\", NoDialog, "set AutomaticRename 0", "deliver Inbox Report report.txt", "select Inbox")
        File.WriteAllText(InboxSaveFolder & "report.txt", "old")
        ' With AutomaticRename 0 the existing file brings up an "already exists" dialog. Answering
        ' No keeps the old file and the attachment.
        Dialogs.Answer("No")
        Perform("click")
        Assert.Equal("old", File.ReadAllText(InboxSaveFolder & "report.txt"))
        Assert.Contains("Attachment Save: The file " & InboxSaveFolder & "report.txt already exists.", Dialogs.Text)
        Assert.Equal({"report.txt"}, Attached(Item(OlDefaultFolders.olFolderInbox)))

        ' With both settings on, overwriting wins over numbering: the file is replaced and no "-1"
        ' copy is made.
        Perform("set AutomaticRename 1", "set OverwriteWanted 1", "click")
        Assert.Equal("new", File.ReadAllText(InboxSaveFolder & "report.txt"))
        Assert.False(File.Exists(InboxSaveFolder & "report-1.txt"))
    End Sub

    <Fact>
    Public Sub TheMirroredPathCanLeaveOutTheMailboxName()
        MakeFile("report.txt", "report")
        ' With IncludeMailboxName 0, the mirrored path is Saved\Inbox\ instead of Saved\Mailbox -
        ' <user>\Inbox\.
        Start("set SavePath Saved\", NoDialog, "set IncludeMailboxName 0", "deliver Inbox Report report.txt", "select Inbox", "click")

        Assert.True(File.Exists("Saved\Inbox\report.txt"))
    End Sub

    <Fact>
    Public Sub TheSaveDialogSavesWhereTheUserSaysOrSkipsTheFileWhenCancelled()
        MakeFile("report.txt", "report")
        MakeFile("budget.csv", "1;2")
        ' Going by the assertions, Save answered the dialog for budget.csv and Cancel the one for
        ' report.txt. The cancelled file stays attached, ahead of the placeholder.
        Dialogs.Answer("Save", "Cancel")
        Start("set SavePath Saved\", "deliver Inbox Report report.txt budget.csv", "select Inbox", "click")

        Assert.True(File.Exists(Path.Combine(WorkFolder, InboxSaveFolder & "budget.csv")))
        Assert.False(File.Exists(Path.Combine(WorkFolder, InboxSaveFolder & "report.txt")))
        Assert.Equal({"report.txt", "Paperclip retained by Attachment Save"}, Attached(Item(OlDefaultFolders.olFolderInbox)))
        ' The folder used in the save dialog is stored as SaveAsMRUPath.
        Assert.Equal(WorkFolder, Setting("SaveAsMRUPath"))
    End Sub

    <Fact>
    Public Sub TheMailItselfCanBeSavedAsAFile()
        MakeFile("report.txt", "report")
        ' With SaveEmailsWanted on and SaveEmailsAs2 set to 2, the test expects both a .msg and a
        ' .txt file named after the subject.
        Start("set SavePath Saved\", NoDialog, "set SaveEmailsWanted 1", "set SaveEmailsAs2 2", "deliver Inbox ""Quarterly report"" report.txt", "select Inbox", "click")

        Assert.Contains("Subject: Quarterly report", File.ReadAllText(InboxSaveFolder & "Quarterly report.msg"))
        Assert.Equal("Mail about Quarterly report", File.ReadAllText(InboxSaveFolder & "Quarterly report.txt"))
    End Sub

    <Fact>
    Public Sub PostProcessingCanDeleteTheMail()
        MakeFile("report.txt", "report")
        ' With PostProcess 2 the mail is expected to end in Deleted Items, with the file saved but
        ' no link text added.
        Start("set SavePath Saved\", NoDialog, "set PostProcess 2", "deliver Inbox Report report.txt", "select Inbox", "click")

        Assert.Equal(0, OutlookFolder(OlDefaultFolders.olFolderInbox).Items.Count)
        Assert.DoesNotContain("Attachment saved to", Item(OlDefaultFolders.olFolderDeletedItems).Body)
        Assert.True(File.Exists(InboxSaveFolder & "report.txt"))
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeWrittenStaysAttachedAndItsMailIsKept()
        MakeFile("report.txt", "report")
        ' A directory with the attachment's own name makes writing the file fail.
        Directory.CreateDirectory(InboxSaveFolder & "report.txt")
        Start("set SavePath Saved\", NoDialog, "set PostProcess 2", "deliver Inbox Report report.txt", "select Inbox", "click")

        ' The error dialog is expected, and the count shows nothing was saved. Despite PostProcess
        ' 2, the mail is still found in the Inbox with its attachment.
        Assert.Contains("Error occurred at or near line 8", Dialogs.Text)
        Assert.Contains("0 attachments were saved", Dialogs.Text)
        Assert.Contains("report.txt", Attached(Item(OlDefaultFolders.olFolderInbox)))
    End Sub
End Class
