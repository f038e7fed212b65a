' Each test starts the program as the host does, in a new working folder with no settings and
' its own trash, and answers the dialogs the module shows from a WinForms timer, as a user would.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Host
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class HostTest
    Implements IDisposable

    Protected Const AppTitle As String = "ElnetoSuite"
    Protected ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "attachment-save-test-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Output As New StringWriter()
    Protected ReadOnly Dialogs As New DialogAnswers()
    Private ReadOnly m_console As TextWriter = Console.Out
    Private m_running As Boolean

    Protected Sub New()
        Directory.CreateDirectory(WorkFolder)
        Environment.CurrentDirectory = WorkFolder
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(WorkFolder, "data"))
        Try
            DeleteSetting(AppTitle)
        Catch ex As ArgumentException
        End Try
        Console.SetOut(Output)
    End Sub

    ''' <summary>Starts the module through the engine, and runs the actions as the host reads them.</summary>
    Protected Sub Start(ParamArray actions As String())
        Program.Start()
        m_running = True
        Perform(actions)
    End Sub

    Protected Sub Perform(ParamArray actions As String())
        For Each action As String In actions
            m_running = Program.Perform(action) And m_running
        Next
    End Sub

    Protected Function Setting(ByVal name As String) As String
        Return GetSetting(AppTitle, "AttachmentSave", name, "")
    End Function

    Protected Sub SetSetting(ByVal name As String, ByVal value As String)
        SaveSetting(AppTitle, "AttachmentSave", name, value)
    End Sub

    ''' <summary>Makes a file in the working folder.</summary>
    Protected Function MakeFile(ByVal name As String, ByVal content As String) As String
        File.WriteAllText(name, content)
        Return name
    End Function

    Protected ReadOnly Property MailboxPath As String
        Get
            Return "\\Mailbox - " & Environment.UserName
        End Get
    End Property

    ''' <summary>Where the Inbox's attachments go with SavePath "Saved\" and the folders mirrored.</summary>
    Protected ReadOnly Property InboxSaveFolder As String
        Get
            Return "Saved\Mailbox - " & Environment.UserName & "\Inbox\"
        End Get
    End Property

    Protected Function OutlookFolder(ByVal kind As OlDefaultFolders) As MAPIFolder
        Return Program.Outlook.GetNamespace("MAPI").GetDefaultFolder(kind)
    End Function

    ''' <summary>The n-th item of a folder.</summary>
    Protected Function Item(ByVal kind As OlDefaultFolders, Optional ByVal n As Integer = 1) As OutlookItem
        Return CType(OutlookFolder(kind).Items.Item(n), OutlookItem)
    End Function

    Protected Shared Function Attached(ByVal item As OutlookItem) As String()
        Return Enumerable.Range(1, item.Attachments.Count).Select(Function(i) item.Attachments.Item(i).DisplayName).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_running Then Program.Perform("quit")
        Dialogs.Dispose()
        Console.SetOut(m_console)
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(WorkFolder, True)
    End Sub
End Class

''' <summary>
''' Answers each dialog once it shows: with the next queued answer when the dialog has a button of
''' that text (or, for a file dialog, "Save" or "Cancel"), else with its first button. Keeps what each
''' dialog said.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable

    Private WithEvents m_timer As New Timer() With {.Interval = 50}
    Private ReadOnly m_seen As New Dictionary(Of Form, Date)
    Private ReadOnly m_answered As New HashSet(Of Form)
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Shown As New List(Of String)

    Public Sub New()
        m_timer.Start()
    End Sub

    Public Sub Answer(ParamArray buttons As String())
        For Each button As String In buttons
            Answers.Enqueue(button)
        Next
    End Sub

    ''' <summary>All that the dialogs said, one line each.</summary>
    Public ReadOnly Property Text As String
        Get
            Return String.Join(vbLf, Shown)
        End Get
    End Property

    Private Sub m_timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        ' The dialog on top is answered once it has settled: Mono's file dialog hangs when it is
        ' closed while it still draws its file list.
        Dim top As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
        If top Is Nothing Then Return
        If Not m_seen.ContainsKey(top) Then m_seen(top) = Now
        If Now - m_seen(top) > TimeSpan.FromMilliseconds(400) AndAlso m_answered.Add(top) Then Respond(top)
    End Sub

    Private Sub Respond(ByVal form As Form)
        Dim buttons As List(Of Button) = AllControls(form).OfType(Of Button)().Where(Function(b) b.Visible).ToList()
        Dim message As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim said As String = If(message IsNot Nothing, CStr(message.GetValue(form)), String.Join(" ", AllControls(form).OfType(Of Label)().Select(Function(l) l.Text)))
        Shown.Add(form.Text & ": " & said.Replace(vbCrLf, " ").Replace(vbLf, " "))
        Dim chosen As Button = buttons.FirstOrDefault()
        If Answers.Count > 0 Then
            Dim wanted As Button = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answers.Peek())
            If wanted IsNot Nothing Then
                chosen = wanted
                Answers.Dequeue()
            End If
        End If
        chosen.PerformClick()
    End Sub

    Private Shared Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class
