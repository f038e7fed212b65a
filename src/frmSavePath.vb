' Hosts a save-file dialog that proposes a name for an attachment and remembers the folder last
' saved to. The form itself is never meant to be seen. A caller calls SaveAs, which reads the
' remembered folder from the application's settings and seeds the dialog with it. When the user
' confirms, SaveAs writes the chosen folder back, so the next call opens there.
Option Strict Off
Option Explicit On

Imports ElnetoShared.CYSUtil
Imports AttachmentSave.AttachmentSaveShared.AttachmentSaveRoutines

Friend Class frmSavePath
    Const m_cdlOFNOverwritePrompt As Integer = 2

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The form only carries the dialog component and the theme, so it is hidden as soon as it
    ''' loads.
    ''' </summary>
    Private Sub frmSavePath_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim hForm As Object = Me

        YSUtil_SetTheme(hForm)
        Me.Visible = False

    End Sub

    ''' <summary>
    ''' Returns the full path picked in the dialog, or an empty string when the user cancels or an
    ''' error occurs. savePath is read but never changed.
    ''' </summary>
    Public Function SaveAs(ByRef savePath As String) As String

        On Error GoTo ErrorHandler

        Dim myPath, myFileName, myExtension, splitFilePath As String
        Dim myCount As Integer
        Dim myResult As MsgBoxResult
        Dim mruPath As String

        SaveAs = ""
        ' The remembered folder is kept in per-user settings under the application title, section
        ' AttachmentSave. An empty default means no folder has been stored yet.
        mruPath = GetSetting(YSUtil_GetAppTitle, "AttachmentSave", "SaveAsMRUPath", "")
        WriteToLog("SaveAs", "Entering SaveAs with: " + savePath)
        WriteToLog("SaveAs", "MRU path: " + mruPath)

        ' With a stored folder, only the file name part is proposed so the dialog opens in that
        ' folder. For C:\Temp\report.pdf and a stored D:\Saved, the dialog shows report.pdf inside
        ' D:\Saved. A name with no backslash, or no stored folder, is passed whole.
        If mruPath <> "" Then
            myCount = InStrRev(savePath, "\")
            If myCount <> 0 Then
                myPath = Mid(savePath, 1, myCount)
                myFileName = Microsoft.VisualBasic.Right(savePath, Len(savePath) - myCount)
                SaveFileDialog1.FileName = myFileName
                SaveFileDialog1.InitialDirectory = mruPath
            Else
                SaveFileDialog1.FileName = savePath
            End If
        Else
            SaveFileDialog1.FileName = savePath
        End If

        ' The extension is whatever follows the last dot of the file name: "report.v2.pdf" gives
        ' "pdf". With no dot there, DefaultExt keeps its previous value.
        myCount = InStrRev(savePath, ".")
        ' Comparing against the last backslash skips dots in folder names. In C:\a.b\file the dot
        ' at 5 comes before the backslash at 7, so no extension is taken.
        If myCount > InStrRev(savePath, "\") Then
            myExtension = Microsoft.VisualBasic.Right(savePath, Len(savePath) - myCount)
            WriteToLog("SaveAs", "File Extension: " + myExtension)
            SaveFileDialog1.DefaultExt = myExtension
        End If

        SaveFileDialog1.Title = "Attachment Save"
        SaveFileDialog1.Filter = "All Files (*.*)|*.*"
        SaveFileDialog1.AddExtension = True

        myResult = SaveFileDialog1.ShowDialog()
        ' Only a confirmed dialog returns a path and replaces the stored folder with the folder of
        ' the chosen file.
        If myResult = MsgBoxResult.Ok Then
            SaveAs = SaveFileDialog1.FileName
            splitFilePath = SaveAs
            If splitFilePath <> "" Then
                mruPath = System.IO.Path.GetDirectoryName(splitFilePath)
                WriteToLog("SaveAs", "Switching mru path to: " + mruPath)
                SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SaveAsMRUPath", mruPath)
            End If
        End If
        Me.Close()
        Exit Function
ErrorHandler:
        SaveAs = ""
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxStyle.OkOnly, "AttachmentSave.SaveAs")

    End Function

End Class 'frmSavePath
