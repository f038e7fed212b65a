' Handles three Outlook events for the attachment-save module: a mail arriving in Deleted Items,
' an item arriving in a watched user folder, and the toolbar button. For a deleted mail, the code
' scans the body for links to files on disk and moves each linked file to the Recycle Bin, either
' after asking or by a stored option. The answers "yes to all" and "no to all" carry over through
' m_resetNeeded, m_resetCount and the two ...ToAllWanted fields until a batch of selected mails
' has been counted down. The folder handler and the button both call LoadSettings, build a save
' folder from m_savePath (optionally mirroring the Outlook folder path), and pass each item to the
' shared CheckForAttachments routine. The button also sets m_resetNeeded, so the next deletion
' starts a fresh prompt batch. Errors go through On Error handlers that report the last errLine
' marker.
Imports System.IO
Imports System.Windows.Forms
Imports ElnetoShared
Imports ElnetoShared.CYSUtil

Partial Public Class CAttachmentSave
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Used as the caption of the summary message box that AttachmentSaveClick shows when the
    ''' saved-email count is reported.
    ''' </summary>
    Private Const m_explorerToolTip As String = "Attachment Save"

    ''' <summary>
    ''' Runs the link-to-file cleanup for one mail that has just entered Deleted Items. No code path
    ''' assigns the Boolean result, so it is always the default False.
    ''' </summary>
    Private Function HandleDeletedItemsFolderAdd(ByRef item As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim strDirtyBody As String = ""
        Dim strPath As String = ""
        Dim iLink As Integer
        Dim errLine As Integer
        Dim olE As Microsoft.Office.Interop.Outlook.Explorer
        Dim olF As Microsoft.Office.Interop.Outlook.Folder
        Dim olSel As Microsoft.Office.Interop.Outlook.Selection
        Dim fileFound As Boolean

        ' With the default False, the work runs unless the stored flag has been set to True.
        If GetSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", False) = False Then
            Call LoadSettings()

            ' iLink starts at 1 and is passed to CheckForLink on every pass of the loop together
            ' with the body and strPath. After each call, strPath is tested as the path of the
            ' file that the link points to.
            iLink = 1
            Dim strErrorSection As String

            ' Other Outlook item types skip all link handling and return without logging.
            If OutlookTypeName(item) = "MailItem" Then

                strErrorSection = "Connect.DeletedItems_ItemAdd"
                WriteToLog(strErrorSection, "Deleting Item...")

                ' errLine is a progress marker, and the error handler reports its last value
                ' as the "line". Keep the values distinct when adding steps.
                errLine = 0

                ' Get Message Format from Editor
                Dim objEditorFormat As New CEditorFormat
                Dim strMessageFormat As String = objEditorFormat.GetEditorFormat(item)
                objEditorFormat = Nothing

                ' The late-bound wrapper object takes the item, and the body is then read through
                ' that wrapper.
                Dim mailInfo As Object = CreateObject("SSOutlook.SSSafeMailItem")
                mailInfo.item = item

                errLine = 2

                ' TEXT and RTF mails both give the plain body, and HTML gives the markup. Any
                ' other format string leaves strDirtyBody empty, and that empty text is then
                ' passed to CheckForLink.
                Select Case strMessageFormat
                    Case "TEXT"
                        errLine = 4
                        strDirtyBody = mailInfo.body
                    Case "RTF"
                        errLine = 6
                        strDirtyBody = mailInfo.body
                    Case "HTML"
                        errLine = 8
                        strDirtyBody = mailInfo.HTMLBody
                End Select

                errLine = 10
                WriteToLog("Connect.DeletedItems_ItemAdd", "Item: " & strMessageFormat)

                Dim DeletingItem As Boolean = False

                errLine = 11
                ' Without an active explorer window, the whole link loop is skipped, but the batch
                ' counting below still runs.
                olE = m_olApp.ActiveExplorer
                If olE IsNot Nothing Then

                    ' Response starts False for every mail. It is only changed by an answer given
                    ' while DeleteAsked is True.
                    Dim Response As Boolean = False
                    Dim DeleteAsked As Boolean

                    ' m_resetNeeded True marks the start of a new batch. AttachmentSaveClick sets
                    ' it, and the countdown below sets it once m_resetCount runs out.
                    If m_resetNeeded = True Then
                        errLine = 12
                        olF = olE.CurrentFolder
                        ' When the current folder is named "Personal Folders", no prompt is shown.
                        ' Files are then deleted only if m_yesToAllWanted is still set from
                        ' earlier.
                        If olF.Name <> "Personal Folders" Then
                            errLine = 13
                            olSel = olE.Selection
                            ' The number of selected mails becomes the batch size that each later
                            ' "to all" answer counts down, and both "to all" flags are cleared for
                            ' the new batch.
                            m_resetCount = olSel.Count
                            DeleteAsked = True
                            m_yesToAllWanted = False
                            m_noToAllWanted = False
                            olSel = Nothing
                        Else
                            DeleteAsked = False
                        End If
                        olF = Nothing
                    Else
                        DeleteAsked = False
                    End If

                    errLine = 14
                    ' Each link whose file exists may be deleted. A link whose file is missing is
                    ' only logged.
                    Do While AttachmentSaveShared.AttachmentSaveExtended.CheckForLink(strDirtyBody, iLink, strMessageFormat, strPath, DeletingItem) = True
                        errLine = 16
                        fileFound = My.Computer.FileSystem.FileExists(strPath)
                        errLine = 18
                        If fileFound = True Then
                            If DeleteAsked = True Then
                                errLine = 20
                                Dim intResponse As Integer

                                ' A stored non-zero PredefinedDeleteOption takes the place of the
                                ' dialog. Code 3 deletes this file, 1 keeps it, 4 deletes and stops
                                ' asking for the batch, and 2 keeps the file and stops asking. Any
                                ' other code leaves Response as it stands. Response is shared by all
                                ' links of this mail.
                                intResponse = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PredefinedDeleteOption", "0")
                                ' With no stored option ("0"), the dialog asks about this one
                                ' file, and its Response property supplies the code.
                                If intResponse = 0 Then
                                    Dim YesNoPrompt As New frmYesNoPrompt
                                    YesNoPrompt.LangStrings = m_langStrings
                                    YesNoPrompt.FileToBeDeletedPath = strPath
                                    Dim result As DialogResult = YesNoPrompt.ShowDialog()
                                    intResponse = YesNoPrompt.Response
                                    ' The answer is read before Dispose, because the form's
                                    ' property is not used after disposal.
                                    YesNoPrompt.Dispose()
                                End If

                                If intResponse = 3 Then
                                    Response = True
                                End If
                                If intResponse = 1 Then
                                    Response = False
                                End If
                                If intResponse = 4 Then
                                    Response = True
                                    m_yesToAllWanted = True
                                    DeleteAsked = False
                                End If

                                If intResponse = 2 Then
                                    Response = False
                                    m_noToAllWanted = True
                                    DeleteAsked = False
                                End If
                            End If

                            errLine = 22
                            ' m_yesToAllWanted is kept from earlier mails of the batch. So after a
                            ' "yes to all", later links are deleted without asking and without
                            ' changing Response.
                            If Response = True Or m_yesToAllWanted = True Then
                                strErrorSection = "Connect.DeletedItems_ItemAdd"
                                WriteToLog(strErrorSection, "Calling FileExists: " & strPath)

                                If fileFound Then
                                    strErrorSection = "Connect.DeletedItems_ItemAdd"
                                    WriteToLog(strErrorSection, "File: " & strPath & " was found and is being deleted.")
                                    ' The file is sent to the Recycle Bin rather than removed
                                    ' outright.
                                    YSUtil_DeleteToRecycleBin(strPath)
                                Else
                                    strErrorSection = "Connect.DeletedItems_ItemAdd"
                                    WriteToLog(strErrorSection, "FileExists returned not found: '" & My.Computer.FileSystem.FileExists(strPath) & "'")
                                End If

                            End If

                        Else
                            strErrorSection = "Connect.DeletedItems_ItemAdd"
                            WriteToLog(strErrorSection, "FileExists returned not found: '" & My.Computer.FileSystem.FileExists(strPath) & "'")
                        End If

                    Loop
                End If
                errLine = 24

                ' Example: with 3 mails selected and "yes to all" chosen on the first,
                ' m_resetCount goes 3→2 and m_resetNeeded becomes False. The second mail deletes
                ' silently and the count drops to 1. The third brings it to 0, so m_resetNeeded is
                ' True and the next deletion asks again.
                If m_yesToAllWanted = True Or m_noToAllWanted = True Then
                    m_resetCount = m_resetCount - 1

                    If (m_resetCount > 0) = False Then
                        m_resetNeeded = True
                    Else
                        m_resetNeeded = False
                    End If
                End If

                strErrorSection = "Connect.DeletedItems_ItemAdd"
                WriteToLog(strErrorSection, "Deleting Item Finished")
                mailInfo = Nothing

            End If

        Else

            ' On the disabled path, the flag is stored as True again and only a log line is
            ' written.
            SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", True)
            WriteToLog("Connect.DeletedItems_ItemAdd", "Delete action is temporarily disabled")

        End If

        Exit Function
' Reports the last errLine marker and the error text in a message box and in the log, then
' returns.
ErrorHandler:
        Dim myDescription As String = Err.Description
        Dim msg As String = "Error occurred at line " & errLine.ToString & ".  Reason: " & myDescription

        YSUtil_MsgBox(msg, 0, "AttachmentSave.HandleDeletedItemsFolderAdd")
        WriteToLog("HandleDeletedItemsFolderAdd", "Error occurred at line " & errLine.ToString & ".  Reason: " & myDescription)
        Exit Function

    End Function

    ''' <summary>
    ''' Saves the attachments of one item added to a watched folder. The folder's entry and store
    ''' IDs are used to find the Outlook folder that the save path mirrors.
    ''' </summary>
    Private Function HandleUserItemsFolderAdd(ByRef item As Object, ByRef folderEntryId As String, ByRef folderStoreId As String) As Boolean
        On Error GoTo ErrorHandler
        HandleUserItemsFolderAdd = False              'Do not cancel event
        Dim savePath As String = ""
        Dim errLine As Integer
        Dim attachmentsFound As Boolean

        Dim errorSection As String
        Dim errorDescription As String

        ' When the stored AutomaticMode is "0", nothing is saved, and the function returns True
        ' instead of the False set above.
        If GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AutomaticMode", "0") = "0" Then
            HandleUserItemsFolderAdd = True
            errorSection = "CheckItemForAttachments"
            errorDescription = "Automatic Mode is OFF with subject '" & item.Subject & "'"
            Call WriteToLog(errorSection, errorDescription)
            Exit Function
        End If

        Call LoadSettings()

        ' After LoadSettings, the field m_automaticMode must also be 1. Otherwise the function
        ' returns False without saving.
        If m_automaticMode = 1 Then
            errLine = 2
            errorSection = "CheckItemForAttachments"
            errorDescription = "Entering CheckItemForAttachments with subject '" & item.Subject & "'"
            Call WriteToLog(errorSection, errorDescription)
            errLine = 4

            Dim selectedItem As Object
            selectedItem = item
            ' The shared removal counter is reset so that only this item's removals are counted.
            AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount = 0

            Dim olF As Microsoft.Office.Interop.Outlook.MAPIFolder

            errLine = 14

            If m_imitateOutlookFolders <> 0 Then

                ' If the folder cannot be found from the two IDs, the path-building block is
                ' skipped and savePath keeps its initial value.
                olF = m_engine.YSGetFolder(folderEntryId, folderStoreId)

                If olF IsNot Nothing Then

                    errLine = 22

                    Dim folderPath As String = olF.FolderPath

                    If folderPath <> "" Then

                        If m_includeMailboxName = 0 Then

                            If folderPath.StartsWith("\\") Then

                                ' Removes the leading mailbox part. For "\\Store\Inbox\Reports",
                                ' the search from index 3 finds the backslash at 7, leaving
                                ' "\Inbox\Reports".
                                Dim index As Integer = folderPath.IndexOf("\"c, 3)
                                If index <> -1 Then
                                    folderPath = folderPath.Substring(index)
                                End If

                            End If

                        End If

                        ' MakeValidPath is given "-" as its second argument before the folder path
                        ' is joined under m_savePath.
                        folderPath = MakeValidPath(folderPath, "-")

                        savePath = m_savePath & folderPath & "\"           'Note the first directory separator (\) and the last directory separator (\)
                    Else
                        ' An empty FolderPath falls back to the folder's display name as one
                        ' subfolder.
                        Dim folderName As String = olF.Name
                        savePath = m_savePath & folderName & "\"
                    End If

                    ' With CompareMethod.Text, an encoded "%2f" also matches. Both the encoded and
                    ' the plain forward slash become "-" so that they do not create extra
                    ' directory levels.
                    savePath = Replace(savePath, "%2F", "-", 1, -1, CompareMethod.Text)
                    savePath = Replace(savePath, "/", "-", 1, -1, CompareMethod.Text)

                    Dim startsWith2Backslashes As Boolean = False
                    ' Replace("\\", "\") would also shrink a UNC root such as "\\server\share\" to
                    ' "\server\share\", so one backslash is put back in front when the path
                    ' started with two.
                    If savePath.StartsWith("\\") Then
                        startsWith2Backslashes = True
                    End If

                    savePath = savePath.Replace("\\", "\")
                    If startsWith2Backslashes Then
                        savePath = "\" & savePath
                    End If

                    errorSection = "HandleUserItemsFolderAdd"
                    errorDescription = "Include Mailbox Name Path: " & savePath
                    Call WriteToLog(errorSection, errorDescription)

                    ' Creates the mirrored directory chain before any attachment is written into
                    ' it.
                    Call YSUtil_MakeFullPath(savePath)

                End If

                olF = Nothing
            Else

                errLine = 23

                savePath = m_savePath

            End If

            errLine = 20

            ' Writes each effective setting and the final save path to the log before processing,
            ' for diagnosing a run.
            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Save All Attachments: " & m_saveAllAttachments
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Post Pocessing (read, unread, delete): " & m_postProcessing
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Remove Attachment After Processing: " & m_removeAttachment
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Mimic Outlook Folders: " & m_imitateOutlookFolders
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Include Mailbox Name: " & m_includeMailboxName
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Error Prompt: " & m_errorPrompt
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Add URL: " & m_addURL
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Root Save Path: " & savePath
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Read write change (none, ro, rw): " & m_readWrite
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Automatic Rename: " & m_automaticRename
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Send Remove Attachments: " & m_sendRemoveAttachments
            Call WriteToLog(errorSection, errorDescription)

            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Send Delete Attachments: " & m_sendDeleteAttachments
            Call WriteToLog(errorSection, errorDescription)

            errLine = 30
            ' The shared routine does the saving, post-processing and removal for this one item,
            ' writing into savePath.
            attachmentsFound = AttachmentSaveShared.AttachmentSaveRoutines.CheckForAttachments(selectedItem, m_saveAllAttachments, m_postProcessing, m_errorPrompt, m_addURL, m_removeAttachment, m_readWrite, savePath, False)
            errLine = 38
            errorSection = "HandleUserItemsFolderAdd"
            errorDescription = "Leaving HandleUserItemsFolderAdd"
            Call WriteToLog(errorSection, errorDescription)

        End If

        Exit Function
' Same reporting as the delete handler: a message box and a log line that contain the last errLine
' marker.
ErrorHandler:

        Dim myDescription As String = Err.Description
        Dim msg As String = "Error occurred at line " & errLine.ToString & ".  Reason: " & myDescription

        YSUtil_MsgBox(msg, 0, "AttachmentSave.HandleUserItemsFolderAdd")
        WriteToLog("HandleUserItemsFolderAdd", "Error occurred at line " & errLine.ToString & ".  Reason: " & myDescription)
        Exit Function

    End Function

    ''' <summary>
    ''' Handles the toolbar button: it saves attachments for every mail selected in the active
    ''' explorer and then shows a summary.
    ''' </summary>
    Private Sub AttachmentSaveClick()
        On Error GoTo ErrorHandler
        Dim strMsg As String
        Dim errorDescription As String
        Dim errorSection As String
        Dim errLine As Integer
        errLine = 2

        Dim bFound As Boolean
        Dim isDemo As Boolean

        errorSection = "AttachmentSaveButton"
        errorDescription = "Entering AttachmentSaveButton"
        WriteToLog(errorSection, errorDescription)

        ' Starts a fresh delete-prompt batch, so the next Deleted Items arrival asks again and
        ' records a new m_resetCount.
        m_resetNeeded = True

        errLine = 4
        LoadSettings()

        errLine = 6
        Cursor.Current = Cursors.WaitCursor

        ' Both shared counters are cleared so that the summary below reflects only this click.
        AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount = 0
        AttachmentSaveShared.AttachmentSaveRoutines.EmailsSavedCount = 0

        Dim olE As Microsoft.Office.Interop.Outlook.Explorer
        Dim olApp As Microsoft.Office.Interop.Outlook.Application

        ' If no explorer is active, the later uses of olE raise an error, and the handler below
        ' reports it.
        olApp = m_engine.olApp
        olE = olApp.ActiveExplorer

        Dim olF As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim savePath As String
        errLine = 14
        If m_imitateOutlookFolders <> 0 Then

            ' The save path mirrors the folder currently shown in the explorer, not the folder
            ' that each selected item is stored in.
            olF = olE.CurrentFolder
            errLine = 22

            Dim folderPath As String = olF.FolderPath
            errorSection = "AttachmentSaveButton"
            errorDescription = "Raw Outlook Path: " & folderPath
            WriteToLog(errorSection, errorDescription)

            ' Here "%2F" is replaced before the mailbox part is stripped, and a plain "/" is left
            ' for MakeValidPath.
            If folderPath.Contains("%2F") Then
                folderPath = folderPath.Replace("%2F", "-")
            End If

            If folderPath <> "" Then

                If m_includeMailboxName = 0 Then

                    If folderPath.StartsWith("\\") Then

                        ' As in the folder handler, for "\\Store\Inbox" the backslash at index 7
                        ' is found and "\Inbox" is kept.
                        Dim index As Integer = folderPath.IndexOf("\"c, 3)
                        If index <> -1 Then
                            folderPath = folderPath.Substring(index)
                        End If

                    End If

                End If

                folderPath = MakeValidPath(folderPath, "-")
                savePath = m_savePath & folderPath & "\"           'Note the first directory separator (\) and the last directory separator (\)

            Else
                Dim folderName As String = olF.Name
                savePath = m_savePath & folderName & "\"
            End If

            Dim startsWith2Backslashes As Boolean = False
            If savePath.StartsWith("\\") Then
                startsWith2Backslashes = True
            End If

            ' A single Replace pass turns each "\\" pair into "\". The leading UNC pair is
            ' restored just below.
            savePath = savePath.Replace("\\", "\")
            If startsWith2Backslashes Then
                savePath = "\" & savePath
            End If

            errorSection = "AttachmentSaveButton"
            errorDescription = "Include Mailbox Name Path: " & savePath
            Call WriteToLog(errorSection, errorDescription)

            ' Creates the mirrored directory chain before any attachment is written into it.
            Call YSUtil_MakeFullPath(savePath)
            olF = Nothing
        Else

            errLine = 23

            savePath = m_savePath

        End If
        errLine = 20

        errorSection = "AttachmentSaveButton"
        errorDescription = "Save All Attachments: " & m_saveAllAttachments
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Post Pocessing (read, unread, delete): " & m_postProcessing
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Remove Attachment After Processing: " & m_removeAttachment
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Mimic Outlook Folders: " & m_imitateOutlookFolders
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Include Mailbox Name: " & m_includeMailboxName
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Error Prompt: " & m_errorPrompt
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Add URL: " & m_addURL
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Root Save Path: " & savePath
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Read write change (none, ro, rw): " & m_readWrite
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Automatic Rename: " & m_automaticRename
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Send Remove Attachments: " & m_sendRemoveAttachments
        Call WriteToLog(errorSection, errorDescription)

        errorSection = "AttachmentSaveButton"
        errorDescription = "Send Delete Attachments: " & m_sendDeleteAttachments
        Call WriteToLog(errorSection, errorDescription)

        ' ButtonClicked is "1" while the selection is being processed, and it is set back to "0"
        ' after the summary on the normal path.
        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ButtonClicked", "1")
        errLine = 30

        Dim oExpSelection As Microsoft.Office.Interop.Outlook.Selection
        oExpSelection = olE.Selection
        Dim iCurrent As Integer
        Dim olItem As Object
        errLine = 32
        ' Selection is 1-based, and items are visited from the last to the first. The same
        ' savePath is used for each item.
        For iCurrent = oExpSelection.Count To 1 Step -1
            errLine = 34
            olItem = oExpSelection(iCurrent)
            errLine = 36

            bFound = AttachmentSaveShared.AttachmentSaveRoutines.CheckForAttachments(olItem, m_saveAllAttachments, m_postProcessing, m_errorPrompt, m_addURL, m_removeAttachment, m_readWrite, savePath, False)

            If isDemo = True And bFound = True Then
                m_demoCount += 1
            End If
            olItem = Nothing
            errLine = 38
        Next
        Dim AttachmentsSaved As Integer

        If AttachmentSaveShared.AttachmentSaveRoutines.EmailsSavedCount > 0 And AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount = 0 Then
            ' Assigning the Double quotient to an Integer rounds to even: 6 saves give 3, 5 gives
            ' 2 (2.5), and 3 gives 2 (1.5).
            AttachmentsSaved = AttachmentSaveShared.AttachmentSaveRoutines.EmailsSavedCount / 2

            If AttachmentsSaved = 1 Then
                ' The text is built from language strings 277, the count, and 299 for exactly one
                ' or 300 otherwise.
                strMsg = YSUtil_GetHelpForControl(m_langStrings, CStr(277)) & "  " & CStr(AttachmentsSaved) & YSUtil_GetHelpForControl(m_langStrings, CStr(299))

                MsgBox(strMsg, , m_explorerToolTip)
            Else
                strMsg = YSUtil_GetHelpForControl(m_langStrings, CStr(277)) & "  " & CStr(AttachmentsSaved) & YSUtil_GetHelpForControl(m_langStrings, CStr(300))

                MsgBox(strMsg, , m_explorerToolTip)
            End If
        Else
            ' This branch also runs when both counters are 0. It then reports a count of 0 using
            ' string 302.
            If AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount = 1 Then
                strMsg = YSUtil_GetHelpForControl(m_langStrings, CStr(277)) & "  " & CStr(AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount) & YSUtil_GetHelpForControl(m_langStrings, CStr(301))
                MsgBox(strMsg, 0, YSUtil_GetHelpForControl(m_langStrings, CStr(146)))
            Else
                strMsg = YSUtil_GetHelpForControl(m_langStrings, CStr(277)) & "  " & CStr(AttachmentSaveShared.AttachmentSaveRoutines.AttachmentsRemovedCount) & YSUtil_GetHelpForControl(m_langStrings, CStr(302))
                MsgBox(strMsg, 0, YSUtil_GetHelpForControl(m_langStrings, CStr(146)))
            End If
        End If


        ' COM references to the selection, explorer and application are released before the flag
        ' is reset.
        oExpSelection = Nothing
        olE = Nothing
        olApp = Nothing
        oExpSelection = Nothing

        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ButtonClicked", "0")

        errorSection = "AttachmentSaveButton"
        errorDescription = "Leaving AttachmentSaveButton"
        WriteToLog(errorSection, errorDescription)

        Cursor.Current = Cursors.Default

        Exit Sub

' Restores the cursor and clears OptionalRenameWanted, then reports the last errLine marker in a
' message box and in the log.
ErrorHandler:
        Cursor.Current = Cursors.Default
        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "OptionalRenameWanted", "0")
        Dim msg As String = "Error occurred on line: " & errLine.ToString & "; Reason: " & Err.Description
        YSUtil_MsgBox(msg, 0, "AttachmentSave.AttachmentSaveButton")
        WriteToLog("AttachmentSaveButton", "Error on Line: " & errLine.ToString & " : " & Err.Description)

        Exit Sub
    End Sub

End Class
