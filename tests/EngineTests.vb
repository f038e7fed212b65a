Imports System.IO
Imports System.Windows.Forms
Imports AttachmentSave.AttachmentSaveShared
Imports HookLibrary
Imports Host
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>Engine messages, shutdown, and the check of the watched folders at start.</summary>
Public Class EngineTests
    Inherits HostTest

    <Fact>
    Public Sub RefreshMessagesRenewTheHotkeyAndTheButton()
        MakeFile("report.txt", "report")
        ' The keystroke is stored as the integer value of the Keys flags. Control (131072) plus F5
        ' (116) gives 131188.
        Start("set SavePath Saved\", "set OptionalRenameWanted 0", "set HotkeyEnabled 1", "set HotkeyKeystroke " & CInt(Keys.Control Or Keys.F5),
              "message RefreshHotkey", "deliver Inbox Report report.txt", "select Inbox", "key Control+F5")
        ' RefreshHotkey makes the engine take the new keystroke. The later Control+F5 press then
        ' saves the selected mail.
        Assert.Equal({New KeyStroke(Keys.Control Or Keys.F5)}, Program.Engine.Hotkeys)
        Assert.True(File.Exists(InboxSaveFolder & "report.txt"))

        ' A change to EnableButton shows up only after a RefreshButton message: 0 removes the
        ' button and 1 brings it back.
        Perform("set EnableButton 0", "message RefreshButton")
        Assert.Empty(Program.Engine.Buttons)
        Perform("set EnableButton 1", "message RefreshButton")
        Assert.Equal("Attachment Save", Program.Engine.Buttons(1))
        ' A message the engine does not know is answered with an empty string.
        Assert.Equal("", Program.Engine.SendMessage("Hello"))
    End Sub

    <Fact>
    Public Sub AfterShutdownTheModuleHoldsNothingAndGetsNoEvents()
        MakeFile("report.txt", "report")
        ' The first run only stores the watched Inbox path and quits, so the second run starts
        ' with a watched folder to resolve.
        Start("set FolderFullPath0 " & MailboxPath & "\Inbox", "quit")
        Start("set SavePath Saved\", "set OptionalRenameWanted 0", "deliver Inbox Report report.txt", "select Inbox", "click", "open 1")
        Dim session As Redemption.RDOSession = AttachmentSaveRoutines.m_rdoSession
        Perform("quit")

        Assert.Null(AttachmentSaveRoutines.m_rdoSession)
        Assert.Null(session.MAPIOBJECT)
        ' After shutdown, even with AutomaticMode 1, the new mail keeps its attachment. The
        ' forward's inspector still holds the link text the earlier save wrote.
        Perform("set AutomaticMode 1", "deliver Inbox Later report.txt", "forward")
        Assert.Equal({"report.txt"}, Attached(Item(OlDefaultFolders.olFolderInbox, 2)))
        Assert.Contains("Attachment saved to", CType(Program.Outlook.ActiveInspector().CurrentItem, OutlookItem).Body)
    End Sub

    <Fact>
    Public Sub AWatchedFolderFoundAtItsPathKeepsItsIds()
        Start("set FolderFullPath0 " & MailboxPath & "\Inbox", "quit")
        ' The first run filled FolderEntryId0 from the stored path. The second run is expected to
        ' leave it as it is.
        Dim inboxId As String = Setting("FolderEntryId0")
        Start()

        Assert.Contains("Folder " & MailboxPath & "\Inbox found.", Dialogs.Text)
        Assert.Equal(inboxId, Setting("FolderEntryId0"))
    End Sub

    <Fact>
    Public Sub AWatchedFolderFoundWithOtherIdsIsFixed()
        Start("set FolderFullPath0 " & MailboxPath & "\Inbox", "quit")
        Dim inboxId As String = Setting("FolderEntryId0")
        ' Here the entry id is replaced with one that no folder has. The restart must find the
        ' folder by its path and restore the real id.
        SetSetting("FolderEntryId0", "00000000MOVED")
        Start()

        Assert.Contains("Folder " & MailboxPath & "\Inbox fixed.", Dialogs.Text)
        Assert.Equal(inboxId, Setting("FolderEntryId0"))
    End Sub

    <Fact>
    Public Sub AWatchedFolderMissingAtItsPathIsReported()
        Start("set FolderFullPath0 " & MailboxPath & "\Archive", "quit")
        Start()

        Assert.Contains("Folder " & MailboxPath & "\Archive missing.", Dialogs.Text)
        Assert.Contains("Folder Path Not found: Folder " & MailboxPath & "\Archive missing.", Dialogs.Text)
    End Sub
End Class
