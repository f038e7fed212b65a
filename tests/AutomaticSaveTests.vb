Imports System.IO
Imports System.Text.RegularExpressions
Imports Host
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>Saving the attachments of mail arriving in a watched folder, and of sent mail.</summary>
Public Class AutomaticSaveTests
    Inherits HostTest

    ''' <summary>
    ''' The folder the sent-mail tests expect saved files in. It is the save path, then "Mailbox - "
    ''' and the user name, then "Sent Items". This mirrors the Outlook folder path \\Mailbox -
    ''' &lt;user&gt;\Sent Items below Saved\.
    ''' </summary>
    Private ReadOnly Property SentSaveFolder As String
        Get
            Return "Saved\Mailbox - " & Environment.UserName & "\Sent Items\"
        End Get
    End Property

    <Fact>
    Public Sub MailArrivingInAWatchedFolderIsSavedAndReported()
        MakeFile("report.txt", "report")
        ' With AutomaticMode 1, delivery alone is enough. No select or click comes before the
        ' assertions.
        Start("set SavePath Saved\", "set AutomaticMode 1", "deliver Inbox Report report.txt")

        Assert.Equal("report", File.ReadAllText(InboxSaveFolder & "report.txt"))
        Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(Item(OlDefaultFolders.olFolderInbox)))
        ' The tag printed after "Status:Processing;" is read back from the output, so the later
        ' Done line can be matched against the same value.
        Dim tag As String = Regex.Match(Output.ToString(), "Status:Processing; (\S+)").Groups(1).Value
        ' Carriage returns are removed first, so the four engine messages must appear next to each
        ' other, in this order, separated by line feeds only.
        Assert.Contains(String.Join(vbLf, "EngineQueue: AttachmentSave; Status:Processing; " & tag, "EngineQueue: AttachmentSave; Status:Busy",
                                    "EngineQueue: AttachmentSave; Status:Done; " & tag & "; Complete", "EngineQueue: AttachmentSave; Status:Ready"),
                        Output.ToString().Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub WithAutomaticModeOffArrivingMailIsLeftAlone()
        MakeFile("report.txt", "report")
        ' These are the same commands as in the test above, minus AutomaticMode 1. Neither the
        ' file nor the attachment list changes.
        Start("set SavePath Saved\", "deliver Inbox Report report.txt")

        Assert.False(File.Exists(InboxSaveFolder & "report.txt"))
        Assert.Equal({"report.txt"}, Attached(Item(OlDefaultFolders.olFolderInbox)))
    End Sub

    <Fact>
    Public Sub AStorageItemIsReportedAsAnError()
        Start("set AutomaticMode 1")
        ' A StorageItem is handed straight to the folder instead of through a deliver command. The
        ' expected Error status names its type.
        OutlookFolder(OlDefaultFolders.olFolderInbox).Deliver(New StorageItemClass(Program.Outlook))

        Assert.Contains("Status:Error; ", Output.ToString())
        Assert.Contains("; Not Support type: StorageItem", Output.ToString())
    End Sub

    <Fact>
    Public Sub SentMailHasItsAttachmentsSavedAndRemoved()
        MakeFile("offer.txt", "offer")
        Start("set SavePath Saved\", "set SendRemoveAttachments 1", "send Offer offer.txt")

        Assert.Equal("offer", File.ReadAllText(SentSaveFolder & "offer.txt"))
        Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(Item(OlDefaultFolders.olFolderSentMail)))
    End Sub

    <Fact>
    Public Sub SentMailCanHaveItsSavedFilesTrashed()
        MakeFile("offer.txt", "offer")
        ' With SendDeleteAttachments, the saved copy is not expected in the save folder. It is
        ' expected under data\Trash\files in the work folder, the same place DeleteTests checks.
        Start("set SavePath Saved\", "set SendDeleteAttachments 1", "send Offer offer.txt")

        Assert.False(File.Exists(SentSaveFolder & "offer.txt"))
        Assert.Equal("offer", File.ReadAllText(Path.Combine(WorkFolder, "data", "Trash", "files", "offer.txt")))
        Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(Item(OlDefaultFolders.olFolderSentMail)))
    End Sub

    <Fact>
    Public Sub WhenSentItemsIsWatchedTooItsMailIsSavedAsInAnyWatchedFolder()
        MakeFile("offer.txt", "offer")
        Dim sentItems As MAPIFolder = New Application(Environment.UserName).GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderSentMail)
        Start("set SavePath Saved\", "set AutomaticMode 1", "set FolderCount 2", "set FolderName1 Sent Items",
              "set FolderEntryId1 " & sentItems.EntryID, "set FolderStoreId1 " & sentItems.StoreID, "quit")
        ' These settings were stored by the run that ended with "quit". This second run only
        ' sends, so the save relies on them lasting between runs.
        Start("send Offer offer.txt")

        ' SendRemoveAttachments is never set here. The saved file and the placeholder can only
        ' come from Sent Items being watched.
        Assert.True(File.Exists(SentSaveFolder & "offer.txt"))
        Assert.Equal({"Paperclip retained by Attachment Save"}, Attached(Item(OlDefaultFolders.olFolderSentMail)))
    End Sub
End Class
