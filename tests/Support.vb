' Each test starts the program as the host does, in a new working folder with no settings and
' its own trash, and answers the dialogs the module shows from a WinForms timer, as a user would.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Host
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class HostTest
    Implements IDisposable

    Protected Const AppTitle As String = "ElnetoSuite"
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "attachment-save-test-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Output As New StringWriter()
    Protected ReadOnly Dialogs As New DialogAnswers()
    Private ReadOnly m_console As TextWriter = Console.Out
    Private m_running As Boolean

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "data"))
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

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_running Then Program.Perform("quit")
        Dialogs.Dispose()
        Console.SetOut(m_console)
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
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
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.Visible AndAlso m_answered.Add(form) Then Respond(form)
        Next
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
