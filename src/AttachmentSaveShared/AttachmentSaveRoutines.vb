Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Imports System
Imports System.Runtime.InteropServices
Imports System.Threading.Thread

Imports Redemption
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports ElnetoShared


Namespace AttachmentSaveShared
''' <summary>
''' Saves Outlook items and their attachments to disk under per-user settings read with GetSetting
''' from the m_section section. CheckForAttachments is the entry point. It may first save the whole
''' item through SaveEmail, whose file names come from RenameIt. It then either saves every
''' attachment through SaveAttachments or filters through CheckSave, and both routes pass each
''' attachment to SaveAttachment. SaveAttachment names the file with AutomaticallyRename or a save
''' dialog, writes it, stamps its date, and may remove it, link it through UpdateEmailBody and run
''' ExecuteProgram. AttachmentsRemovedCount tells callers whether anything was saved, m_HTMLBody
''' collects link HTML, and SetLangStrings must supply the localized table before any keyword or
''' message lookup.
''' </summary>
Public Module AttachmentSaveRoutines
    ''' <summary>
    ''' Section name for every GetSetting call here and for the SaveSetting calls except the one at
    ''' item deletion. It is also the section tag passed to the logger, CRealAttachments and
    ''' Files.WaitForFile, and the title of the folder-creation failure message.
    ''' </summary>
    Public Const m_section As String = "AttachmentSave"
    ''' <summary>
    ''' Title of the localized save-failure message in SaveAttachment and the name handed to
    ''' Files.WaitForFile.
    ''' </summary>
    Public Const m_friendlyName As String = "Attachment Save"

    ''' <summary>
    ''' Holds the cleaned save folder only while SaveAttachments loops over an item with more than
    ''' one attachment; it is emptied before and after that loop, and this module only writes it.
    ''' </summary>
    Public m_multipleAttachmentsPath As String

    ''' <summary>
    ''' The m_pref constants below are value names under m_section; each default is given where the
    ''' value is read.
    ''' </summary>
    Public Const m_prefPostProcess As String = "PostProcess"
    Public Const m_prefAutomaticRename As String = "AutomaticRename"
    Public Const m_prefAutomaticRenameKeywords As String = "AutomaticRenameKeywords"
    Public Const m_prefAutomaticRenameDateTimeFormat As String = "AutomaticRenameDateTimeFormat"
    Public Const m_prefOverwriteWanted As String = "OverwriteWanted"
    Public Const m_prefRetainPaperclip As String = "RetainPaperclip"
    Public Const m_prefOptionalRenameWanted As String = "OptionalRenameWanted"
    ''' <summary>
    ''' Semicolon-separated patterns; SaveAttachment skips any attachment whose cleaned file name
    ''' matches one of them through IsAMatch.
    ''' </summary>
    Public Const m_prefExclusionList As String = "ExclusionList"
    ''' <summary>
    ''' Read only when CheckForAttachments is called from sending. A nonzero value in either of
    ''' these two skips the filters and saves every attachment, with the matching remove or delete
    ''' flag forced to 1.
    ''' </summary>
    Public Const m_prefSendDeleteAttachments As String = "SendDeleteAttachments"
    Public Const m_prefSendRemoveAttachments As String = "SendRemoveAttachments"
    Public Const m_prefReadWrite As String = "ReadWrite"
    Public Const m_prefAddURL As String = "AddURL"
    Public Const m_prefErrorPrompt As String = "ErrorPrompt"
    Public Const m_prefImitateOutlookFolders As String = "ImitateOutlookFolders"
    Public Const m_prefIncludeMailboxName As String = "IncludeMailboxName"
    Public Const m_prefRemoveAttachment As String = "RemoveAttachment"
    Public Const m_prefSavePath As String = "SavePath"
    Public Const m_prefAutomaticMode As String = "AutomaticMode"
    Public Const m_prefEmailFrom As String = "EmailFrom"
    Public Const m_prefEmailFromEnabled As String = "EmailFromEnabled"
    Public Const m_prefAttachmentName As String = "AttachmentName"
    Public Const m_prefAttachmentNameEnabled As String = "AttachmentNameEnabled"
    Public Const m_prefSubjectLine As String = "SubjectLine"
    Public Const m_prefSubjectLineEnabled As String = "SubjectLineEnabled"
    Public Const m_prefAttachmentSize As String = "AttachmentSize"
    Public Const m_prefAttachmentSizeEnabled As String = "AttachmentSizeEnabled"
    Public Const m_prefReceivedDate As String = "ReceivedDate"
    Public Const m_prefReceivedDateEnabled As String = "ReceivedDateEnabled"
    Public Const m_prefEnableButton As String = "EnableButton"
    Public Const m_prefHotkeyKeystroke As String = "HotkeyKeystroke"
    Public Const m_prefHotkeyEnabled As String = "HotkeyEnabled"
    Public Const m_prefSaveAllAttachments As String = "SaveAllAttachments"

    ' Folder count, folder array
    Public Const m_prefFolderCount As String = "FolderCount"
    Public Const m_prefFolderName As String = "FolderName"
    Public Const m_prefFolderEntryId As String = "FolderEntryId"
    Public Const m_prefFolderStoreId As String = "FolderStoreId"
    Public Const m_prefFolderFullPath As String = "FolderFullPath"

    Public Const m_prefLinkLocation As String = "LinkLocation"

    Public Const m_prefAutomaticReattachWanted As String = "AutomaticReattachWanted"

    Public Const m_prefSaveAttachmentsWanted As String = "SaveAttachmentsWanted"
    Public Const m_prefSaveEmailsWanted As String = "SaveEmailsWanted"
    ''' <summary>
    ''' Format indices from the m_formatIndex constants for the first and second saved copy of the
    ''' message; the first defaults to MSG and the second to none.
    ''' </summary>
    Public Const m_prefSaveEmailsAs1 As String = "SaveEmailsAs1"
    Public Const m_prefSaveEmailsAs2 As String = "SaveEmailsAs2"

    Public Const m_prefExecuteWanted As String = "ExecuteWanted"
    ''' <summary>
    ''' Holds one of the m_executeOn values; where it is read, a missing value counts as attachments
    ''' only.
    ''' </summary>
    Public Const m_prefExecuteOn As String = "ExecuteOn"
    ''' <summary>
    ''' Command line run after a save; a %1 in it is replaced by the quoted saved file path.
    ''' </summary>
    Public Const m_prefExecuteCommandLine As String = "ExecuteCommandLine"

    ' DOS command params
    Public Const m_prefPredefinedDeleteOption As String = "PredefinedDeleteOption"
    Public Const m_prefDOSCommand As String = "DOSCommand"
    Public Const m_prefDOSDestinationPath As String = "DOSDestinationPath"
    Public Const m_prefDOSManualOption As String = "DOSManualOption"
    ''' <summary>
    ''' A value of 1 makes the execute routines run the DOS command with source and destination
    ''' paths instead of the ExecuteCommandLine program.
    ''' </summary>
    Public Const m_prefDOSSelectedOption As String = "DOSSelectedOption"

    ' SaveEmailAs option
    Public Const m_prefRenameEmailWanted As String = "RenameEmailWanted"

    ''' <summary>
    ''' ExecuteProgramOnEmail acts on 0 or 2 and ExecuteProgram on 1 or 2, so 2 runs the command
    ''' after both message and attachment saves.
    ''' </summary>
    Public Const m_executeOnEmailsOnly As Integer = 0
    Public Const m_executeOnAttachmentsOnly As Integer = 1
    Public Const m_executeOnBoth As Integer = 2

    ''' <summary>
    ''' Of these reply codes only m_responseNoToAll is used here, as SaveAttachment's result when
    ''' the overwrite prompt is answered No. Its value 2 equals the excluded-file result, so
    ''' SaveAttachments keeps looping in both cases.
    ''' </summary>
    Public Const m_responseNo As Integer = 1
    Public Const m_responseNoToAll As Integer = 2
    Public Const m_responseYes As Integer = 3
    Public Const m_responseYesToAll As Integer = 4

    Public Const m_prefOldHotkeyKeystroke As String = "OldHotkeyKeystroke"

    ''' <summary>
    ''' Read by SaveAttachment: a nonzero value together with OptionalRenameWanted sends each
    ''' attachment through the save-as dialog instead of automatic naming.
    ''' </summary>
    Public Const m_prefButtonClicked As String = "ButtonClicked"
    Public Const m_msgRefreshButton As String = "RefreshButton"
    Public Const m_msgRefreshHotkey As String = "RefreshHotkey"

    ''' <summary>
    ''' Post-processing choices compared in CheckForAttachments after attachments are saved: mark
    ''' read, restore unread, or delete the item.
    ''' </summary>
    Public Const m_optPostProcessing_read As Integer = 0
    Public Const m_optPostProcessing_unread As Integer = 1
    Public Const m_optPostProcessing_delete As Integer = 2

    ''' <summary>
    ''' Read-only handling applied by SaveAttachment to each saved file through the attribute API.
    ''' </summary>
    Public Const m_optReadWrite_noChange As Integer = 0
    Public Const m_optReadWrite_readOnly As Integer = 1
    Public Const m_optReadWrite_readWrite As Integer = 2

    ''' <summary>
    ''' SaveEmail maps 0 to 4 onto a save type and extension; 5, or any other value, skips that
    ''' copy.
    ''' </summary>
    Public Const m_formatIndexMSG As Integer = 0
    Public Const m_formatIndexHTML As Integer = 1
    Public Const m_formatIndexTEXT As Integer = 2
    Public Const m_formatIndexRTF822 As Integer = 3
    Public Const m_formatIndexTNEF As Integer = 4
    Public Const m_formatIndexNone As Integer = 5

    Public m_rdoSession As RDOSession

    ''' <summary>
    ''' Incremented by SaveAttachment once for each non-OLE attachment that reaches the end of
    ''' saving, whether or not it was removed. It is never reset here, so callers compare it with a
    ''' snapshot taken at their start.
    ''' </summary>
    Public AttachmentsRemovedCount As Integer

    ''' <summary>
    ''' Reset to 0 by each CheckForAttachments call and raised by SaveEmail after every SaveAs, so
    ''' it counts the copies of the current item, at most two.
    ''' </summary>
    Public EmailsSavedCount As Integer

    ''' <summary>
    ''' Link paragraphs collected by UpdateEmailBody when the item's HTML body is empty.
    ''' SaveAttachments clears it before its loop and afterwards writes it, wrapped in a Body tag,
    ''' as the new body.
    ''' </summary>
    Dim m_HTMLBody As String

    ''' <summary>
    ''' Localized text table passed to every YSUtil_GetHelpForControl lookup, including the rename
    ''' keywords; it stays Nothing until SetLangStrings is called.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' ANSI Win32 attribute calls; SaveAttachment uses this pair to set or clear the read-only bit
    ''' of a saved file.
    ''' </summary>
    Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer

    Public Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Integer) As Integer

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer


    ''' <summary>
    ''' Stores the caller's dictionary reference, so later changes the caller makes to it are seen
    ''' by every lookup here.
    ''' </summary>
    Public Sub SetLangStrings(ByVal langStrings As Dictionary(Of String, String))
        If (Not m_langStrings Is Nothing) Then
            m_langStrings = Nothing
        End If
        m_langStrings = langStrings
    End Sub

    ' Return values:
    '   -1 = error
    '   0 = no attachments saved
    '   1 = one or more attachments saved
    Public Function CheckForAttachments(ByRef olItem As Object, ByRef saveAllAttachments As Integer, ByRef postProcessing As Integer, ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef readWrite As Integer, ByRef savePath As String, Optional ByRef calledFromSend As Boolean = False) As Integer
        ' Returns 1 only when AttachmentsRemovedCount moved during this call, so saving just the
        ' message copy, or skipping every attachment, yields 0. Message copies are made before any
        ' attachment work, so they still hold attachments that are removed afterwards.
        Dim saveBySubject, saveByFrom, saveBySize, saveByName, saveByDate As Integer
        Dim textSubject, textFrom, errDescription, textFileName, textDate As String
        Dim emailSaveAllWanted, saveAttachmentsWanted As Integer
        Dim foundError, textFileSize As Integer
        Dim attachmentsSaved As Boolean
        Dim removeSendAttachment, deleteSendAttachment As Integer

        ' Snapshot compared at the end; SaveAttachment raises the counter, so the difference is
        ' the number of attachments completed by this call.
        Dim removeAttachmentCountAtStart As Integer = AttachmentsRemovedCount

        ' Any runtime error below lands in ErrorHandler, which returns -1; foundError is a step
        ' marker reported there.
        On Error GoTo ErrorHandler

        CheckForAttachments = 0

        EmailsSavedCount = 0

        foundError = 2

        ' CInt on a non-numeric stored value raises an error and ends the call with -1. SaveEmail
        ' takes savePath by reference and may append a trailing backslash to it, which the
        ' attachment steps then see.
        emailSaveAllWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSaveEmailsWanted, "0"))
        If emailSaveAllWanted Then
            ' SaveEmail handles its own errors, so a failed message save does not stop the
            ' attachment steps.
            SaveEmail(olItem, saveAllAttachments, savePath)
        End If

        ' Attachment saving is on unless the setting holds 0.
        saveAttachmentsWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSaveAttachmentsWanted, "1"))
        If saveAttachmentsWanted Then

            ' Other item kinds fall through to the counter check and return 0. The kind is tested
            ' through CYSUtil.OutlookTypeName, while the log line below uses TypeName.
            If CYSUtil.OutlookTypeName(olItem) = "MailItem" Or CYSUtil.OutlookTypeName(olItem) = "PostItem" Or CYSUtil.OutlookTypeName(olItem) = "AppointmentItem" Or CYSUtil.OutlookTypeName(olItem) = "MeetingItem" Then
                ' An error raised while the marker is 4, such as reading Attachments on this item,
                ' is logged by the handler as no mail item present and is never prompted.
                foundError = 4
                WriteToLog("CheckForAttachments", "Typename(olItem): " & TypeName(olItem))

                If olItem.Attachments.Count > 0 Then

                    foundError = 6
                    WriteToLog("CheckForAttachments", "Attachment Count: " & olItem.Attachments.Count)
                    WriteToLog("CheckForAttachments", "Save Path: " & savePath)

                    foundError = 8
                    ' resetFlag becomes True when every attachment should go through
                    ' SaveAttachments. saveRemoveAttachment starts from the caller's remove option
                    ' and saveDeleteAttachment from no deletion.
                    Dim resetFlag As Boolean = False
                    Dim saveRemoveAttachment As Integer = removeAttachment
                    Dim saveDeleteAttachment As Integer = 0

                    ' On send, the send-specific settings override the normal filters. Remove
                    ' forces saveRemoveAttachment to 1, delete forces saveDeleteAttachment to 1,
                    ' and either one skips CheckSave.
                    If calledFromSend Then
                        removeSendAttachment = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSendRemoveAttachments, "0"))
                        deleteSendAttachment = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSendDeleteAttachments, "0"))
                        If deleteSendAttachment <> 0 Or removeSendAttachment <> 0 Then
                            resetFlag = True
                            If removeSendAttachment Then
                                saveRemoveAttachment = 1
                            End If
                            If deleteSendAttachment Then
                                saveDeleteAttachment = 1
                            End If
                        End If
                    End If

                    ' Without a send override, a nonzero saveAllAttachments saves everything;
                    ' otherwise the filter settings decide.
                    If Not resetFlag Then
                        If saveAllAttachments Then
                            resetFlag = True
                        Else
                            ' Each filter has an enabled flag and a text. Texts are lowercased
                            ' here and again inside CheckSave, and a missing text reads as Not
                            ' Found.
                            foundError = 64
                            saveBySubject = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSubjectLineEnabled, "0"))

                            foundError = 66
                            saveByName = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentNameEnabled, "0"))

                            foundError = 68
                            saveByFrom = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEmailFromEnabled, "0"))

                            foundError = 70
                            saveBySize = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentSizeEnabled, "0"))

                            foundError = 8
                            textSubject = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSubjectLine, "Not Found")
                            textSubject = LCase(textSubject)

                            foundError = 10
                            textFileName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentName, "Not Found")
                            textFileName = LCase(textFileName)
                            foundError = 11
                            textFrom = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEmailFrom, "Not Found")
                            textFrom = LCase(textFrom)
                            foundError = 12
                            ' Prefixing 0 turns an empty setting into 0 and leaves digits intact:
                            ' 250 becomes 0250, which converts to 250 kilobytes.
                            textFileSize = CInt("0" & GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentSize, CStr(0)))

                            saveByDate = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefReceivedDateEnabled, "0"))
                            ' CheckSave strips the word days, so the default 30 days lets items
                            ' received at least 30 days ago pass.
                            textDate = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefReceivedDate, "30 days")

                            foundError = 14
                            ' CheckSave saves attachments matched by name or size itself and then
                            ' returns False. It returns True only when subject, sender or date
                            ' matched, which here means every attachment is saved below.
                            resetFlag = CheckSave(olItem, savePath, saveBySubject, textSubject, saveByFrom, textFrom, saveByName, textFileName, saveBySize, textFileSize, saveByDate, textDate, errorPrompt:=errorPrompt, addURL:=addURL, removeAttachment:=removeAttachment, deleteAttachment:=saveDeleteAttachment, readWrite:=readWrite, checkForEmail:=False)
                        End If
                    End If

                    If resetFlag Then
                        ' Unread state is read before saving so the unread option can put it back
                        ' afterwards.
                        Dim mailItem As Boolean = olItem.unread

                        ' With the delete option no links are written into the item; addURL is by
                        ' reference, so the caller's value becomes 0 too.
                        If postProcessing = m_optPostProcessing_delete Then
                            addURL = 0
                        End If

                        ' SaveAttachments returns True only when the item had attachments and the
                        ' last one visited did not stop the loop.
                        attachmentsSaved = SaveAttachments(olItem, errorPrompt:=errorPrompt, addURL:=addURL, removeAttachment:=saveRemoveAttachment, deleteAttachment:=saveDeleteAttachment, readWrite:=readWrite, rawPath:=savePath)

                        foundError = 36
                        If postProcessing = m_optPostProcessing_read Then ' always marked as read
                            olItem.unread = False
                        ElseIf postProcessing = m_optPostProcessing_unread Then
                            If mailItem Then ' mailItem is unread
                                olItem.unread = True
                            End If
                        ElseIf attachmentsSaved And postProcessing = m_optPostProcessing_delete Then
                            SaveSetting(CYSUtil.YSUtil_GetAppTitle, CYSUtil.YSUtil_GetAppTitle, "YPTemporarilyDisabled", CStr(False))
                            olItem.Delete()
                            WriteToLog("SaveAttachment", "Deleting email")
                        End If

                    End If

                End If

            End If

        End If

        ' Example: two attachments completed by SaveAttachment raise the counter by 2, and 1 is
        ' returned even when SaveAttachments returned False because a later overwrite prompt was
        ' cancelled.
        If AttachmentsRemovedCount <> removeAttachmentCountAtStart Then
            Return 1
        Else
            CheckForAttachments = 0
            Exit Function
        End If

ErrorHandler:

        ' Marker 4 is treated as a non-mail item and only logged; any other marker is logged and,
        ' with errorPrompt set, shown to the user.
        errDescription = Err.Description

        If foundError <> 4 Then
            WriteToLog("CheckForAttachments.Handler", "Error occurred at line: " & foundError & "; Reason: " & errDescription)
            If errorPrompt Then
                errDescription = "Error occurred at line " & foundError & "; Reason: " & errDescription
                CYSUtil.YSUtil_MsgBox(errDescription, 0, "AttachmentSave.CheckForAttachments")
            End If
        Else
            WriteToLog("CheckForAttachments.Handler", "Exiting, no mailitem present")
        End If

        Err.Clear()
        Return -1

    End Function


    ' /////////////////////////
    ' EMAIL IS SAVED IN THIS CODE
    ' /////////////////////////
    Private Function SaveEmail(ByRef olItem As Object, ByRef saveAllEmailsAndOrAttachments As Integer, ByRef savePath As String) As Boolean

        ' Saves the item itself in up to two formats chosen by SaveEmailsAs1 and SaveEmailsAs2.
        ' Errors show a message and return False, and the normal path also returns False, so
        ' callers cannot use the result.
        On Error GoTo ErrorHandler

        Dim saveAll As Boolean

        ' With the save-all flag set the filters are skipped; otherwise CheckSave decides with the
        ' same filter settings as CheckForAttachments.
        If saveAllEmailsAndOrAttachments Then
            saveAll = True
        Else
            Dim textSubject, textFrom As String
            Dim saveBySubject, saveBySize, saveByName, saveByDate As Integer
            Dim errorPrompt, addURL, removeAttachment As Integer
            Dim saveByFrom As Integer
            Dim textFileSize As Integer
            Dim textFileName, textDate As String
            Dim deleteAttachment, readWrite As Integer

            saveBySubject = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSubjectLineEnabled, "0"))
            saveByName = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentNameEnabled, "0"))
            saveByFrom = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEmailFromEnabled, "0"))
            saveBySize = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentSizeEnabled, "0"))
            saveByDate = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefReceivedDateEnabled, "0"))

            textSubject = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSubjectLine, "Not Found")
            textSubject = LCase(textSubject)
            textFileName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentName, "Not Found")
            textFileName = LCase(textFileName)
            textFrom = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefEmailFrom, "Not Found")
            textFrom = LCase(textFrom)
            textFileSize = CInt(("0" & GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAttachmentSize, CStr(0))))
            textDate = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefReceivedDate, "30 days")

            ' All action flags are zeroed and checkForEmail is True, so CheckSave only tests
            ' filters. It then neither saves, removes nor links attachments, and does not add the
            ' paperclip.
            errorPrompt = 0
            addURL = 0
            removeAttachment = 0
            deleteAttachment = 0
            readWrite = 0

            saveAll = CheckSave(olItem, savePath, saveBySubject, textSubject, saveByFrom, textFrom, saveByName, textFileName, saveBySize, textFileSize, saveByDate, textDate, errorPrompt:=errorPrompt, addURL:=addURL, removeAttachment:=removeAttachment, deleteAttachment:=deleteAttachment, readWrite:=readWrite, checkForEmail:=True)

        End If

        ' From here saveAll is reused as the flag that a known format was chosen for the current
        ' copy.
        If saveAll Then
            saveAll = False
            Dim emailType As Integer
            Dim fileName As String
            Dim validFileName As String
            Dim mailExtension As String = ""
            Dim mailPath As String = ""
            Dim mailFormatIndex As Outlook.OlSaveAsType
            Dim autoSaved As Integer
            Dim executeWanted As Integer

            ' SAVE EMAIL FORMAT #1
            emailType = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSaveEmailsAs1, CStr(0)))
            ' The first copy defaults to 0, the MSG format; a value outside 0 to 4 skips it.
            If emailType = 0 Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olMSG
                mailExtension = ".msg"
            ElseIf emailType = 1 Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olHTML
                mailExtension = ".html"
            ElseIf emailType = 2 Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olTXT
                mailExtension = ".txt"
            ElseIf emailType = 3 Then
                saveAll = True
                ' Values 3 and 4 pass raw numeric save types, paired with the .eml and .tnef
                ' extensions.
                mailFormatIndex = 1024
                mailExtension = ".eml"
            ElseIf emailType = 4 Then
                saveAll = True
                mailFormatIndex = 1025
                mailExtension = ".tnef"
            End If

            If saveAll Then
                ' The cleaned subject is only used when no path comes from RenameIt.
                fileName = CStr(olItem.subject)
                validFileName = CYSUtil.YSUtil_MakeValidFileName(fileName)

                ' With AutomaticRename on, the default, RenameIt builds a full path in both of its
                ' modes. It returns an empty string only for a missing item, a folder it could not
                ' create, or an error.
                autoSaved = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRename, "1"))

                If autoSaved Then
                    Dim automaticName As String

                    automaticName = RenameIt(olItem, mailExtension, savePath)

                    If automaticName <> "" Then
                        mailPath = automaticName
                    End If
                End If

                ' Fallback path: the folder is created and a trailing backslash is added to the
                ' caller's savePath, which is by reference. The subject becomes the file name,
                ' with no numbering against an existing file.
                If mailPath = "" Then
                    CYSUtil.YSUtil_MakeFullPath(savePath)
                    If Right(savePath, 1) <> "\" Then
                        savePath = savePath & "\"
                    End If

                    mailPath = savePath & validFileName & mailExtension
                End If

                WriteToLog("SaveEmail", "Saving to " & mailPath)

                ' The format value chosen above decides the output type; the extension only names
                ' the file.
                olItem.SaveAs(mailPath, mailFormatIndex)

                EmailsSavedCount += 1

                ' Standardize by choosing received time as the one that sticks
                Dim emailDate As String = CStr(olItem.ReceivedTime)
                ' Only the first copy gets its file time changed and the execute step; the second
                ' copy below gets neither.
                ManipulateFileTime.ChangeDateTo(mailPath, emailDate)

                ' Perform requested post-processing
                executeWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteWanted, "0"))

                If executeWanted Then
                    AttachmentSaveRoutines.ExecuteProgramOnEmail(mailPath)
                End If
            End If

            ' SAVE EMAIL FORMAT #2
            saveAll = False
            ' The second copy defaults to m_formatIndexNone, so it is skipped unless set. Choosing
            ' the same format as the first copy yields the same name, which RenameIt then numbers
            ' when overwriting is off.
            mailPath = ""
            emailType = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefSaveEmailsAs2, CStr(m_formatIndexNone)))
            If emailType = m_formatIndexMSG Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olMSG
                mailExtension = ".msg"
            ElseIf emailType = m_formatIndexHTML Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olHTML
                mailExtension = ".html"
            ElseIf emailType = m_formatIndexTEXT Then
                saveAll = True
                mailFormatIndex = Outlook.OlSaveAsType.olTXT
                mailExtension = ".txt"
            ElseIf emailType = m_formatIndexRTF822 Then
                saveAll = True
                mailFormatIndex = 1024
                mailExtension = ".eml"
            ElseIf emailType = m_formatIndexTNEF Then
                saveAll = True
                mailFormatIndex = 1025
                mailExtension = ".tnef"
            End If

            If saveAll Then
                fileName = CStr(olItem.subject)
                validFileName = CYSUtil.YSUtil_MakeValidFileName(fileName)

                autoSaved = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRename, "1"))

                If autoSaved Then
                    Dim automaticName As String

                    automaticName = RenameIt(olItem, mailExtension, savePath)

                    If automaticName <> "" Then
                        mailPath = automaticName
                    End If
                End If

                If mailPath = "" Then
                    CYSUtil.YSUtil_MakeFullPath(savePath)
                    If Right(savePath, 1) <> "\" Then
                        savePath = savePath & "\"
                    End If

                    mailPath = savePath & validFileName & mailExtension
                End If

                WriteToLog("SaveEmail", "Saving 2nd to " & mailPath)

                olItem.SaveAs(mailPath, mailFormatIndex)
                EmailsSavedCount += 1
            End If
        End If

        Return False

ErrorHandler:

        ' The message is shown whatever errorPrompt the caller had, and False is returned, so
        ' CheckForAttachments goes on to the attachments.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.SaveEmail")

        Return False
    End Function


    ' /////////////////////////////////
    ' CREATES AN AUTOMATICALLY RENAMED FILENAME AND PATH
    ' BUT DOES NOT SAVE THE EMAIL
    ' /////////////////////////////////
    Private Function RenameIt(ByVal olMailItem As Object, ByVal theExtension As String, ByVal rawPath As String) As String
        ' CREATES A RENAMED EMAIL FILENAME AND PATH

        Dim endPos As Integer
        ' Builds the full path for a saved message copy without saving it. With RenameEmailWanted
        ' on, the AutomaticRenameKeywords pattern is filled with received date, sender name,
        ' sender address and subject; otherwise the subject alone is used. Both modes clean the
        ' folder with MakeValidPath and create it if needed. Unless OverwriteWanted is set, both
        ' number the name until it is unused.
        Dim fileName As String
        Dim saveFileName As String
        Dim senderName As String
        Dim senderAddress As String
        Dim keywords As String
        Dim overwriteWanted As Integer
        Dim path As String
        Dim subject As String
        Dim renameEmailWanted As Integer
        Dim errLine As Integer
        Dim newMailFileName As String
        Dim dateString As String
        Dim DateTimeFormat As String
        Dim dateValue As Date
        Dim dateKeyword As String
        Dim senderNameKeyword As String
        Dim senderAddressKeyword As String
        Dim subjectKeyword As String

        On Error GoTo ErrorHandler

        ' RenameIt starts as an empty string, so every early exit and the error handler return
        ' empty, which SaveEmail treats as no path.
        errLine = 2
        RenameIt = ""
        newMailFileName = ""

        ' Off by default, so the subject-only branch runs unless the setting holds a nonzero
        ' value.
        renameEmailWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefRenameEmailWanted, "0"))

        WriteToLog("RenameIt", "renameEmail : " & renameEmailWanted)

        If Not olMailItem Is Nothing Then
            WriteToLog("SaveEmail", "Entering the If ")
            If renameEmailWanted Then

                ' ***********************************************************************
                ' FIRST BUILD THE FILENAME
                ' ***********************************************************************
                errLine = 4
                ' Keyword tokens come from the localized table and are matched without regard to
                ' case, so the stored pattern must use the tokens of the current language.
                keywords = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRenameKeywords, "<subject>")
                WriteToLog("RenameIt", "Attachment Keywords: " & keywords)

                dateKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 308)
                If keywords.IndexOf(dateKeyword, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' The received time is formatted with the stored .NET format, and its slashes
                    ' and colons become dashes. The default gives year, month and day, then a
                    ' 12-hour hour and the minutes.
                    DateTimeFormat = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRenameDateTimeFormat, "yyyy/MM/dd hh:mm")
                    dateValue = olMailItem.ReceivedTime
                    dateString = dateValue.ToString(DateTimeFormat)

                    dateString = Replace(dateString, "/", "-")
                    dateString = Replace(dateString, ":", "-")
                    keywords = Replace(keywords, dateKeyword, dateString, , , CompareMethod.Text)
                    WriteToLog("RenameIt", "A)newFileName: " & keywords)
                End If

                errLine = 6
                senderNameKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 306)
                If InStr(1, keywords, senderNameKeyword, CompareMethod.Text) <> 0 Then
                    Dim wrpr As Object
                    ' The sender name is read through a safe wrapper object created by ProgID,
                    ' with the item assigned to it.
                    wrpr = CreateObject("SSOutlook.SSSafeMailItem")
                    wrpr.item = olMailItem

                    senderName = wrpr.SenderName

                    keywords = Replace(keywords, senderNameKeyword, senderName, , , CompareMethod.Text)
                    WriteToLog("RenameIt", "B)newFileName: " & keywords)

                    wrpr = Nothing
                End If

                errLine = 8
                senderAddressKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 307)

                If InStr(1, keywords, senderAddressKeyword, CompareMethod.Text) <> 0 Then
                    Dim prop As New CExtendedMAPIProperties
                    Dim sender As Object
                    Dim wrpr As Object
                    wrpr = CreateObject("SSOutlook.SSSafeMailItem")
                    wrpr.item = olMailItem

                    ' Senders of address type EX are resolved to an SMTP address through
                    ' CExtendedMAPIProperties. Other senders, and items with no sender entry, use
                    ' the sender address read through the wrapper.
                    If wrpr.Sender IsNot Nothing Then
                        sender = wrpr.Sender
                        If sender.Type = "EX" Then
                            senderAddress = prop.GetSMTPAddress(sender)
                        Else
                            senderAddress = prop.GetSenderEmailAddress(wrpr)
                        End If
                        sender = Nothing
                    Else
                        senderAddress = prop.GetSenderEmailAddress(wrpr)
                    End If

                    wrpr = Nothing

                    keywords = Replace(keywords, senderAddressKeyword, senderAddress, , , CompareMethod.Text)
                    WriteToLog("RenameIt", "C)newFileName: " & keywords)
                    prop = Nothing
                End If

                errLine = 10
                subject = olMailItem.Subject
                fileName = CYSUtil.YSUtil_MakeValidFileName(subject)

                ' The subject is cut so the filled pattern stays near 127 characters: keywords of
                ' 20 characters after earlier substitutions leave room for 107 subject characters.
                ' At 127 or more, the subject keyword is left in place as text.
                endPos = Len(keywords)
                Const maxLen As Integer = 128 - 1
                If endPos < maxLen Then
                    fileName = Left(fileName, (maxLen - endPos))
                    subjectKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 305)
                    keywords = Replace(keywords, subjectKeyword, fileName, , , CompareMethod.Text)
                End If

                ' ***********************************************************************
                ' THEN BUILD THE PATH
                ' ***********************************************************************
                errLine = 12
                ' The folder is joined directly to the file name below, so rawPath must already
                ' end in a backslash.
                path = MakeValidPath(rawPath, "-")

                errLine = 14
                ' A folder that cannot be created shows the localized message and returns an empty
                ' string.
                If Not My.Computer.FileSystem.DirectoryExists(path) Then
                    errLine = 16
                    Dim success As Boolean
                    success = CYSUtil.YSUtil_MakeFullPath(path)
                    If Not success Then
                        MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 294) & path & vbCrLf & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 295), MsgBoxStyle.OkOnly, m_section)
                        Exit Function
                    End If
                End If

                errLine = 18
                ' Only the filled pattern is cleaned as a file name; the extension is added
                ' afterwards.
                saveFileName = CYSUtil.YSUtil_MakeValidFileName(keywords)
                WriteToLog("RenameIt", "saveFileName: " & saveFileName)

                errLine = 20
                newMailFileName = path & saveFileName & theExtension

                overwriteWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefOverwriteWanted, "0"))
                WriteToLog("RenameIt", "overwriteWanted = " & overwriteWanted)

                ' With overwriting off, a clash is resolved by inserting -1, -2 and so on before
                ' the last dot. Report.msg becomes Report-1.msg, then Report-2.msg, each built
                ' from the original name rather than from the previous try.
                If overwriteWanted = 0 Then

                    errLine = 22
                    Dim iCtr As Integer = 1
                    If CYSUtil.YSUtil_FileExists(newMailFileName) Then
                        Do While My.Computer.FileSystem.FileExists(newMailFileName)
                            Dim sFileName As String
                            Dim ePos As Integer
                            Dim sNameWithoutExt As String
                            Dim sJustExt As String
                            ' %path%appname-#.ext
                            ' Increment file name with a number before the extension, if there is one -- i.e. change test.pdf to test-1.pdf
                            ' This will preserve a date extension, which is usually found at the end of the filename
                            sFileName = saveFileName & theExtension
                            ePos = InStrRev(sFileName, ".")

                            If ePos = 0 Then
                                newMailFileName = path & saveFileName & "-" & iCtr
                            Else
                                sNameWithoutExt = Mid$(sFileName, 1, ePos - 1)
                                sJustExt = Mid$(sFileName, ePos, Len(sFileName) - ePos + 1)
                                newMailFileName = path & sNameWithoutExt & "-" & iCtr & sJustExt
                            End If

                            iCtr += 1
                        Loop
                    End If

                End If

                Return newMailFileName
                ' ***********************************************************************
                ' ***********************************************************************
            Else ' AUTOMATIC RENAME IS DISABLED

                ' ***********************************************************************
                ' BUILD THE PATH ONLY
                ' ***********************************************************************
                errLine = 24
                path = MakeValidPath(rawPath, "-")

                errLine = 26
                If Not My.Computer.FileSystem.DirectoryExists(path) Then
                    errLine = 28
                    Dim success As Boolean
                    success = CYSUtil.YSUtil_MakeFullPath(path)
                    If Not success Then
                        MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 294) & path & vbCrLf & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 295), MsgBoxStyle.OkOnly, m_section)
                        Exit Function
                    End If
                End If

                errLine = 30
                subject = olMailItem.Subject
                fileName = CYSUtil.YSUtil_MakeValidFileName(subject)

                ' If the message file name is too long, chop the end off anything longer than 128 characters
                Const maxLen As Integer = 128 - 1
                ' A subject longer than 127 characters is cut to its first 124, so a 200-character
                ' subject becomes 124 characters plus the extension.
                If Len(fileName) > maxLen Then
                    fileName = Left(fileName, (maxLen - 3))
                End If

                errLine = 32
                saveFileName = fileName & theExtension

                errLine = 34
                newMailFileName = path & saveFileName

                overwriteWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefOverwriteWanted, "0"))

                If overwriteWanted = 0 Then
                    errLine = 36
                    Dim iCtr As Integer = 1
                    If CYSUtil.YSUtil_FileExists(newMailFileName) Then
                        Do While My.Computer.FileSystem.FileExists(newMailFileName)
                            Dim sFileName As String
                            Dim ePos As Integer
                            Dim sNameWithoutExt As String
                            Dim sJustExt As String
                            ' %path%appname-#.ext
                            ' Increment file name with a number before the extension, if there is one -- i.e. change test.pdf to test-1.pdf
                            ' This will preserve a date extension, which is usually found at the end of the filename
                            sFileName = saveFileName
                            ePos = InStrRev(sFileName, ".")

                            If ePos = 0 Then
                                newMailFileName = path & saveFileName & "-" & iCtr
                            Else
                                sNameWithoutExt = Mid$(sFileName, 1, ePos - 1)
                                sJustExt = Mid$(sFileName, ePos, Len(sFileName) - ePos + 1)
                                newMailFileName = path & sNameWithoutExt & "-" & iCtr & sJustExt
                            End If

                            iCtr += 1
                        Loop
                    End If
                End If

                Return newMailFileName
                ' ***********************************************************************
                ' ***********************************************************************
            End If

        Else
            Return ""
        End If

ErrorHandler:

        ' Shows the step marker and returns RenameIt, which is still the empty string set at the
        ' start.
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & errLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.RenameIt")

        Return RenameIt
    End Function


    ''' <summary>
    ''' Decides whether an item passes the saving filters, tried in the order subject, sender,
    ''' received date, attachment name and attachment size, and stops trying once one of the first
    ''' three matches. Name and size work per attachment. With checkForEmail False each matching
    ''' attachment is saved at once through SaveAttachment and the result stays False, so the caller
    ''' does not save it again. With checkForEmail True nothing is saved and a match makes the
    ''' result True. Several text and size arguments are by reference and are changed for the
    ''' caller.
    ''' </summary>
    Private Function CheckSave(ByRef olItem As Object, ByRef path As String, ByRef saveBySubjectEnabled As Integer, ByRef textSubject As String, ByRef saveByFromEnabled As Integer, ByRef textFrom As String, ByRef saveByNameEnabled As Integer, ByRef textFileName As String, ByRef saveBySizeEnabled As Integer, ByRef textFileSize As Integer, ByRef saveByDateEnabled As Integer, ByRef textDate As String, ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer, Optional ByRef checkForEmail As Boolean = False) As Boolean

        Dim attachment As Object
        Dim attachmentItem As Object
        Dim tempStr As String
        Dim emailFileName As String
        Dim emailFrom, emailSubject As String
        Dim result As Boolean
        Dim attachmentOK As Boolean
        Dim filterPassed As Boolean
        Dim filterReturn As Integer
        Dim i As Integer
        Dim errDescription As String
        Dim secError As Integer
        Dim cutOffDate As Date
        Dim receivedDate As Date
        Dim oRealAtt As CRealAttachments
        Dim attachmentCount As Integer

        Dim obj As Object


        CheckSave = False

        On Error GoTo ErrorHandler

        secError = 28

        ' Item fields are read through the safe wrapper object; olItem itself goes to
        ' CRealAttachments and SaveAttachment.
        obj = CreateObject("SSOutlook.SSSafeMailItem")

        secError = 30

        obj.item = olItem

        secError = 32
        WriteToLog("CheckSave", "Typename: " & TypeName(olItem))
        WriteToLog("CheckSave", "SaveBySubjectEnabled: " & saveBySubjectEnabled)
        WriteToLog("CheckSave", "TextSubject: " & textSubject)
        WriteToLog("CheckSave", "SaveByFromEnabled: " & saveByFromEnabled)
        WriteToLog("CheckSave", "TextFrom: " & textFrom)
        WriteToLog("CheckSave", "SaveByNameEnabled: " & saveByNameEnabled)
        WriteToLog("CheckSave", "TextFileName: " & textFileName)
        WriteToLog("CheckSave", "SaveBySizeEnabled: " & saveBySizeEnabled)
        WriteToLog("CheckSave", "TextFileSize: " & textFileSize)
        WriteToLog("CheckSave", "SaveByDateEnabled: " & saveByDateEnabled)
        WriteToLog("CheckSave", "TextDate: " & textDate)

        ' Check Subject line filter first
        secError = 40
        ' attachmentOK carries the outcome through every later stage; each stage runs only while
        ' it is still False.
        attachmentOK = False
        If saveBySubjectEnabled Then
            emailSubject = obj.Subject
            emailSubject = LCase(emailSubject)
            textSubject = LCase(textSubject)
            WriteToLog("CheckSave", "EmailSubject: " & emailSubject)

            ' A nonzero result from YSUtil_CompareFilter counts as a match; both sides are
            ' lowercase.
            filterReturn = CYSUtil.YSUtil_CompareFilter(emailSubject, textSubject)
            If filterReturn Then
                attachmentOK = True
            End If
        End If

        ' Check 'from' filter
        secError = 50
        If Not attachmentOK Then
            If saveByFromEnabled Then
                ' The display name is tried first. If it does not match, the sender's address is
                ' tried: the SMTP address for address type EX and the plain sender address
                ' otherwise. An empty SMTP result is not compared.
                emailFrom = obj.SenderName
                emailFrom = LCase(emailFrom)
                textFrom = LCase(textFrom)
                WriteToLog("CheckSave", "emailFrom (.SenderName): " & emailFrom)

                filterReturn = CYSUtil.YSUtil_CompareFilter(emailFrom, textFrom)
                If filterReturn Then
                    attachmentOK = True
                End If

                ' If the above check didn't work, then try the code below
                If Not attachmentOK Then
                    Dim addressEntry As Redemption.AddressEntry
                    addressEntry = obj.Sender
                    If Not addressEntry Is Nothing Then
                        If addressEntry.Type = "EX" Then
                            Dim extendedProperty As CExtendedMAPIProperties = New CExtendedMAPIProperties

                            emailFrom = extendedProperty.GetSMTPAddress(addressEntry)
                            If emailFrom <> "" Then
                                emailFrom = LCase(emailFrom)
                                WriteToLog("CheckSave", "emailFrom (GetSMTPAddress): " & emailFrom)

                                filterReturn = CYSUtil.YSUtil_CompareFilter(emailFrom, textFrom)
                                If filterReturn Then
                                    attachmentOK = True
                                End If
                            End If

                            extendedProperty = Nothing
                        Else
                            emailFrom = obj.SenderEmailAddress
                            emailFrom = LCase(emailFrom)
                            textFrom = LCase(textFrom)
                            WriteToLog("CheckSave", "emailFrom (.SenderEmailAddress): " & emailFrom)

                            filterReturn = CYSUtil.YSUtil_CompareFilter(emailFrom, textFrom)
                            If filterReturn Then
                                attachmentOK = True
                            End If
                        End If
                    End If
                    addressEntry = Nothing
                End If

            End If
        End If

        ' Check Date received filter
        secError = 60
        If Not attachmentOK Then
            If saveByDateEnabled Then
                Dim itemTypeName As String
                itemTypeName = CYSUtil.OutlookTypeName(obj)
                WriteToLog("CheckSave", "Typename: " & itemTypeName)

                ' Appointments are dated by creation time, other items by received time.
                If itemTypeName.Contains("Appointment") Then
                    receivedDate = obj.CreationTime
                Else
                    receivedDate = obj.ReceivedTime
                End If

                ' Text such as 30 days becomes 30, giving a cutoff 30 days before now. The item
                ' passes when its date is on or before the cutoff, so only older items qualify.
                ' Text that is not a number after removing days never passes.
                tempStr = textDate.ToLower
                tempStr = tempStr.Replace(" days", "")

                If IsNumeric(tempStr) Then
                    Dim days As Double
                    days = CDbl(tempStr)
                    days = -days
                    cutOffDate = Now
                    cutOffDate = cutOffDate.AddDays(days)

                    If receivedDate <= cutOffDate Then
                        attachmentOK = True
                    End If
                End If

                WriteToLog("CheckSave", "ReceivedDate: " & receivedDate)
                WriteToLog("CheckSave", "CutoffDate: " & cutOffDate)
                WriteToLog("CheckSave", "Passed: " & attachmentOK.ToString)
            End If
        End If

        ' Check file name filter
        secError = 70
        If Not attachmentOK Then
            result = False
            If saveByNameEnabled Then
                textFileName = LCase(textFileName)

                oRealAtt = New CRealAttachments
                oRealAtt.Section = AttachmentSaveRoutines.m_section
                oRealAtt.olApp = obj.Application
                attachmentCount = oRealAtt.Count(olItem)

                ' Attachments are visited from the last index down; if SaveAttachment's removal
                ' shortens the list, the lower indices still to be visited keep their positions.
                For i = attachmentCount - 1 To 0 Step -1
                    ' reset...
                    filterPassed = False

                    attachment = oRealAtt.OutlookAttachment(i)
                    emailFileName = attachment.DisplayName
                    emailFileName = LCase(emailFileName)
                    WriteToLog("CheckSave", "emailFileName (.DisplayName): " & emailFileName)
                    ' The display name is compared first and the stored file name only when that
                    ' fails.
                    filterReturn = CYSUtil.YSUtil_CompareFilter(emailFileName, textFileName)
                    If filterReturn Then
                        filterPassed = True
                    Else
                        emailFileName = attachment.fileName
                        emailFileName = LCase(emailFileName)
                        WriteToLog("CheckSave", "emailFileName (.FileName): " & emailFileName)
                        filterReturn = CYSUtil.YSUtil_CompareFilter(emailFileName, textFileName)
                        If filterReturn Then filterPassed = True
                    End If

                    WriteToLog("CheckSave", "Passed Filter: " & filterPassed)

                    ' When saving here, attachmentOK is set back to False so the caller does not
                    ' also save every attachment; result records that something was saved, for the
                    ' paperclip step.
                    If filterPassed Then
                        If checkForEmail Then
                            attachmentOK = True
                        Else
                            attachmentItem = attachment
                            SaveAttachment(olItem, attachmentItem, errorPrompt, addURL, removeAttachment:=removeAttachment, deleteAttachment:=deleteAttachment, readWrite:=readWrite, path:=path, realAttachments:=oRealAtt, attachmentIndex:=i)
                            attachmentItem = Nothing

                            result = True

                            attachmentOK = False
                        End If
                    End If
                Next i
                oRealAtt = Nothing
            End If
        End If

        ' Check file size filter
        secError = 80
        If Not attachmentOK Then
            ' filterPassed still holds the outcome for the last attachment the name loop visited,
            ' index 0, or False when the name filter is off; the size filter runs only when that
            ' value is False.
            If Not filterPassed Then

                ' The threshold is converted in place on the by-reference argument: 500 becomes
                ' 512000 bytes. An attachment must be strictly larger to pass, so a setting of 0
                ' passes every attachment with a nonzero size.
                If saveBySizeEnabled Then
                    ' textFileSize entered by user is in kilobytes
                    ' emailFileSize needs to be converted to kilobytes before comparison
                    textFileSize = textFileSize * 1024

                    oRealAtt = New CRealAttachments
                    oRealAtt.Section = AttachmentSaveRoutines.m_section
                    oRealAtt.olApp = obj.Application
                    attachmentCount = oRealAtt.Count(olItem)

                    For i = attachmentCount - 1 To 0 Step -1
                        attachment = oRealAtt.OutlookAttachment(i)
                        WriteToLog("CheckSave", "Attachment Size: " & attachment.Size & "; Wanted Size: " & textFileSize)

                        If attachment.Size > textFileSize Then

                            If checkForEmail Then
                                attachmentOK = True
                            Else
                                WriteToLog("CheckSave", "Attachment Size passed")

                                attachmentItem = attachment
                                SaveAttachment(olItem, attachmentItem, errorPrompt, addURL, removeAttachment:=removeAttachment, deleteAttachment:=deleteAttachment, readWrite:=readWrite, path:=path, realAttachments:=oRealAtt, attachmentIndex:=i)
                                attachmentItem = Nothing

                                result = True

                                attachmentOK = False
                            End If
                        Else
                            WriteToLog("CheckSave", "Attachment Size failed")
                        End If

                    Next i
                    oRealAtt = Nothing
                End If
            End If
        End If

        secError = 90
        ' After per-attachment saves the item gets the paperclip and is saved through the wrapper.
        ' AttachPaperclip also returns True when the paperclip setting is off, so the save happens
        ' either way unless it raised an error.
        If Not checkForEmail Then
            If result Then
                If (AttachPaperclip(obj)) Then
                    obj.Save()
                End If

            End If
        End If
        WriteToLog("CheckSave", "Leaving (Returning: " & attachmentOK & ")")

        CheckSave = attachmentOK
        obj = Nothing

        Exit Function

