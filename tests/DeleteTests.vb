Imports System.IO
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>Deleting a mail offers to send the files it links to to the trash.</summary>
Public Class DeleteTests
    Inherits HostTest

    ''' <summary>Saves the attachments of mails with these subjects and files, then selects the mails.</summary>
    Private Sub SaveMails(ParamArray mails As String())
        ' This turns off the dialog that ManualSaveTests calls NoDialog, so the click saves
        ' without prompting.
        Start("set SavePath Saved\", "set OptionalRenameWanted 0")
        For Each mail As String In mails
            ' For "Report report.txt budget.csv", the first word is the subject. Each later word
            ' is a file made with its own name as content.
            Dim words As String() = mail.Split(" "c)
            For Each name As String In words.Skip(1)
                MakeFile(name, name)
            Next
            Perform("deliver Inbox " & mail)
        Next
        ' The click saves all delivered mails. The Inbox is selected again afterwards, so each
        ' test's delete command works on the saved mails.
        Perform("select Inbox", "click", "select Inbox")
    End Sub

    ''' <summary>
    ''' This is the same trash location that the sent-mail deletion test in AutomaticSaveTests
    ''' checks.
    ''' </summary>
    Private Function Trashed(ByVal name As String) As Boolean
        Return File.Exists(Path.Combine(WorkFolder, "data", "Trash", "files", name))
    End Function

    ''' <summary>
    ''' Only dialogs titled "Delete Saved Attachment?" are counted, so other boxes shown during a
    ''' test do not change the number.
    ''' </summary>
    Private Function Prompts() As Integer
        Return Dialogs.Shown.Where(Function(said) said.StartsWith("Delete Saved Attachment?")).Count()
    End Function

    <Fact>
    Public Sub DeletingAMailOffersItsSavedFileForTheTrash()
        SaveMails("Report report.txt")
        ' Answers are queued before the delete that shows the prompts.
        Dialogs.Answer("Yes")
        Perform("delete")

        Assert.True(Trashed("report.txt"))
        Assert.False(File.Exists(InboxSaveFolder & "report.txt"))
        Assert.Contains("Delete Saved Attachment?: This email links to the saved file " & InboxSaveFolder & "report.txt", Dialogs.Text)
        ' Whatever happens to the file, the mail itself is expected in Deleted Items.
        Assert.Equal("Report", Item(OlDefaultFolders.olFolderDeletedItems).Subject)
    End Sub

    <Fact>
    Public Sub YesToAllHoldsForTheOtherSelectedMails()
        SaveMails("Report report.txt", "Budget budget.csv")
        Dialogs.Answer("Yes to All")
        Perform("delete")

        Assert.True(Trashed("report.txt"))
        Assert.True(Trashed("budget.csv"))
        ' Two mails with saved files each, but a single prompt: the first answer covers the second
        ' mail.
        Assert.Equal(1, Prompts())
    End Sub

    <Fact>
    Public Sub NoKeepsTheFileEvenAfterAYesForAnotherFileOfTheMail()
        SaveMails("Report report.txt budget.csv")
        ' Going by the assertions, the first answer, Yes, fell to budget.csv and the second, No,
        ' to report.txt. Each file of the mail gets its own answer.
        Dialogs.Answer("Yes", "No")
        Perform("delete")

        Assert.True(Trashed("budget.csv"))
        Assert.False(Trashed("report.txt"))
        Assert.True(File.Exists(InboxSaveFolder & "report.txt"))
    End Sub

    <Fact>
    Public Sub AStoredAnswerDeletesWithoutAsking()
        SaveMails("Report report.txt")
        ' With PredefinedDeleteOption set to 3, the test expects the file trashed and no prompt
        ' shown.
        Perform("set PredefinedDeleteOption 3", "delete")

        Assert.True(Trashed("report.txt"))
        Assert.Equal(0, Prompts())
    End Sub

    <Fact>
    Public Sub ALinkToAFileThatIsGoneAsksNothing()
        SaveMails("Report report.txt")
        ' The mail still links to the file, but the file is removed before the delete, so there is
        ' nothing to offer.
        File.Delete(InboxSaveFolder & "report.txt")
        Perform("delete")

        Assert.Equal(0, Prompts())
        Assert.False(Trashed("report.txt"))
    End Sub
End Class
