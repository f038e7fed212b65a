' Cleans Outlook mail items of the link text and placeholder paperclip attachments that saved
' attachments leave behind, and passes sent items on to attachment saving.
' ReplaceLinksWithAttachments and JustEraseLinks both detect the editor format with CEditorFormat
' and read the body once. They then loop on CheckForLink, rewrite the item's Body, RTFBody or
' HTMLBody to suit that format, and save it. The leading characters of m_olApp.Version decide
' which body property is edited and which highlight mode CheckForLink gets.
' HandleSentItemsFolderAdd loads the settings and builds a target folder, optionally mirroring the
' Sent Items folder path cleaned by MakeValidPath. It then hands the item to CheckForAttachments.
Option Strict Off
Option Explicit On

Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.CEditorFormat
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports AttachmentSave.AttachmentSaveShared.AttachmentSaveExtended
Imports AttachmentSave.AttachmentSaveShared.AttachmentSaveRoutines
Imports System.IO

Partial Public Class CAttachmentSave
    Implements IModuleAPI

    'Implement all variables from prefs file

    Private Function ReplaceLinksWithAttachments(ByRef olItem As Object) As Boolean

        ' Deletes placeholder paperclip attachments, then walks each file link in the body, lets
        ' TestAttachmentLink act on the link's path, and strips the link text the way the editor
        ' format needs. Any runtime error jumps to PROC_ERR, and errLine holds the last checkpoint
        ' reached.
        On Error GoTo PROC_ERR

        Dim currentEditorFormat As String
        Dim olItemBody As String
        Dim olItemBodyHTML As String
        Dim errLine As Integer
        Dim startPos As Integer
        Dim urlText As String
        Dim useNewHighlight As Boolean
        Dim bLinkReplaced As Boolean
        Dim oAttachment, oAttachments As Object
        Dim i As Integer
        Dim version As String
        Dim attachmentDisplayName, attachmentFileName As String

        errLine = 2
        olItemBody = ""
        urlText = ""
        olItemBodyHTML = ""

        errLine = 4
        Dim objEditorFormat As CEditorFormat = New CEditorFormat
        currentEditorFormat = objEditorFormat.GetEditorFormat(olItem)
        objEditorFormat = Nothing

        WriteToLog("ReplaceLinksWithAttachments", "Starting (with format " & currentEditorFormat & ")")
        WriteToLog("ReplaceLinksWithAttachments", "Raw format " & olItem.BodyFormat.ToString & " (HTML=2)")

        'Fix for new hires and people that swear outlook saved
        'attachments in HTML items as type 6.  Could loop through
        'the attachments, test type, get fileName, then delete paperclip.

        errLine = 6
        errLine = 14
        oAttachments = olItem.Attachments

        Dim attachmentCount As Integer
        errLine = 16
        attachmentCount = oAttachments.Count
        ' Counts down because Delete removes an entry from the 1-based collection and shifts the
        ' later ones, so counting up would skip the attachment after each deleted one;
        ' attachmentCount is read once, which only stays valid in this order.
        For i = attachmentCount To 1 Step -1
            errLine = 18
            oAttachment = oAttachments.Item(i)

            errLine = 200
            WriteToLog("ReplaceLinksWithAttachments", "attachment.Type: " & oAttachment.Type)
            errLine = 206
            attachmentDisplayName = oAttachment.DisplayName
            errLine = 208
            ' For an OLE attachment in an RTF item, FileName is not read and an empty name is
            ' used, so such an attachment can match the paperclip test only by its display name.
            If oAttachment.Type = Outlook.OlAttachmentType.olOLE AndAlso _
                             currentEditorFormat = "RTF" Then
                attachmentFileName = ""
            Else
                errLine = 210
                attachmentFileName = oAttachment.FileName
            End If


            errLine = 202
            WriteToLog("ReplaceLinksWithAttachments", "attachment.DisplayName: " & attachmentDisplayName)
            errLine = 204
            WriteToLog("ReplaceLinksWithAttachments", "attachment.FileName: " & attachmentFileName)

            errLine = 20
            'Is this a FAKE attachment - aka PAPERCLIP (for forwarded/replied email)
            If (attachmentDisplayName = "Paperclip retained by Attachment Save" Or _
                attachmentFileName = "Paperclip.ico") Then
                WriteToLog("ReplaceLinksWithAttachments", "Before displaying, removing " & oAttachment.fileName)
                oAttachment.Delete()
            End If

            oAttachment = Nothing
        Next

        oAttachments = Nothing

        ' The save commits the paperclip deletions before the body is read below; a failure is
        ' cleared so the link pass still runs.
        errLine = 22
        'ignore any errors
        On Error Resume Next
        olItem.Save()
        Err.Clear()
        On Error GoTo PROC_ERR


        ' Only TEXT, RTF and HTML are handled; for any other format the bodies stay empty. RTF
        ' searches the plain Body, like TEXT. HTML keeps a second copy in olItemBodyHTML, which
        ' the HTML branch below edits cumulatively.
        Select Case currentEditorFormat
            Case "TEXT"
                errLine = 26
                olItemBody = olItem.Body
            Case "RTF"
                errLine = 28
                olItemBody = olItem.Body '.RTFBody
            Case "HTML"
                errLine = 30
                olItemBody = olItem.HTMLBody
                olItemBodyHTML = olItem.HTMLBody
        End Select


        errLine = 32
        startPos = 1


        ' Only the first two characters of the version string are compared, so a version beginning
        ' "9." gives "9." and one beginning "10." gives "10"; here every prefix except "9." turns
        ' on the new highlight mode.
        version = Left(m_olApp.Version, 2)
        If version = "9." Then
            useNewHighlight = False
        Else
            useNewHighlight = True
        End If

        WriteToLog("Connect.SendItem", "WORKING WITH: " & olItemBody)
        ' The search runs over olItemBody as read before the loop; the edits inside write to the
        ' item, not to olItemBody, so later matches come from the original text. urlText is used
        ' after each call, so each pass acts on the link CheckForLink has just reported.
        While CheckForLink(olItemBody, startPos, currentEditorFormat, urlText _
           , useNewHighlight)

            errLine = 34

            bLinkReplaced = TestAttachmentLink(olItem, urlText)

            errLine = 36

            ' Saves at once when TestAttachmentLink reports a replacement, so that change is
            ' stored before the body text is rewritten below.
            If bLinkReplaced Then
                olItem.Save()
            End If

            'We need to delete linked text from the body
            If currentEditorFormat = "TEXT" Then
                WriteToLog("ReplaceLinksWithAttachments", "Erasing url text '" & urlText & "'")
                olItemBodyHTML = olItem.Body
                ' The form with the trailing line break is removed first so the whole line
                ' disappears; the second call catches a link at the very end with no break after
                ' it. Both use text comparison, so case differences in the path still match.
                olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">" & vbCrLf, "", 1, -1, CompareMethod.Text)
                olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">", "", 1, -1, CompareMethod.Text)
                If version = "10" Then
                    ' For version "10", empty lines left at the top are trimmed two characters at
                    ' a time; a body starting with two CRLF pairs before "Hi" becomes "Hi".
                    While Left(olItemBodyHTML, 2) = vbCrLf
                        olItemBodyHTML = Right(olItemBodyHTML, Len(olItemBodyHTML) - 2)
                    End While
                End If
                olItem.Body = olItemBodyHTML
                olItem.Save()
            ElseIf currentEditorFormat = "RTF" Then
                WriteToLog("ReplaceLinksWithAttachments", "Erasing url rtf '" & urlText & "'")

                ' Version "9." edits the plain Body with the same two removals as the TEXT case;
                ' later versions pass RTFBody through EraseString in RTF mode instead.
                If version = "9." Then
                    olItemBodyHTML = olItem.Body
                    olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">" & vbCrLf, "", 1, -1, CompareMethod.Text)
                    olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">", "", 1, -1, CompareMethod.Text)
                    olItem.Body = olItemBodyHTML
                    olItem.Save()
                Else

                    olItemBodyHTML = olItem.RTFBody
                    olItemBodyHTML = EraseString(olItemBodyHTML, "RTF")
                    olItem.RTFBody = olItemBodyHTML
                    olItem.Save()
                End If

            ElseIf currentEditorFormat = "HTML" Then

                ' olItemBodyHTML was loaded once before the loop, so each pass runs EraseString
                ' over the previous pass's result, not a fresh HTMLBody. EraseString gets no
                ' urlText, so what it removes does not depend on the current link.
                olItemBodyHTML = EraseString(olItemBodyHTML, "HTML")
                olItem.HTMLBody = olItemBodyHTML
                olItem.Save()

            End If

            errLine = 38
        End While

        ReplaceLinksWithAttachments = True
        Exit Function
