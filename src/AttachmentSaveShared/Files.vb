' Waits up to about two seconds for a file to become openable for reading. WaitForFile picks one
' of two probes from the application's registry settings. One is the .NET File.OpenRead call; the
' other is a Win32 CreateFileA call asking for exclusive access, which fails while any other
' handle is open. It polls in a loop, pumping window messages between tries, closes whatever it
' managed to open, logs each stage through WriteToLog, and returns True only if an open succeeded.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Imports ElnetoShared
Imports System.IO
Imports System.Windows.Forms

Namespace AttachmentSaveShared
Public Module Files
    ''' <summary>
    ''' Passed to CreateFileA with every field zeroed except the size, meaning no security
    ''' descriptor and a handle that child processes do not inherit.
    ''' </summary>
    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Int32
        Dim lpSecurityDescriptor As Int32
        Dim bInheritHandle As Int32
    End Structure

    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    Private Const GENERIC_READ As Integer = &H80000000
    Private Const NO_SHARING As Integer = &H0
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const OPEN_EXISTING As Short = 3
    Private Const FILE_INVALID_HANDLE As Integer = -1


    Private Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (
        ByVal lpFileName As String,
        ByVal dwDesiredAccess As Int32,
        ByVal dwShareMode As Int32,
        ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES,
        ByVal dwCreationDisposition As Int32,
        ByVal dwFlagsAndAttributes As Int32,
        ByVal hTemplateFile As Int32) As Int32
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32

    Public Function WaitForFile(ByRef strPath As String, ByRef section As String, ByRef friendlyName As String) As Boolean
        Const functionName As String = "WaitForFile"
        On Error GoTo ErrHandler
        Dim result As Boolean = False

        ' GetSetting reads the VB program-settings area of the registry; any value other than
        ' "New" selects the CreateFile probe.
        Dim waitMode As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSave", "WaitForFileMethod", "New")
        Dim sa As SECURITY_ATTRIBUTES
        Dim lastLineNumber As Integer = 2
        sa.bInheritHandle = 0
        sa.lpSecurityDescriptor = 0
        lastLineNumber = 4
        ' 12 is the byte size of the structure: three 4-byte Int32 fields.
        sa.nLength = 12
        Dim bKeepTrying As Boolean = True
        lastLineNumber = 6
        Dim start_time As Date = Now
        WriteToLog(section, functionName, "Entering with " & strPath)
        WriteToLog(section, functionName, "Using " & waitMode & " method to wait for file")

        Dim elapsed As Integer
        Dim hFile As Int32
        Dim fileStream As System.IO.FileStream = Nothing

        lastLineNumber = 8
        Do While bKeepTrying
            lastLineNumber = 10
            If waitMode = "New" Then
                ' From here on, errors in this function resume at the next statement instead of
                ' going to ErrHandler, for the rest of the call.
                On Error Resume Next
                Err.Clear()
                ' OpenRead allows other readers, so it succeeds while another process only reads
                ' the file; hFile is set to 0 or -1 below purely as a success flag, not a real
                ' handle.
                fileStream = File.OpenRead(strPath)
                If Err.Number <> 0 Then
                    hFile = FILE_INVALID_HANDLE
                Else
                    hFile = 0
                End If
            Else
                ' Share mode 0 asks for exclusive access; CreateFileA returns -1 when the file is
                ' missing or held open by anyone else.
                hFile = CreateFile(strPath, GENERIC_READ, NO_SHARING, sa, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            End If
            If hFile = FILE_INVALID_HANDLE Then
                lastLineNumber = 12
                ' Whole seconds since the first try; a value above 1 means at least 2 seconds have
                ' passed, which ends the wait as a failure.
                elapsed = CInt(Math.Abs(DateDiff(DateInterval.Second, start_time, Now)))
                If elapsed > 1 Then
                    lastLineNumber = 14
                    bKeepTrying = False
                    Exit Do
                End If
            Else
                WriteToLog(section, functionName, "File opened normally")
                bKeepTrying = False
                lastLineNumber = 16
                Exit Do
            End If
            lastLineNumber = 18
            ' No sleep is taken between tries, so DoEvents keeps the window responsive while the
            ' loop retries as fast as it can.
            Application.DoEvents()
            lastLineNumber = 19
        Loop

        ' The probe handle is closed at once so the wait itself does not keep the file locked.
        If hFile <> FILE_INVALID_HANDLE Then
            lastLineNumber = 20
            result = True
            If waitMode = "New" Then
                If Not fileStream Is Nothing Then
                    lastLineNumber = 21
                    fileStream.Close()
                    fileStream.Dispose()
                    fileStream = Nothing
                End If
            Else
                lastLineNumber = 22
                CloseHandle(hFile)
            End If
        Else
            lastLineNumber = 23
            ' LastDllError holds the CreateFileA failure code; in New mode it carries whatever an
            ' earlier platform call left there.
            WriteToLog(section, functionName, "File never opened: " & CStr(Err.LastDllError))
            fileStream = Nothing
        End If

        lastLineNumber = 24
        WriteToLog(section, functionName, "Leaving")

        Return result

ErrHandler:
        Dim msg As String = "Error occurred. LastLineNumber: " & CStr(lastLineNumber) & vbCrLf & " Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section & ".WaitForFile")

        Return result

    End Function
    ''' <summary>
    ''' A fresh CLog is created for each message.
    ''' </summary>
    Private Sub WriteToLog(ByRef section As String, ByRef functionName As String, ByRef msg As String)
        Dim log As New CLog
        log.SaveMessage(section, functionName, msg, False)
        log = Nothing
    End Sub
End Module
End Namespace
