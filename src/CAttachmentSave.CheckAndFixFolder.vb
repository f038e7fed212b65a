Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports ElnetoShared.CYSUtil
Imports AttachmentSave.AttachmentSaveShared.AttachmentSaveRoutines

Partial Public Class CAttachmentSave
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Checks that a remembered folder still exists at FullPath. The folder is matched by its
    ''' EntryID and StoreID together. On a move, the new IDs are written into myFolder and FixedIt
    ''' is set. FixedIt is only ever set to True here, never cleared, so the caller must start it
    ''' at False. olApp must be supplied on any call made while no session exists yet.
    ''' </summary>
    Public Function CheckAndFixFolder(ByRef myFolder As ElnetoShared.CFolder, ByRef FixedIt As Boolean, ByVal FullPath As String, Optional ByVal olApp As Microsoft.Office.Interop.Outlook.Application = Nothing) As Boolean
        Dim myNS As Microsoft.Office.Interop.Outlook.NameSpace
        Dim rdoFolder As Redemption.RDOFolder

        On Error GoTo ErrorHandler
        If m_rdoSession Is Nothing Then
            myNS = olApp.GetNamespace("MAPI")
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            ' Hands Outlook's logged-on MAPI session to the Redemption session, so folders are
            ' looked up in the same profile without a separate logon.
            m_rdoSession.MAPIOBJECT = myNS.MAPIOBJECT
            myNS = Nothing
        End If

        If FullPath <> vbNullString Then
            rdoFolder = m_rdoSession.GetFolderFromPath(FullPath)
            If Not rdoFolder Is Nothing Then
                'We've found the folder in its original location...
                If rdoFolder.EntryID = myFolder.EntryId And rdoFolder.StoreID = myFolder.StoreId Then
                    'If things are still the same, life is good...
                    YSUtil_MsgBox("Folder " + FullPath + " found.", MsgBoxResult.Ok, "AttachmentSave.CheckAndFixFolder")
                    WriteToLog("CheckAndFixFolder", "Folder " + FullPath + " found.")
                    CheckAndFixFolder = True
                    Exit Function
                Else
                    'We've found the folder, but at some new location.
                    YSUtil_MsgBox("Folder " + FullPath + " fixed.", MsgBoxResult.Ok, "AttachmentSave.CheckAndFixFolder")
                    myFolder.EntryId = rdoFolder.EntryID
                    myFolder.StoreId = rdoFolder.StoreID
                    FixedIt = True
                End If
            End If
        Else
            ' An empty path is treated the same as a folder that was not found.
            rdoFolder = Nothing
        End If


        If rdoFolder Is Nothing Then
            YSUtil_MsgBox("Folder " + FullPath + " missing.", MsgBoxResult.Ok, "AttachmentSave.CheckAndFixFolder")
            MessageBox.Show("Folder " + FullPath + " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        ' This is also reached after a repair, so False only means the folder was not found
        ' unchanged. The caller reads FixedIt to learn whether myFolder was rewritten and needs
        ' saving.
        CheckAndFixFolder = False
        Exit Function
ErrorHandler:
        ' An error raised before a folder was obtained is reported as a missing folder, and
        ' then as an error.
        If rdoFolder Is Nothing Then
            YSUtil_MsgBox("Folder " + FullPath + " missing.", MsgBoxResult.Ok, "AttachmentSave.CheckAndFixFolder")
            MessageBox.Show("Folder " + FullPath + " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "AttachmentSave.CheckAndFixFolder")
        CheckAndFixFolder = False
    End Function
End Class
