' Asks the user whether a file should be deleted, offering yes, yes to all, no and no to all. The
' caller sets LangStrings and FileToBeDeletedPath before showing the form, because the load
' handler builds every caption and the message from them. Each button stores its fixed code in
' Response and closes the form. When the check box is ticked, the same code is also saved as a
' setting, so the choice is kept beyond this prompt.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ElnetoShared.CYSUtil

Friend Class frmYesNoPrompt

    ''' <summary>
    ''' Read only while the form loads, so changing it afterwards does not alter the message.
    ''' </summary>
    Private m_filePath As String
    ''' <summary>
    ''' Stays 0 if the form is closed without pressing a button, which matches none of the four
    ''' response codes.
    ''' </summary>
    Private m_response As Integer
    Private m_langStrings As Dictionary(Of String, String)

    <DllImport("user32", EntryPoint:="SetForegroundWindow", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function SetForegroundWindow(ByVal hWnd As Integer) As Integer
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Property LangStrings() As Dictionary(Of String, String)
        Get
            Return m_langStrings
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_langStrings = value
        End Set
    End Property

    Public Property FileToBeDeletedPath() As String
        Get
            Return m_filePath
        End Get
        Set(ByVal myPath As String)
            m_filePath = myPath
        End Set
    End Property

    ''' <summary>
    ''' Response codes run 1 to 4: No, NoToAll, Yes, YesToAll. These same numbers are what gets
    ''' saved as PredefinedDeleteOption.
    ''' </summary>
    Public ReadOnly Property ResponseNo() As Integer
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property ResponseNoToAll() As Integer
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property ResponseYes() As Integer
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property ResponseYesToAll() As Integer
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Response() As Integer
        Get
            Return m_response
        End Get
    End Property

    ''' <summary>
    ''' All four button handlers follow this pattern, and only the code differs. The setting is
    ''' written only when the box is ticked, so an unticked choice leaves any earlier stored option
    ''' unchanged.
    ''' </summary>
    Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
        m_response = ResponseNo
        If chkPredefinedDeleteOption.CheckState = CheckState.Checked Then
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PredefinedDeleteOption", CStr(ResponseNo))
        End If
        Me.Close()
    End Sub

    Private Sub cmdNoToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNoToAll.Click
        m_response = ResponseNoToAll
        If chkPredefinedDeleteOption.CheckState = CheckState.Checked Then
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PredefinedDeleteOption", CStr(ResponseNoToAll))
        End If
        Me.Close()
    End Sub

    Private Sub cmdYes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYes.Click
        m_response = ResponseYes
        If chkPredefinedDeleteOption.CheckState = CheckState.Checked Then
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PredefinedDeleteOption", CStr(ResponseYes))
        End If
        Me.Close()
    End Sub

    Private Sub cmdYesToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYesToAll.Click
        m_response = ResponseYesToAll
        If chkPredefinedDeleteOption.CheckState = CheckState.Checked Then
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PredefinedDeleteOption", CStr(ResponseYesToAll))
        End If
        Me.Close()
    End Sub

    Private Sub frmYesNoPrompt_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        Dim hForm As Object = Me
        YSUtil_SetTheme(hForm)
        SetControlsWithLocalStrings()
        ' Replaces the text set from ID 176 a moment earlier. It becomes text 246, then the file
        ' path, a line break and text 247, so the path sits between two localized phrases.
        lblWindowMessage.Text = YSUtil_GetHelpForControl(m_langStrings, "246") + m_filePath + vbCrLf + YSUtil_GetHelpForControl(m_langStrings, "247")
        YSUtil_CenterForm(Me)
        ' Brings the prompt in front of other windows once it has been themed, filled in and
        ' centred.
        SetForegroundWindow(Me.Handle.ToInt32())
        Exit Sub
ErrorHandler:
        ' An error during loading is only reported. The form then shows with whatever captions
        ' were set before the failure.
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "AttachmentSave.frmYesNoPrompt.Form_Load")
    End Sub

    ''' <summary>
    ''' Sets the title and button captions from string IDs 175 to 180. The message text set here is
    ''' overwritten by the load handler right after this call.
    ''' </summary>
    Private Sub SetControlsWithLocalStrings()

        Me.Text = YSUtil_GetHelpForControl(m_langStrings, "175")
        lblWindowMessage.Text = YSUtil_GetHelpForControl(m_langStrings, "176")
        cmdYes.Text = YSUtil_GetHelpForControl(m_langStrings, "177")
        cmdYesToAll.Text = YSUtil_GetHelpForControl(m_langStrings, "178")
        cmdNo.Text = YSUtil_GetHelpForControl(m_langStrings, "179")
        cmdNoToAll.Text = YSUtil_GetHelpForControl(m_langStrings, "180")

    End Sub

End Class 'frmYesNoPrompt
