' Stamps one date on a file's creation, last-write and last-access times after logging the change.
' The date string is parsed with CDate, which follows the current culture. A string it cannot
' parse, or a file that cannot be updated, ends in a message box and a False return.
Option Strict On
Option Explicit On
Imports ElnetoShared
Imports System.IO
Namespace AttachmentSaveShared
Public Module ManipulateFileTime
    Public Function ChangeDateTo(ByRef pathFileName As String, ByVal newCreatedDate As String) As Boolean
        Const functionName As String = "ChangeDateTo"
        On Error GoTo ErrHandler
        Dim retVal As Boolean = False
        Dim fi As FileInfo

        Dim msg As String = "Changing date of " & pathFileName & " to " & newCreatedDate
        AttachmentSaveRoutines.WriteToLog(functionName, msg)
        fi = New FileInfo(pathFileName)
        fi.CreationTime = CDate(newCreatedDate)
        fi.LastWriteTime = CDate(newCreatedDate)
        fi.LastAccessTime = CDate(newCreatedDate)
        Return True
ErrHandler:
        msg = "Error occurred changing file creation time.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, CType(MsgBoxStyle.OkOnly, MsgBoxResult), "AttachmentSave.ChangeDateTo")
        Return retVal
    End Function
End Module
End Namespace
