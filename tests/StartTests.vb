Imports Host
Imports Xunit

''' <summary>Start-up and explorer open.</summary>
Public Class StartTests
    Inherits HostTest

    <Fact>
    Public Sub FirstStartStoresDefaultsAndSubscribesTheFolders()
        ' The base class deleted all settings, so this is a first start with no actions.
        Start()

        Dim inbox = Program.Outlook.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
        Assert.Equal("1", Setting("SaveAllAttachments"))
        Assert.EndsWith("Saved Attachments\", Setting("SavePath"))
        ' Only the Inbox is stored, at index 0, by both its EntryID and StoreID.
        Assert.Equal("1", Setting("FolderCount"))
        Assert.Equal(inbox.EntryID, Setting("FolderEntryId0"))
        Assert.Equal(inbox.StoreID, Setting("FolderStoreId0"))
        ' The three folders are subscribed in this order, though only the Inbox is stored.
        Assert.Equal({MailboxPath & "\Inbox", MailboxPath & "\Deleted Items", MailboxPath & "\Sent Items"}, Program.Engine.Subscriptions)
        Assert.Equal("Attachment Save", Program.Engine.Buttons(1))
        Assert.Empty(Dialogs.Shown)
    End Sub

    <Fact>
    Public Sub WithNoSubscriptionsLeftTheWatchedFoldersAreDropped()
        ' Program.Start is called directly, so the base class never marks the program running and
        ' Dispose will not quit it; the test quits it itself.
        Program.Start(subscriptionLimit:=0)

        Assert.Equal("0", Setting("FolderCount"))
        Assert.Contains("no subscriptions left", Dialogs.Text)
        Assert.Empty(Program.Engine.Subscriptions)
        Program.Perform("quit")
    End Sub
End Class