' Shows the last errLine checkpoint reached. The function then returns False, because the
' result was never set.
PROC_ERR:
        Dim msg As String
        Dim response As MsgBoxResult
        msg = "Error occurred at line " & errLine & ".  " _
                & "Reason: " & Err.Description
        response = MsgBoxResult.Ok
        YSUtil_MsgBox(msg, response, "AttachmentSave.ReplaceLinksWithAttachments")

    End Function


    ''' <summary>
    ''' Removes link text from the body without testing the linked files or deleting paperclip
    ''' attachments; in RTF items it also turns the paperclip placeholder text back into the link's
    ''' short file name.
    ''' </summary>
    Private Function JustEraseLinks(ByRef olItem As Object) As Boolean

        'We need to do two things here
        'try and delete the file that was saved (can't).
        'just place paperclip back in email.  Erase link to file.

        On Error GoTo PROC_ERR

        Dim currentEditorFormat As String
        Dim olItemBody As String
        Dim olItemBodyHTML As String
        Dim errLine As Integer
        Dim startPos As Integer
        Dim urlText As String
        Dim shortFileName As String
        Dim bForceSave As Boolean
        Dim version As String
        Dim useNewHighlight As Boolean

        errLine = 2
        olItemBody = ""
        urlText = ""
        olItemBodyHTML = ""

        errLine = 4
        Dim objEditorFormat As CEditorFormat = New CEditorFormat
        currentEditorFormat = objEditorFormat.GetEditorFormat(olItem)
        objEditorFormat = Nothing

        WriteToLog("JustEraseLinks", "Starting (with format & " & currentEditorFormat &
                   "): " & Len(olItem.body))


        errLine = 6
        'ignore any errors
        On Error Resume Next
        olItem.Save()
        Err.Clear()
        On Error GoTo PROC_ERR


        Select Case currentEditorFormat
            Case "TEXT"
                errLine = 26
                olItemBody = olItem.body
            Case "RTF"
                errLine = 28
                olItemBody = olItem.body
            Case "HTML"
                errLine = 30
                olItemBody = olItem.HTMLBody
                olItemBodyHTML = olItem.HTMLBody
        End Select

        errLine = 8
        startPos = 1
        bForceSave = False

        ' Here only version "10" turns on the new highlight mode; "9." and every other prefix
        ' leave it off, which differs from the rule in ReplaceLinksWithAttachments.
        version = Left(m_olApp.version, 2)
        If (version = "10") Then
            useNewHighlight = True
        Else
            useNewHighlight = False
        End If
        While CheckForLink(olItemBody, startPos, currentEditorFormat, urlText _
           , useNewHighlight)

            ' The short name from StripPath is used in the log and in the placeholder text written
            ' for RTF items.
            shortFileName = StripPath(urlText)
            WriteToLog("JustEraseLinks", "Replacing links of " & shortFileName)

            'We need to delete linked text from the body
            If currentEditorFormat = "TEXT" Then
                olItemBodyHTML = olItem.body
                ' Only the form without a trailing line break is removed, using the default binary
                ' comparison, so case must match exactly and the line break stays in the body.
                olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">", "")
                If version = "10" Then
                    While Left(olItemBodyHTML, 2) = vbCrLf
                        olItemBodyHTML = Right(olItemBodyHTML, Len(olItemBodyHTML) - 2)
                    End While
                End If
                olItem.body = olItemBodyHTML
                olItem.Save()
            ElseIf currentEditorFormat = "RTF" Then

                If version = "9." Then
                    olItemBodyHTML = olItem.body
                    'Replace the ONE we need to erase a paperclip on
                    olItemBodyHTML = Replace(olItemBodyHTML, "<< File: Paperclip retained by Attachment Save >>", "<< File: " & shortFileName & " >>")
                    olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">" & vbCrLf, "", 1, -1, CompareMethod.Text)
                    olItemBodyHTML = Replace(olItemBodyHTML, "Attachment saved to " & "<file:///" & urlText & ">", "", 1, -1, CompareMethod.Text)
                    olItem.body = olItemBodyHTML
                    olItem.Save()
                Else
                    olItemBodyHTML = olItem.RTFBody
                    olItemBodyHTML = EraseString(olItemBodyHTML, "RTF")
                    olItemBodyHTML = Replace(olItemBodyHTML, "<< File: Paperclip retained by Attachment Save >>", "<< File: " & shortFileName & " >>")
                    olItem.RTFBody = olItemBodyHTML
                    olItem.Save()
                End If
            ElseIf currentEditorFormat = "HTML" Then

                ' In HTML the edited body is only assigned here; the save is deferred to one call
                ' after the loop through bForceSave.
                olItemBodyHTML = EraseString(olItemBodyHTML, "HTML")
                olItem.HTMLBody = olItemBodyHTML
                bForceSave = True
            End If

            errLine = 38
        End While

        ' bForceSave is set only by the HTML branch, so TEXT and RTF items, already saved per
        ' link, are not saved again here.
        If bForceSave Then
            WriteToLog("JustEraseLinks", "Saving email without links")
            olItem.Save()
        End If

        JustEraseLinks = True
        Exit Function
PROC_ERR:
        Dim msg As String
        Dim response As MsgBoxResult
        msg = "Error occurred at line " & errLine & ".  " _
                & "Reason: " & Err.Description
        response = MsgBoxResult.Ok
        YSUtil_MsgBox(msg, response, "AttachmentSave.JustEraseLinks")
    End Function

    ''' <summary>
    ''' Replaces reserved and invalid path characters with replacementChar while keeping a drive
    ''' colon at position 2. For example, "C:\Sent?Items" becomes "C-\Sent-Items" in the loops and
    ''' "C:\Sent-Items" once the colon is restored. Every other colon and every "#" is replaced too.
    ''' </summary>
    Private Function MakeValidPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String

        ' Any failing step is skipped, and the function returns whatever testResults holds at that
        ' point.
        On Error Resume Next
        Dim Reserved As String, i As Integer
        Dim testResults As String
        Dim x() As Char

        testResults = newDir
        Dim bHasDriveColon = False
        ' Recorded before the loops because the reserved list includes ":" and would otherwise
        ' overwrite the drive colon.
        If Mid(testResults, 2, 1) = ":" Then
            bHasDriveColon = True
        End If

        'then loop remaining reserved characters
        Reserved = "#/:*?<>|"""
        For i = 1 To Len(Reserved)
            testResults = Replace(testResults, Mid(Reserved, i, 1), replacementChar)
        Next i

        'This approach traps illegal characters properly
        x = System.IO.Path.GetInvalidPathChars()
        For Each ch As Char In x
            testResults = Replace(testResults, ch, replacementChar)
        Next

        'A conversion from \\ to \ can be done all day long. Can't
        'handle it directly from the wildcard char.
        testResults = testResults.Replace("\\", "\")
        ' The collapse above makes one non-overlapping pass, so a run of three backslashes ends as
        ' two, and a leading UNC "\\" becomes a single "\".
        If bHasDriveColon Then
            Mid(testResults, 2, 1) = ":"
        End If

        MakeValidPath = testResults

    End Function

    ''' <summary>
    ''' Loads the current settings and returns at once unless the send-delete or send-remove option
    ''' is set. It then works out the folder for the sent item's attachments and passes the item to
    ''' CheckForAttachments with that folder.
    ''' </summary>
    Private Function HandleSentItemsFolderAdd(ByRef item As Object) As Boolean

        Dim imitateOLFolder As String
        Dim newSavePath As String
        Dim bAttachmentsFound As Boolean

        On Error GoTo PROC_ERR
        LoadSettings()

        Dim lastLineNumber As Integer
        lastLineNumber = 4

        If m_sendDeleteAttachments = 0 And m_sendRemoveAttachments = 0 Then
            'Do nothing
            Exit Function
        End If
        lastLineNumber = 14
        ' When mirroring Outlook folders, the target is the save path plus the folder path of the
        ' default Sent Mail folder.
        If m_imitateOutlookFolders <> 0 Then

            Dim objNS As Outlook.NameSpace
            objNS = m_olApp.GetNamespace("MAPI")

            Dim objFolder As Outlook.MAPIFolder
            objFolder = objNS.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)


            'Now we need to get the whole path
            'This possibly includes Inbox/something
            imitateOLFolder = objFolder.FolderPath

            If m_includeMailboxName = 0 Then
                'We need to strip off the mailbox name (first folder) and
                'create a subdir from the inbox
                If imitateOLFolder.StartsWith("\\") Then
                    'It starts with two backslashes!
                    'search for the 3rd backslash and clip from there
                    Dim backslashPos As Integer
                    ' The search starts at zero-based index 3, past the two leading backslashes;
                    ' for "\\Mailbox\Sent Items" it finds index 9 and leaves "\Sent Items". With
                    ' no later backslash, the full path is kept.
                    backslashPos = imitateOLFolder.IndexOf("\"c, 3)
                    If backslashPos <> -1 Then
                        'inbox will be \inbox
                        imitateOLFolder = imitateOLFolder.Substring(backslashPos)
                    End If

                End If
            End If


            Dim replaceChar As String
            replaceChar = "-"
            ' MakeValidPath also reduces a leading "\\" kept with the mailbox name to one
            ' backslash, so the part appended to m_savePath starts with a single "\".
            imitateOLFolder = MakeValidPath(imitateOLFolder, replaceChar)

            'A colon cannot be in a directory name.
            'If there is a root path,
            'prepend \\ (unc case) or drive colon

            newSavePath = m_savePath & imitateOLFolder & "\"
            Dim bIsUNC As Boolean
            bIsUNC = False
            ' Joining the save path, folder path and a final "\" can double backslashes; they are
            ' collapsed and a UNC root's leading pair is restored. "\\server\share\" + "\Sent
            ' Items" + "\" becomes "\server\share\Sent Items\", then "\\server\share\Sent Items\".
            If newSavePath.StartsWith("\\") Then
                bIsUNC = True
            End If
            newSavePath = newSavePath.Replace("\\", "\")
            If bIsUNC Then
                newSavePath = "\" & newSavePath
            End If
            WriteToLog("ProcessSentItems", "Include Mailbox Name Path: " & newSavePath)

            objFolder = Nothing
            objNS = Nothing
            lastLineNumber = 16
            ' The target folder path goes to YSUtil_MakeFullPath before any attachment is handled;
            ' without mirroring, m_savePath is used unchanged.
            YSUtil_MakeFullPath(newSavePath)
        Else
            lastLineNumber = 18
            newSavePath = m_savePath
        End If
        lastLineNumber = 20

        WriteToLog("ProcessSentItems", "Processing: " & item.EntryID)
        WriteToLog("ProcessSentItems", "TypeName: " & TypeName(item))
        WriteToLog("ProcessSentItems", "Save All Attachments: " & m_saveAllAttachments)
        WriteToLog("ProcessSentItems", "Post Pocessing (read, unread, delete): " & m_postProcessing)
        WriteToLog("ProcessSentItems", "Remove Attachment After Processing: " & m_removeAttachment)
        WriteToLog("ProcessSentItems", "Mimic Outlook Folders: " & m_imitateOutlookFolders)
        WriteToLog("ProcessSentItems", "Include Mailbox Name: " & m_includeMailboxName)
        WriteToLog("ProcessSentItems", "Error Prompt: " & m_errorPrompt)
        WriteToLog("ProcessSentItems", "Add URL: " & m_addURL)
        WriteToLog("ProcessSentItems", "Root Save Path: " & newSavePath)
        WriteToLog("ProcessSentItems", "Read write change (none, ro, rw): " & m_readWrite)
        WriteToLog("ProcessSentItems", "Automatic Rename: " & m_automaticRename)
        WriteToLog("ProcessSentItems", "Send Remove Attachments: " & m_sendRemoveAttachments)
        WriteToLog("ProcessSentItems", "Send Delete Attachments: " & m_sendDeleteAttachments)
        ' All processing options come from the settings loaded above, with newSavePath in place of
        ' the root save path and True as the final argument.
        lastLineNumber = 30

        'Added "Auto replace links with a different file,
        'because we wanted to link to a file at a different place
        '1st parameter is a boolean that tells us if we
        'should do Branching here

        bAttachmentsFound = CBool(CheckForAttachments(item, m_saveAllAttachments, m_postProcessing, _
                                     m_errorPrompt, m_addURL, m_removeAttachment, m_readWrite, _
                                     newSavePath, True))


        lastLineNumber = 32
        Exit Function

' Shows the last lastLineNumber checkpoint and clears the error, so no exception reaches the
' caller.
PROC_ERR:
        Dim msg As String
        Dim response As MsgBoxResult
        msg = "Error occurred.  Last line number: " & lastLineNumber & "; Reason: " & Err.Description
        response = 0
        YSUtil_MsgBox(msg, response, "AttachmentSave.ProcessSentItems")
        Err.Clear()
    End Function
End Class