ErrorHandler:

        errDescription = Err.Description

        ' This first message is always shown, and with errorPrompt set a second, localized one
        ' follows. The function then returns False, because CheckSave is only set True at the very
        ' end.
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & secError & ".  Could not check attachment.  Reason: " & errDescription, 0, "AttachmentSave.CheckSave")

        If errorPrompt Then
            MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 296) & errDescription, MsgBoxStyle.OkOnly, "AttachmentSave.CheckSave")
        End If
        Err.Clear()

        Return CheckSave
    End Function


    ''' <summary>
    ''' Replaces characters not allowed in a path with replacementChar while keeping backslashes and
    ''' a drive colon: C:\Mail\Q1: Report? becomes C:\Mail\Q1- Report-. newDir is read but not
    ''' changed, and errors are ignored.
    ''' </summary>
    Private Function MakeValidPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String

        ' Removes invalid characters from the input string
        On Error Resume Next
        Dim ftmp As String
        Dim i As Integer
        Dim tmpStr As String
        Dim foundColon As Boolean

        ftmp = newDir

        ' A colon in the second position is taken as a drive-letter colon and restored after the
        ' replacements below.
        If Mid(ftmp, 2, 1) = ":" Then
            foundColon = True
        End If

        tmpStr = "#/:*?<>|"""

        ' The fixed list covers the hash, slash, colon, wildcards, angle brackets, pipe and double
        ' quote. The system list then adds the characters .NET reports as invalid in paths.
        For i = 1 To Len(tmpStr)
            ftmp = Replace(ftmp, Mid(tmpStr, i, 1), replacementChar)
        Next

        Dim InvalidChars() As Char = IO.Path.GetInvalidPathChars()
        Dim inChar As Char

        For Each inChar In InvalidChars
            ftmp = Replace(ftmp, inChar, replacementChar)
        Next


        If foundColon Then
            Mid(ftmp, 2, 1) = ":"
        End If

        MakeValidPath = ftmp

    End Function


    ' //////////////////////////////////////////
    ' ///  ADDS A PAPERCLIP TO THE BODY OF THE MESSAGE
    ' //////////////////////////////////////////

    Public Function AttachPaperclip(ByRef olMailItem As Object, Optional ByVal forceRetain As Boolean = False, Optional ByVal m_olApp As Outlook.Application = Nothing) As Boolean
        ' Adds Paperclip.ico from the application folder as an attachment, so an item still
        ' carries an attachment after others were removed. Skipped when RetainPaperclip is 0.
        ' Returns True when no error occurs, including the skipped case, and False after showing
        ' an error message.
        Dim retainPaperclip As Boolean = False
        Dim errLine As Integer

        On Error GoTo ErrorHandler

        errLine = 300
        ' Defaults to on; CInt then CBool means any nonzero stored number enables it.
        retainPaperclip = CBool(CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefRetainPaperclip, "1")))

        WriteToLog("AttachPaperclip", "Retain Paperclip: " & retainPaperclip)

        errLine = 310
        If retainPaperclip Then
            errLine = 312

            errLine = 316
            WriteToLog("AttachPaperclip", "Attachment Count: " & olMailItem.Attachments.Count)

            Dim numbOfCharBefore As Integer

            errLine = 318
            ' Rich text, and any format not matching HTML, is switched to HTML and saved before
            ' the icon is added; the HTML case is left alone. numbOfCharBefore is only written to
            ' the log.
            Dim msgFormat As String = olMailItem.BodyFormat.ToString

            If msgFormat = Outlook.OlBodyFormat.olFormatRichText Then

                olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                olMailItem.Save()
                numbOfCharBefore = Len(olMailItem.HTMLBody) - 1

            ElseIf msgFormat = Outlook.OlBodyFormat.olFormatHTML Then
                numbOfCharBefore = Len(olMailItem.HTMLBody) - 1

            Else
                olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                olMailItem.Save()
                numbOfCharBefore = Len(olMailItem.HTMLBody) - 1

            End If

            errLine = 320
            WriteToLog("AttachPaperclip", "Adding paperclip to " & msgFormat & " email at " & numbOfCharBefore)

            ' The icon is added with a fixed display name; SaveAttachment later recognises it by
            ' the file name paperclip.ico and never saves or removes it.
            olMailItem.Attachments.Add(My.Application.Info.DirectoryPath & "\Paperclip.ico", , , "Paperclip retained by Attachment Save")

            errLine = 330
            WriteToLog("AttachPaperclip", "Retained paperclip with " & My.Application.Info.DirectoryPath & "\Paperclip.ico")

            errLine = 340
            olMailItem.Save()
        End If

        Return True

ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred at line " & errLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.AttachPaperclip")

    End Function


    ' //////////////////////////////////////////
    ' //////////////////////////////////////////
    Private Function SaveAttachments(ByRef olItem As Object, ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer, ByRef rawPath As String) As Boolean
        ' Saves every attachment of the item through SaveAttachment, stopping at the first one
        ' that returns 0. It then finishes the item: it adds the paperclip when removal was
        ' requested, writes the collected link HTML and saves. Returns True only when the item had
        ' attachments and the last result was nonzero. Errors are logged, shown only with
        ' errorPrompt, and return False.
        Dim i As Integer
        Dim errDescription As String
        Dim result As Integer
        Dim path As String
        Dim attachmentCount As Integer
        Dim olMailItem As Object
        Dim attachment As Outlook.Attachment
        Dim errLine As Integer
        Dim oRealAtt As CRealAttachments
        Dim wrpr As Object
        Dim editorFormat As CEditorFormat

        SaveAttachments = False

        On Error GoTo ErrorHandler

        errLine = 42
        ' The cleaned folder is what SaveAttachment receives; a folder that cannot be created ends
        ' the call with False after a localized message.
        path = MakeValidPath(rawPath, "-")

        errLine = 43
        ' Check whether the directory exists, and set it if it doesn't
        If Not My.Computer.FileSystem.DirectoryExists(path) Then
            errLine = 44
            Dim success As Boolean
            success = CYSUtil.YSUtil_MakeFullPath(path)
            If Not success Then
                MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 294) & path & vbCrLf & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 295), MsgBoxStyle.OkOnly, m_section)
                Exit Function
            End If
        End If

        errLine = 6
        olMailItem = olItem

        oRealAtt = New CRealAttachments
        oRealAtt.Section = AttachmentSaveRoutines.m_section
        oRealAtt.olApp = olMailItem.Application
        ' CRealAttachments decides which attachments are counted and indexed; its indices are what
        ' the loop and SaveAttachment use.
        attachmentCount = oRealAtt.Count(olItem)
        WriteToLog("SaveAttachments", "Attachments Count:" & attachmentCount)
        WriteToLog("SaveAttachments", "SavePath:" & path)

        errLine = 8
        ' Cleared so only links from this item end up in the body written after the loop.
        m_HTMLBody = ""

        ' //////////////////////////////////////////////////
        ' // FOR EACH ATTACHMENT
        ' //  - SAVE IT
        ' //////////////////////////////////////////////////
        errLine = 10
        m_multipleAttachmentsPath = ""
        If attachmentCount > 1 Then
            m_multipleAttachmentsPath = path
        End If
        ' Snapshot used after the loop to tell whether any attachment was completed.
        Dim savedCountAtStart As Integer = AttachmentsRemovedCount

        ' Walks from the last index down, as CheckSave does.
        For i = attachmentCount - 1 To 0 Step -1
            errLine = 12
            attachment = oRealAtt.OutlookAttachment(i)


            errLine = 141
            WriteToLog("SaveAttachments", "Attachment Index:" & i)

            errLine = 142
            WriteToLog("SaveAttachments", "Attachment TypeName: " & TypeName(attachment))

            errLine = 143
            WriteToLog("SaveAttachments", "Attachment Type: " & attachment.Type.ToString())

            errLine = 144
            WriteToLog("SaveAttachments", "Attachment DisplayName: " & attachment.DisplayName)

            errLine = 148
            ' OLE attachments are logged without a file name here; SaveAttachment later skips
            ' them.
            If attachment.Type <> Outlook.OlAttachmentType.olOLE Then
                WriteToLog("SaveAttachments", "Attachment Name: " & attachment.FileName)
            End If

            errLine = 16
            result = SaveAttachment(olMailItem, attachment, errorPrompt, addURL, removeAttachment:=removeAttachment, deleteAttachment:=deleteAttachment, readWrite:=readWrite, path:=path, realAttachments:=oRealAtt, attachmentIndex:=i)

            ' A result of 0 means the user cancelled or saving failed: stop processing
            errLine = 18
            WriteToLog("SaveAttachments", "Result: " & result)
            ' Other results continue the loop: 1 for a completed or OLE attachment, 2 for an
            ' excluded file, a protected icon or a declined overwrite, and 3 for a cancelled
            ' save-as dialog.
            If result = 0 Then
                errLine = 20
                attachment = Nothing
                Exit For
            Else
                ' Clears any pending error state before the next attachment and re-arms the
                ' handler.
                On Error Resume Next : Err.Clear() : On Error GoTo ErrorHandler
                errLine = 22
                attachment = Nothing
            End If
        Next i

        ' update the email body to add the URL information
        errLine = 24
        m_multipleAttachmentsPath = ""
        ' result holds only the last attachment's outcome; this step needs it nonzero and at least
        ' one completed attachment. Example: with three attachments, if the overwrite prompt for
        ' the second one visited is cancelled, the loop stops. Nothing below runs and False is
        ' returned, although one file was saved.
        If result <> 0 And AttachmentsRemovedCount <> savedCountAtStart Then
            If removeAttachment Then AttachPaperclip(olMailItem)

            ' Links gathered in m_HTMLBody replace the whole body, wrapped in a Body tag, and are
            ' saved through the wrapper object.
            If m_HTMLBody <> "" Then
                If addURL Then
                    wrpr = CreateObject("SSOutlook.SSSafeMailItem")
                    wrpr.item = olMailItem

                    wrpr.HTMLBody = "<Body>" & m_HTMLBody & "</Body>"
                    wrpr.Save()

                    wrpr = Nothing
                    m_HTMLBody = ""
                End If
            End If

            errLine = 350
            ' Saves the item after the paperclip and body changes so the removals and links are
            ' stored.
            olMailItem.Save()
        End If

        oRealAtt = Nothing
        olMailItem = Nothing

        If attachmentCount > 0 And result <> 0 Then
            SaveAttachments = True
        End If

        Exit Function

ErrorHandler:

        errDescription = Err.Description

        WriteToLog("SaveAttachments.Handler", "Could not save attachments.  Reason: " & errDescription & "; Attempting to save to " & path & " with attachment index = " & i)

        ' The log line always records the folder and index; the message box appears only with
        ' errorPrompt, and False is returned.
        If errorPrompt Then
            CYSUtil.YSUtil_MsgBox("Could not save attachments.  LastLineNumber: " & errLine & "; Reason: " & errDescription & "; Attempting to save to " & path & " with attachment index = " & i, 0, "AttachmentSave.SaveAttachments")
        End If

        attachment = Nothing
        olMailItem = Nothing
        wrpr = Nothing
        editorFormat = Nothing
        Err.Clear()

        Return SaveAttachments

    End Function


    ' //////////////////////////////////////////
    ' //////////////////////////////////////////

    Private Function AutomaticallyRename(ByVal olMailItem As Outlook.MailItem, ByVal rawFileName As String, Optional ByVal wantedPath As String = "") As String
        ' Builds the file name for a saved attachment from the AutomaticRenameKeywords pattern,
        ' filling in received date, sender name, sender address, subject and the attachment's own
        ' name, with the extension kept at the end. When a folder is known, from wantedPath or the
        ' SaveAsMRUPath setting, and OverwriteWanted is 0, a number is inserted until the name is
        ' unused there. Only the name is returned, from StripPath. On error a message is shown and
        ' Nothing is returned.
        Dim endPos As Integer
        Dim fileName As String
        Dim fileNameWanted As String
        Dim keywords As String
        Dim overwriteWanted As Integer
        Dim pathName As String
        Dim pathWanted As String
        Dim senderName As String
        Dim senderAddress As String
        Dim namePart As String
        Dim extensionPart As String
        Dim errLine As Integer
        Dim lastPeriod As Integer
        Dim iCtr As Integer
        Dim fileNameTemp As String
        Dim dateString As String
        Dim DateTimeFormat As String
        Dim dateValue As Date
        Dim dateKeyword As String
        Dim senderNameKeyword As String
        Dim senderAddressKeyword As String
        Dim subjectKeyword As String
        Dim attachmentNameKeyword As String

        On Error GoTo ErrorHandler

        ' The parameter is typed as a mail item, so the caller's object must convert to one; the
        ' date is then formatted as in RenameIt.
        errLine = 10
        keywords = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRenameKeywords, "<attachment name>")

        WriteToLog("AutomaticallyRename", "Attachment Keywords: " & keywords)

        dateKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 308)
        If keywords.IndexOf(dateKeyword, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            DateTimeFormat = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRenameDateTimeFormat, "yyyy/MM/dd hh:mm")
            dateValue = olMailItem.ReceivedTime
            dateString = dateValue.ToString(DateTimeFormat)

            dateString = Replace(dateString, "/", "-")
            dateString = Replace(dateString, ":", "-")
            keywords = Replace(keywords, dateKeyword, dateString, , , CompareMethod.Text)
        End If

        errLine = 20
        ' Sender name and address are filled in exactly as in RenameIt.
        senderNameKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 306)

        If InStr(1, keywords, senderNameKeyword, CompareMethod.Text) <> 0 Then
            Dim wrpr As Object
            wrpr = CreateObject("SSOutlook.SSSafeMailItem")
            wrpr.item = olMailItem

            senderName = wrpr.SenderName

            keywords = Replace(keywords, senderNameKeyword, senderName, , , CompareMethod.Text)

            wrpr = Nothing
        End If

        errLine = 30
        senderAddressKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 307)

        If InStr(1, keywords, senderAddressKeyword, CompareMethod.Text) <> 0 Then
            Dim prop As New CExtendedMAPIProperties
            Dim sender As Object
            Dim wrpr As Object
            wrpr = CreateObject("SSOutlook.SSSafeMailItem")
            wrpr.item = olMailItem

            If wrpr.Sender IsNot Nothing Then
                sender = wrpr.Sender
                If sender.Type = "EX" Then
                    senderAddress = prop.GetSMTPAddress(sender)
                Else
                    senderAddress = prop.GetSenderEmailAddress(wrpr)
                End If
                sender = Nothing
            Else
                senderAddress = prop.GetSenderEmailAddress(wrpr)
            End If

            wrpr = Nothing

            keywords = Replace(keywords, senderAddressKeyword, senderAddress, , , CompareMethod.Text)

            prop = Nothing
        End If

        errLine = 40
        ' A missing subject becomes [No Subject]; it is then cut to fit about 127 characters, as
        ' in RenameIt.
        Dim subject As String = olMailItem.Subject

        If Not subject Is Nothing Then
            fileName = CYSUtil.YSUtil_MakeValidFileName(subject)
        Else
            fileName = "[No Subject]"
        End If

        endPos = Len(keywords)
        Const maxLen As Integer = 127
        If endPos < maxLen Then
            fileName = Left(fileName, (maxLen - endPos))
            subjectKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 305)
            keywords = Replace(keywords, subjectKeyword, fileName, , , CompareMethod.Text)
        End If

        WriteToLog("AutomaticallyRename", "A) Rename to " & keywords)

        errLine = 50
        attachmentNameKeyword = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 303)

        ' Split filename into 2 pieces - attachment name and file extension
        ' and rename the attachment portion of the file name without touching
        ' the file extension
        fileNameWanted = rawFileName
        ' Only the part before the last dot goes into the pattern, and the extension is appended
        ' afterwards. A pattern of Scan followed by the attachment name keyword, with a raw name
        ' invoice.pdf, gives Scan invoice.pdf. A name with no dot is substituted whole and no
        ' extension is added.
        lastPeriod = InStrRev(fileNameWanted, ".")

        If lastPeriod = 0 Then 'no extension
            keywords = Replace(keywords, attachmentNameKeyword, fileNameWanted, , , CompareMethod.Text)
        Else ' has an extension
            namePart = Mid$(fileNameWanted, 1, lastPeriod - 1)
            namePart = Replace(keywords, attachmentNameKeyword, namePart, , , CompareMethod.Text)
            extensionPart = Mid$(fileNameWanted, lastPeriod, Len(fileNameWanted) - lastPeriod + 1)
            keywords = namePart & extensionPart
        End If

        WriteToLog("AutomaticallyRename", "B) Rename to " & keywords)

        errLine = 60

        ' Hash signs become dashes before the name is cleaned, matching the replacements
        ' SaveAttachment applied to the raw name.
        keywords = Replace(keywords, "#", "-")

        fileNameWanted = CYSUtil.YSUtil_MakeValidFileName(keywords)

        If Not wantedPath = "" Then
            pathWanted = wantedPath
        Else
            ' Without wantedPath, the last save-as folder stored in SaveAsMRUPath is used only for
            ' the uniqueness check; an empty value skips numbering.
            pathWanted = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, "SaveAsMRUPath", "")
        End If

        ' A save path already ends with "\", and the file is saved as that path and the name.
        Dim separator As String = System.IO.Path.DirectorySeparatorChar
        ' No separator is added when the folder already ends in a backslash, so C:\Saved\ and
        ' C:\Saved both give one backslash before the name.
        If Right(pathWanted, 1) = "\" Then separator = ""

        If pathWanted <> "" Then
            pathName = pathWanted & separator & fileNameWanted
        Else
            pathName = fileNameWanted
        End If

        WriteToLog("AutomaticallyRename", "C) Rename to " & pathName)


        errLine = 70
        If pathWanted <> "" Then
            ' generate a uniquely numbered filename if necessary
            overwriteWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefOverwriteWanted, "0"))
            WriteToLog("AutomaticallyRename", "Overwrite: " & overwriteWanted & " (1 = overwrite it)")

            If overwriteWanted = 0 Then
                iCtr = 1
                errLine = 440

                If CYSUtil.YSUtil_FileExists(pathName) Then

                    errLine = 441
                    WriteToLog("AutomaticallyRename", "File exists: " & pathName)

                    ' Numbers go before the last dot of the cleaned name, each try built from that
                    ' name: a.pdf, then a-1.pdf, then a-2.pdf.
                    Do While My.Computer.FileSystem.FileExists(pathName)

                        errLine = 442
                        fileNameTemp = fileNameWanted

                        errLine = 444
                        lastPeriod = InStrRev(fileNameTemp, ".")

                        If lastPeriod = 0 Then
                            pathName = pathWanted & separator & fileNameWanted & "-" & iCtr
                        Else
                            namePart = Mid$(fileNameTemp, 1, lastPeriod - 1)
                            extensionPart = Mid$(fileNameTemp, lastPeriod, Len(fileNameTemp) - lastPeriod + 1)
                            pathName = pathWanted & separator & namePart & "-" & iCtr & extensionPart
                        End If

                        iCtr = iCtr + 1
                        WriteToLog("AutomaticallyRename", "Checking new filename: " & pathName)
                    Loop
                End If
                ' going on - the filename is unique

            End If
        End If

        errLine = 80
        ' Only the name part is returned; SaveAttachment joins it to its own folder.
        fileNameWanted = StripPath(pathName)

        WriteToLog("AutomaticallyRename", "Rename to " & fileNameWanted)

        Return fileNameWanted

ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred at line " & errLine & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.AutomaticallyRename")

    End Function

    ' //////////////////////////////////////////
    ' //////////////////////////////////////////
    Private Function SaveAttachment(ByRef olMailItem As Object, ByRef olAttachmentItem As Object, ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer, ByRef path As String, Optional ByVal realAttachments As CRealAttachments = Nothing, Optional ByVal attachmentIndex As Integer = -1) As Integer
        ' Saves one attachment and applies the per-file options. Returns 0 on cancel or error,
        ' which stops SaveAttachments; 1 when done or when an OLE attachment is skipped; 2 for an
        ' excluded file, a protected icon or a declined overwrite; and 3 when the save-as dialog
        ' is cancelled. Only the completed path raises AttachmentsRemovedCount. The name comes
        ' from AutomaticallyRename, the raw attachment name or the save-as dialog, depending on
        ' the rename and button settings.
        Dim fileName As String
        Dim errDescription As String
        Dim pathName As String
        Dim endPos As Integer
        Dim excludeList As String
        Dim excludeFile As Boolean
        Dim attrib As Integer
        Dim lastDigit As Integer
        Dim yesNo As MsgBoxResult
        Dim reply As Boolean
        Dim errLine As Integer
        Dim dest As frmSavePath
        Dim myDate As Date
        Dim execWanted As Integer
        Dim emailFileName As String

        Dim eAttachment As Outlook.Attachment

        On Error GoTo ErrorHandler

        SaveAttachment = 0
        errLine = 2
        eAttachment = olAttachmentItem

        ' When CRealAttachments and an index are given, the attachment is fetched again by index
        ' and takes precedence over olAttachmentItem.
        If Not realAttachments Is Nothing And attachmentIndex <> -1 Then
            eAttachment = realAttachments.OutlookAttachment(attachmentIndex)
        End If

        If Not eAttachment.Type = Outlook.OlAttachmentType.olOLE Then

            errLine = 4
            fileName = eAttachment.FileName

            ' Hash, question mark and ampersand become dashes; an empty name falls back to the
            ' display name with .txt appended.
            fileName = Replace(fileName, "#", "-")
            fileName = Replace(fileName, "?", "-")
            fileName = Replace(fileName, "&", "-")

            If Trim(fileName) = "" Then
                errLine = 410
                fileName = Replace(eAttachment.DisplayName, "#", "-") & ".txt"
                fileName = Replace(fileName, "?", "-")
                fileName = Replace(fileName, "&", "-")
            End If

            errLine = 400
            excludeList = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExclusionList, "")
            If excludeList <> "" Then
                ' Matching is against the cleaned name, so patterns must use dashes where the
                ' original name had those three characters.
                excludeFile = IsAMatch(fileName, excludeList)
                If excludeFile Then
                    ' File was excluded
                    SaveAttachment = 2
                    Exit Function
                End If
            End If

            errLine = 420
            ' These checks use the lowercased cleaned name, so the paperclip added by
            ' AttachPaperclip is never saved or removed, whatever its case.
            emailFileName = LCase(fileName)
            If emailFileName = "paperclip.ico" Then
                ' Do not delete the paperclip, it was put here to show removal of attachment
                SaveAttachment = 2
                Exit Function
            End If

            errLine = 425
            emailFileName = LCase(fileName)
            If emailFileName = "sperrysoftware.ico" Then
                ' Do not delete our email badge, it's to show ownership of content
                SaveAttachment = 2
                Exit Function
            End If

            Dim autoSaved As Integer
            Dim buttonClicked As Integer
            Dim renameWanted As Integer

            errLine = 430
            buttonClicked = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefButtonClicked, "0"))
            autoSaved = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefOptionalRenameWanted, "0"))
            WriteToLog("SaveAttachment", "ButtonClicked: " & buttonClicked & "; OptionalRenameWanted: " & autoSaved)

            ' Both the button flag and OptionalRenameWanted must be nonzero to prompt. The
            ' suggested name is built without a folder, so numbering is checked against
            ' SaveAsMRUPath, and this branch does not create the save folder.
            If autoSaved <> 0 And buttonClicked <> 0 Then

                errLine = 431
                fileName = AutomaticallyRename(olMailItem, fileName)
                errLine = 432
                dest = New frmSavePath
                pathName = dest.SaveAs(path & fileName)
                dest = Nothing

                errLine = 434
                ' An empty result from the dialog means it was cancelled; returning 3 lets
                ' SaveAttachments move on to the next attachment.
                If pathName = "" Then
                    ' User has cancelled the dialog
                    SaveAttachment = 3
                    Exit Function
                End If
            Else

                errLine = 436
                WriteToLog("SaveAttachment", "Checking path: " & path)
                ' The folder is created if missing; failure is only logged and shows up later as a
                ' save error.
                If Not My.Computer.FileSystem.DirectoryExists(path) Then
                    reply = CYSUtil.YSUtil_MakeFullPath(path)
                    WriteToLog("SaveAttachment", "Building path.  Success: " & reply)
                End If

                errLine = 438
                renameWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefAutomaticRename, "1"))
                ' With AutomaticRename on, the default, the name is already unique unless
                ' overwriting is enabled, and no overwrite prompt follows.
                If renameWanted Then
                    errLine = 440
                    fileName = AutomaticallyRename(olMailItem, fileName, path)
                    pathName = path & fileName
                Else

                    errLine = 450
                    ' If overwrite is set, won't going to confirm a replace....
                    On Error Resume Next ' to avoid an expected runtime error
                    pathName = path & fileName
                    ' With OverwriteWanted set, the existing file is deleted first. The prompt
                    ' below appears only when the file is still there, either because overwriting
                    ' is off or the delete did not happen.
                    If CYSUtil.YSUtil_FileExists(pathName) Then
                        errLine = 452
                        If CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefOverwriteWanted, "0")) <> 0 Then Kill(pathName)
                        errLine = 454
                        ' File exists, check whether it is to be overwritten:
                        If My.Computer.FileSystem.FileExists(pathName) Then

                            errLine = 456
                            yesNo = MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 143) & pathName & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 144) & vbCrLf & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 145), MsgBoxStyle.YesNoCancel, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 146))
                            ' Yes opens the save-as dialog, first shortening a name over 128
                            ' characters to its first 40 characters plus the extension, so a
                            ' 150-character name ending in .pdf becomes 44 characters. No returns
                            ' m_responseNoToAll, and Cancel returns 0, which stops the whole
                            ' attachment loop.
                            If yesNo = MsgBoxResult.Yes Then
                                If Len(fileName) > 128 Then
                                    endPos = InStrRev(fileName, ".")
                                    If endPos > 0 Then
                                        fileName = Left(fileName, 40) & Right(fileName, Len(fileName) - endPos + 1)
                                    Else ' just in case we don't find an extension for some weird reason
                                        fileName = Left(fileName, 40)
                                    End If
                                End If

                                dest = New frmSavePath
                                pathName = dest.SaveAs(path & fileName)
                                dest = Nothing

                            ElseIf yesNo = MsgBoxResult.No Then
                                SaveAttachment = m_responseNoToAll
                                Exit Function
                            Else
                                ' Cancel
                                SaveAttachment = 0
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If

            On Error GoTo ErrorHandler


            errLine = 6
            WriteToLog("SaveAttachment", "Saving attachment to: " & pathName)
            WriteToLog("SaveAttachment", "Attachment DisplayName: " & eAttachment.DisplayName)
            WriteToLog("SaveAttachment", "Attachment Index: " & attachmentIndex)

            errLine = 8
            ' Errors from the save are caught in place rather than in the handler, so they get a
            ' detailed message and the function leaves with 0.
            Err.Clear()
            On Error Resume Next
            eAttachment.SaveAsFile(pathName)

            If Err.Number = 0 Then
                ' A False result from Files.WaitForFile triggers one more SaveAsFile and wait; a
                ' second False is not acted on.
                reply = Files.WaitForFile(pathName, m_section, m_friendlyName)

                If reply = False Then
                    eAttachment.SaveAsFile(pathName)
                    reply = Files.WaitForFile(pathName, m_section, m_friendlyName)
                End If
            End If

            Dim errorOccurred As Boolean = False
            If Err.Number <> 0 Then
                errorOccurred = True
                ' This message is shown regardless of errorPrompt and includes the last Win32
                ' error code.
                CYSUtil.YSUtil_MsgBox("Error occurred at or near line " & errLine & ".  Reason: " & Err.Description & " (" & Err.LastDllError & ").  Path: " & path, MsgBoxResult.Ok, "AttachmentSave.SaveAttachment")
            End If

            ' The attachment date is changed to match that of the email.  This makes sense for
            ' attachments that are saved for archival reasons - like from Sent Items.
            On Error GoTo ErrorHandler
            If errorOccurred Then Exit Function

            errLine = 9
            ' The file time is set to the item's received time; an error here goes to the handler
            ' and returns 0 even though the file was written.
            myDate = olMailItem.ReceivedTime

            reply = ManipulateFileTime.ChangeDateTo(pathName, CStr(myDate))

            If readWrite = m_optReadWrite_noChange Then
                'No manipulation necessary
            ElseIf readWrite = m_optReadWrite_readOnly Then
                errLine = 10
                attrib = GetFileAttributes(pathName)
                ' The parity of the last decimal digit equals the parity of the whole value, so
                ' this tests the lowest attribute bit, the Win32 read-only flag. 32 ends in 2, so
                ' 33 is written; 33 ends in 3 and is left alone.
                lastDigit = Right(CStr(attrib), 1)
                If lastDigit = 1 Or lastDigit = 3 Or lastDigit = 5 Or lastDigit = 7 Or lastDigit = 9 Then
                    ' already read only
                Else
                    errLine = 12

                    WriteToLog("SaveAttachment", "Marking attachment read only")
                    SetFileAttributes(pathName, attrib + 1)
                End If
                errLine = 14
            ElseIf readWrite = m_optReadWrite_readWrite Then
                errLine = 16
                attrib = GetFileAttributes(pathName)
                lastDigit = Right(CStr(attrib), 1)
                ' The same parity test in reverse: an odd value has the read-only bit set, and 1
                ' is subtracted to clear it.
                If lastDigit = 0 Or lastDigit = 2 Or lastDigit = 4 Or lastDigit = 6 Or lastDigit = 8 Then
                    ' already read+write enabled
                Else
                    errLine = 18
                    SetFileAttributes(pathName, attrib - 1)
                End If
            End If

            ' This is an automatic attachment removal

            errLine = 20
            Dim reattachSuccessful As Boolean = True
            WriteToLog("SaveAttachment", "Remove attachment wanted: " & removeAttachment)
            ' The attachment is removed only if the saved file is found on disk; otherwise it
            ' stays attached and no link is added. deleteAttachment is honoured only together with
            ' removal and sends the saved file to the recycle bin, even when the attachment could
            ' not be removed.
            If removeAttachment Then
                If My.Computer.FileSystem.FileExists(pathName) Then
                    errLine = 26
                    eAttachment.Delete()
                    WriteToLog("SaveAttachment", "Removed attachment")
                Else
                    CYSUtil.YSUtil_MsgBox("Error occurred, leaving file attached: Could not find file at '" & pathName & "'", 0, "")
                    reattachSuccessful = False
                End If

                errLine = 28

                If deleteAttachment Then
                    CYSUtil.YSUtil_DeleteToRecycleBin(pathName)
                End If
            Else
                ' otherwise, leave the attachment as is
            End If

            errLine = 32
            If addURL Then
                ' update the email body in memory so the file can be saved all together with the attachments

                If reattachSuccessful Then
                    errLine = 34
                    reply = UpdateEmailBody(olMailItem, "file:///" & pathName)

                    errLine = 36
                    If reply Then
                        ' Force save while email is still an object
                        errLine = 38
                        olMailItem.Save()
                        WriteToLog("UpdateEmailBody", "Body (without removal) after save: " & olMailItem.body)
                    End If
                End If
            End If

            ' ExecuteProgram still checks ExecuteOn, so this runs only for the attachments-only or
            ' both settings.
            execWanted = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteWanted, "0"))
            If execWanted Then
                ExecuteProgram(pathName)
            End If
            ' Counted for every non-OLE attachment that gets here, whether or not it was removed.
            AttachmentsRemovedCount = AttachmentsRemovedCount + 1
        Else

            ' Do not save OLE attachments
            If eAttachment.Type = Outlook.OlAttachmentType.olByValue Then
                WriteToLog("SaveAttachment", "Attachment Type: olByValue")
            ElseIf eAttachment.Type = Outlook.OlAttachmentType.olByReference Then
                WriteToLog("SaveAttachment", "Attachment Type: olByReference")
            ElseIf eAttachment.Type = Outlook.OlAttachmentType.olEmbeddeditem Then
                WriteToLog("SaveAttachment", "Attachment Type: olEmbeddedItem")
            ElseIf eAttachment.Type = Outlook.OlAttachmentType.olOLE Then
                WriteToLog("SaveAttachment", "Attachment Type: olOLE")
            Else
                WriteToLog("SaveAttachment", "Attachment Type: " & eAttachment.Type)
            End If

            WriteToLog("SaveAttachment", "Not saving attachment (wrong type)")

        End If

        errLine = 40

        SaveAttachment = 1

        Exit Function

ErrorHandler:

        ' Any error path ends with 0, which stops SaveAttachments. With errorPrompt set, marker 8
        ' gets the localized could-not-save message and other markers a detailed one.
        SaveAttachment = 0

        errDescription = Err.Description

        WriteToLog("SaveAttachment.Handler", "Error occurred.  Could not save attachment.  LastLineNumber: " & errLine & "; Reason: " & errDescription & "; Attempting to save to " & pathName)

        If errorPrompt Then
            If errLine = 8 Then
                MsgBox(CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 147) & pathName & CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 148) & errDescription, MsgBoxStyle.OkOnly, m_friendlyName)
            Else
                CYSUtil.YSUtil_MsgBox("Error occurred: Could not save attachment.  LastLineNumber: " & errLine & "; Reason: " & errDescription & "; Attempting to save to " & pathName, 0, "AttachmentSave.SaveAttachment")
            End If
        End If

        Err.Clear()

        Return SaveAttachment

    End Function

    ' Escapes characters that cmd.exe would otherwise treat as command operators
    Private Function EscapeCmdArgument(ByVal value As String) As String
        ' Carets are doubled first so the carets added for the other operators are not doubled
        ' again: a&b(1) becomes a^&b^(1^).
        Dim escaped As String = Replace(value, "^", "^^")
        For Each specialChar As String In New String() {"&", "|", "<", ">", "(", ")"}
            escaped = Replace(escaped, specialChar, "^" & specialChar)
        Next
        Return escaped
    End Function

    ' Replaces the %1 placeholder with the file path as a single quoted argument
    Private Function SubstitutePathArgument(ByVal commandLine As String, ByVal pathName As String) As String
        ' Double quotes are removed from the path and it is wrapped in one pair. A placeholder
        ' already written as quoted %1 is replaced first so it does not end up double-quoted, then
        ' any bare %1. A command line without %1 is returned unchanged, with no path appended.
        Dim quotedPath As String = """" & Replace(pathName, """", "") & """"
        Dim result As String = Replace(commandLine, """%1""", quotedPath, , , CompareMethod.Binary)
        result = Replace(result, "%1", quotedPath, , , CompareMethod.Binary)
        Return result
    End Function

    ' //////////////////////////////////////////
    ' //////////////////////////////////////////
    Private Function ExecuteProgramOnEmail(ByRef pathName As String) As Boolean

        ' Runs the configured command for a saved message copy when ExecuteOn is emails only or
        ' both and the file exists. The command is either the DOS form, with the saved file as
        ' source and the destination folder plus its name as target, or the ExecuteCommandLine
        ' setting with %1 substitution. The process starts with normal focus and is not waited on.
        ' Errors show a message and return False.
        Dim appString As String
        Dim appName As String
        Dim executeOn As Integer
        Dim errLine As Integer
        Dim destFolderPath, dosCommandName, dosOption As String
        Dim TmpCmd As String = String.Empty

        On Error GoTo ErrorHandler

        errLine = 2
        ' The default of 1 means attachments only, so without a stored value nothing runs for
        ' messages.
        executeOn = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteOn, CStr(1)))

        errLine = 4
        If My.Computer.FileSystem.FileExists(pathName) Then

            If executeOn = m_executeOnEmailsOnly Or executeOn = m_executeOnBoth Then

                errLine = 6
                dosOption = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSSelectedOption, "0")
                errLine = 8
                If CInt(dosOption) = 1 Then
                    WriteToLog("ExecuteProgramOnEmail", "DOS Command Selected")
                    Dim source As String = IO.Path.GetFileName(pathName)
                    destFolderPath = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSDestinationPath, "")
                    dosCommandName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSCommand, "")
                    errLine = 10
                    ' Both the command name and an existing destination folder are required;
                    ' otherwise only a log line is written and nothing runs.
                    If Not dosCommandName = String.Empty AndAlso Not destFolderPath = String.Empty Then
                        If System.IO.Directory.Exists(destFolderPath) Then
                            ' Each path is caret-escaped and enclosed in caret-escaped quotes, so
                            ' cmd.exe passes the quotes through while still honouring the carets
                            ' inside them.
                            TmpCmd = "cmd.exe /c " & dosCommandName & " ^""" & EscapeCmdArgument(pathName) & "^"" ^""" & EscapeCmdArgument(destFolderPath & "\" & source) & "^"""
                            errLine = 12
                        Else
                            WriteToLog("ExecuteProgramOnEmail", "Directory " & destFolderPath & " does not exists")
                        End If
                    Else
                        WriteToLog("ExecuteProgramOnEmail", "dosCommandName: " & dosCommandName & " destFolderPath: " & destFolderPath)
                    End If
                Else
                    errLine = 14
                    appString = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteCommandLine, "")
                    errLine = 16
                    If appString <> "" Then
                        Dim firstPart As String
                        firstPart = appString
                        WriteToLog("ExecuteProgramOnEmail", "firstPart: " & firstPart)

                        errLine = 18
                        appName = SubstitutePathArgument(firstPart, pathName)
                        WriteToLog("ExecuteProgramOnEmail", "Executing " & appName)

                        TmpCmd = appName
                        errLine = 20

                    End If
                End If

                If Not TmpCmd = String.Empty Then
                    WriteToLog("ExecuteProgramOnEmail", "Executing " & TmpCmd)
                    errLine = 22
                    ' Shell starts the command and returns without waiting for it to finish.
                    Shell(TmpCmd, AppWinStyle.NormalFocus, False)

                End If

            End If

        Else
            WriteToLog("ExecuteOnEmail", "File not found: " & pathName)
        End If

        Return True

ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & errLine & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.ExecuteProgramOnEmail")
    End Function


    ''' <summary>
    ''' Runs the configured command for a saved attachment when ExecuteOn is attachments only or
    ''' both and the file exists, in a hidden window and without waiting. It builds the DOS command
    ''' form the same way as ExecuteProgramOnEmail but splits the command line before substituting.
    ''' Errors show a message and return False.
    ''' </summary>
    Private Function ExecuteProgram(ByRef pathName As String) As Boolean
        Dim endPos As Integer
        Dim appString As String
        Dim appName As String
        Dim executeOn As Integer
        Dim errLine As Integer
        Dim destFolderPath, dosCommandName, retVal As String
        Dim TmpCmd As String = String.Empty

        On Error GoTo ErrorHandler

        errLine = 2
        executeOn = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteOn, CStr(1)))

        errLine = 4
        If My.Computer.FileSystem.FileExists(pathName) Then

            If executeOn = m_executeOnAttachmentsOnly Or executeOn = m_executeOnBoth Then
                errLine = 6
                Dim dosOption As String
                dosOption = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSSelectedOption, "0")
                If CInt(dosOption) = 1 Then
                    WriteToLog("ExecuteProgram", "DOS Command Selected")
                    Dim source As String = IO.Path.GetFileName(pathName)
                    errLine = 8
                    destFolderPath = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSDestinationPath, "")
                    dosCommandName = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefDOSCommand, "")
                    errLine = 10
                    If Not dosCommandName = String.Empty AndAlso Not destFolderPath = String.Empty Then
                        If System.IO.Directory.Exists(destFolderPath) Then
                            TmpCmd = "cmd.exe /c " & dosCommandName & " ^""" & EscapeCmdArgument(pathName) & "^"" ^""" & EscapeCmdArgument(destFolderPath & "\" & source) & "^"""
                        Else
                            WriteToLog("ExecuteProgram", "Directory " & destFolderPath & " does not exists")
                        End If
                    Else
                        WriteToLog("ExecuteProgram", "dosCommandName: " & dosCommandName & " destFolderPath: " & destFolderPath)
                    End If
                Else
                    errLine = 12
                    appString = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefExecuteCommandLine, "")
                    errLine = 14
                    If appString <> "" Then
                        ' The command line is split after its last backslash, and %1 is replaced
                        ' only in the part after it. For C:\Tools\conv.exe "%1" the folder
                        ' C:\Tools\ is kept, followed by conv.exe and the quoted path. With no
                        ' backslash the whole line is substituted.
                        endPos = InStrRev(appString, "\")
                        appName = Left(appString, endPos)
                        errLine = 16
                        retVal = Right(appString, Len(appString) - endPos)

                        retVal = SubstitutePathArgument(retVal, pathName)
                        WriteToLog("ExecuteProgram", "Executing " & appName & retVal)

                        TmpCmd = appName & retVal

                    End If
                End If

                If Not TmpCmd = String.Empty Then
                    WriteToLog("ExecuteProgram", "Executing " & TmpCmd)
                    errLine = 18
                    Shell(TmpCmd, AppWinStyle.Hide, False)

                End If

            End If

        Else
            WriteToLog("Execute", "File not found: " & pathName)
        End If

        Return True

ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & errLine & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.ExecuteProgram")

    End Function


    ' //////////////////////////////////////////////
    ' //////////////////////////////////////////////
    Private Function UpdateEmailBody(ByVal olMailItem As Object, ByVal withText As String) As Boolean

        ' Adds a paragraph linking to a saved file into the item's HTML body, at the top or bottom
        ' per LinkLocation, and saves the item. An empty HTML body instead adds the paragraph to
        ' m_HTMLBody for SaveAttachments to write later. Returns True on success; errors show a
        ' message and return False.
        Dim errLine As Integer
        Dim html As String
        Dim loc As Integer
        Dim linkLocation As String
        Dim savingEmail As Boolean

        On Error GoTo ErrorHandler

        UpdateEmailBody = False

        errLine = 2

        ' Check if it is HTML, RTF or Plain Text and set to check where we need to insert the file location
        Dim editor As New CEditorFormat
        ' CEditorFormat reports the body kind. HTML is edited as is, while RTF and any other kind
        ' are switched to HTML first; after that, all three branches insert the link the same way.
        Dim format As String = editor.GetEditorFormat(olMailItem)
        editor = Nothing
        WriteToLog("UpdateEmailBody", "Format: " & format)

        ' Get link location setting LinkLocation (Bottom or Top)
        linkLocation = GetSetting(CYSUtil.YSUtil_GetAppTitle, m_section, m_prefLinkLocation, "Bottom")
        savingEmail = False

        ' An unsaved item is saved first. If that fails, the item is fetched again by EntryID from
        ' its session and saved; the fresh object replaces only the local reference, because the
        ' parameter is by value.
        If olMailItem.Saved = False Then
            errLine = 3
            On Error Resume Next
            Err.Clear()
            olMailItem.Save()
            If Err.Number <> 0 Then
                Err.Clear()
                Dim MailItemId As String = olMailItem.EntryId
                Dim itemOutlookSession As Outlook.NameSpace = olMailItem.Session
                olMailItem = itemOutlookSession.GetItemFromID(MailItemId, Type.Missing)
                If olMailItem IsNot Nothing Then
                    olMailItem.Save()
                    If Err.Number <> 0 Then
                        CYSUtil.YSUtil_MsgBox("Error occurred.  Could not save the email: " & Err.Description, 0, "")
                    End If
                End If
            End If
            On Error GoTo ErrorHandler
        End If

        If format = "HTML" Then
            html = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"
            errLine = 18
            If olMailItem.HTMLBody = "" Then
                m_HTMLBody = m_HTMLBody & html
            Else
                If linkLocation = "Bottom" Then
                    ' Every case-insensitive occurrence of the closing Body tag gets the link
                    ' before it; with no closing tag the link is appended to the end.
                    loc = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "</Body>", html & "</Body>", , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = olMailItem.HTMLBody & html
                    End If
                Else
                    ' Only an opening tag written exactly as <Body>, ignoring case, matches; a tag
                    ' with attributes does not, and then the link goes before the whole HTML.
                    loc = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)
                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "<Body>", "<Body>" & html, , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = html & olMailItem.HTMLBody
                    End If
                End If
            End If

        ElseIf format = "RTF" Then
            olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML

            html = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"
            errLine = 18
            If olMailItem.HTMLBody = "" Then
                m_HTMLBody = m_HTMLBody & html
            Else
                If linkLocation = "Bottom" Then
                    loc = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "</Body>", html & "</Body>", , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = olMailItem.HTMLBody & html
                    End If
                Else
                    loc = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)
                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "<Body>", "<Body>" & html, , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = html & olMailItem.HTMLBody
                    End If
                End If
            End If

        Else
            olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML

            html = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"
            errLine = 18
            If olMailItem.HTMLBody = "" Then
                m_HTMLBody = m_HTMLBody & html
            Else
                If linkLocation = "Bottom" Then
                    loc = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "</Body>", html & "</Body>", , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = olMailItem.HTMLBody & html
                    End If
                Else
                    loc = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)
                    If loc Then
                        olMailItem.HTMLBody = Replace(olMailItem.HTMLBody, "<Body>", "<Body>" & html, , , CompareMethod.Text)
                    Else
                        olMailItem.HTMLBody = html & olMailItem.HTMLBody
                    End If
                End If
            End If
        End If

        errLine = 30
        ' The item is saved after each inserted link.
        If Not savingEmail Then
            ' Force save while email is still an object
            olMailItem.Save()
        End If

        WriteToLog("UpdateEmailBody", "*** Body updated: " & html)

        olMailItem = Nothing

        UpdateEmailBody = True

        Exit Function


ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred at line " & errLine & ".  Reason: " & Err.Description, 0, "AttachmentSave.UpdateEmailBody")

    End Function


    ''' <summary>
    ''' Returns the current user name from My.User, falling back to the USERNAME environment
    ''' variable when that is empty.
    ''' </summary>
    Public Function GetLoginName() As String
        GetLoginName = My.User.Name

        If GetLoginName = "" Then GetLoginName = Environ("USERNAME")
    End Function


    ''' <summary>
    ''' Splits the exclusion list at semicolons and tests the file name against every entry with
    ''' YSUtil_Compare, where a positive result counts as a match. The loop does not stop early, and
    ''' any match makes the result True. On error a message is shown and the value reached so far is
    ''' returned.
    ''' </summary>
    Private Function IsAMatch(ByRef fileName As String, ByRef exclusionList As String) As Boolean
        Dim compareResult As Integer
        Dim i As Integer
        Dim tempStrings() As String

        On Error GoTo ErrorHandler

        IsAMatch = False

        tempStrings = Split(exclusionList, ";")
        For i = 0 To UBound(tempStrings)
            compareResult = CYSUtil.YSUtil_Compare(fileName, tempStrings(i))
            If compareResult > 0 Then
                ' Exclusion pattern matched
                IsAMatch = True
            End If
        Next i

        Exit Function

ErrorHandler:

        CYSUtil.YSUtil_MsgBox("Error occurred detecting exclusions: " & exclusionList & "; Reason: " & Err.Description, 0, "AttachmentSave.IsAMatch")

    End Function

    ''' <summary>
    ''' Writes one line through a new CLog per call, tagged with m_section and the calling routine's
    ''' name.
    ''' </summary>
    Public Sub WriteToLog(ByRef moduleName As String, ByRef message As String)
        Dim activeLog As CLog = New CLog
        activeLog.SaveMessage(m_section, moduleName, message, False)
        activeLog = Nothing
    End Sub


End Module
End Namespace
