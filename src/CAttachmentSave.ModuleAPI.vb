' Handles the add-in engine's module callbacks for a component that saves Outlook attachments. The
' engine must call YSExplorerOpen first: it caches the Outlook application and the default
' folders' entry IDs, subscribes to item-add events, and adds the explorer button and hotkey.
' YSItemEvent and the other callbacks rely on that cached state, and YSItemEvent does nothing
' while m_olApp is still unset. Each added item is routed by its folder to a handler, and progress
' is reported as "AttachmentSave; Status:..." strings sent to the "EngineQueue" module. Settings
' are read with GetSetting under the application title and the "AttachmentSave" section.
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports HookLibrary
Imports AttachmentSave.AttachmentSaveShared.AttachmentSaveRoutines
Imports ElnetoInterfaceEngine
Imports ElnetoShared.CYSUtil
Imports ElnetoShared

Partial Public Class CAttachmentSave
    Implements IModuleAPI


    ''' <summary>
    ''' Acts on two commands, "RefreshHotkey" and "RefreshButton", and ignores any other message.
    ''' The result is set to an empty string first, so it is still empty after an error has been
    ''' shown in the message box.
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo Error_Handler

        YSSendMessage = ""

        If theMessage = "RefreshHotkey" Then
            Dim oldHotkeyString As String
            oldHotkeyString = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "OldHotkeyKeystroke", CStr(Keys.F3))
            Dim oldhotkey As KeyStroke = CYSUtil.YSUtil_ConvertToHotkey(oldHotkeyString)
            ' The hotkey stored under OldHotkeyKeystroke is removed before the current one is
            ' read, so changing the keystroke does not leave the previous one registered. F3 is
            ' the default when no keystroke is stored.
            m_engine.YSRemoveHotkey(Me, oldhotkey)

            Dim hotkeyEnabled As Integer
            ' GetSetting returns a string that is converted to Integer here, so a non-numeric
            ' setting raises an error and goes to the handler. Any nonzero value counts as
            ' enabled.
            hotkeyEnabled = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "HotkeyEnabled", "0")
            If hotkeyEnabled Then
                Dim newHotkeyString As String
                newHotkeyString = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "HotkeyKeystroke", CStr(Keys.F3))
                Dim newHotkey As KeyStroke = CYSUtil.YSUtil_ConvertToHotkey(newHotkeyString)
                m_engine.YSAddHotkey(Me, newHotkey)
            End If
        ElseIf theMessage = "RefreshButton" Then
            ' The button is always removed before EnableButton is read, so setting EnableButton to
            ' "0" leaves no button in place.
            m_engine.YSRemoveButtonExplorer(Me, m_explorerToolTip)
            Dim showButtonExplorer As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "EnableButton", "1")
            If showButtonExplorer Then
                Dim olExplorer As Explorer
                ' The button goes on the currently active explorer, not on the explorer cached in
                ' m_olExplorer.
                olExplorer = CType(m_engine.olApp, Application).ActiveExplorer()
                m_engine.YSAddButtonExplorer(Me, m_explorerAttachmentSaveButtonId, 160, m_explorerToolTip, True, olExplorer, "AttachmentSave", "")
                olExplorer = Nothing
            End If
        End If

        Exit Function

Error_Handler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.SendMessage")
        Exit Function
    End Function

    ''' <summary>
    ''' Does nothing if the engine reference has not been set. The order of steps matters:
    ''' EnsureSettings runs before any setting is read, and the Deleted Items, Outbox and Drafts IDs
    ''' and the reset flags are set before CheckFolders runs.
    ''' </summary>
    Private Function YSExplorerOpen(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        If m_engine Is Nothing = False Then
            Call SetLangStrings(m_langStrings)
            m_olApp = m_engine.olApp

            EnsureSettings()

            Dim olNms As [NameSpace] = m_olApp.GetNamespace("MAPI")
            Dim showButtonExplorer As Integer
            Dim olFolder As MAPIFolder

            ' Subscribes to FolderItemAdd for several folders in one call. If the engine reports
            ' too few subscriptions left, FolderCount is set to "0", so CheckFolders and
            ' SaveAttsWhenSentItemsFolderChanges then see no configured folders, and a localized
            ' message is shown.
            Dim listener As Integer = m_engine.YSSubscribeToMultipleItemEvents(Me, EventSelectorType.OlEventSelectorFolderItemAdd, CYSUtil.YSUtil_GetAppTitle(), "AttachmentSave")
            If listener = YSMAPI_FUNCTION_ERROR.YSMAPI_NOTENOUGHSUBSCRIPTIONLEFT Then
                Call SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSave", "FolderCount", "0")
                MsgBox(YSUtil_GetHelpForControl(m_langStrings, 297), 0, YSUtil_GetHelpForControl(m_langStrings, 298))
            End If

            ' Deleted Items gets its own subscription, and its IDs are cached so YSItemEvent can
            ' send its additions to HandleDeletedItemsFolderAdd.
            olFolder = olNms.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            m_deletedItemsFolderEntryId = olFolder.EntryID
            m_deletedItemsFolderStoreId = olFolder.StoreID
            m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.OlEventSelectorFolderItemAdd, olFolder.EntryID, olFolder.StoreID)
            olFolder = Nothing

            ' Outbox and Drafts only have their entry IDs cached and get no event subscription
            ' here.
            olFolder = olNms.GetDefaultFolder(OlDefaultFolders.olFolderOutbox)
            m_outboxFolderEntryId = olFolder.EntryID
            olFolder = Nothing

            olFolder = olNms.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
            m_draftsFolderEntryId = olFolder.EntryID
            olFolder = Nothing

            m_resetNeeded = True
            m_yesToAllWanted = False
            m_resetCount = 0
            m_noToAllWanted = False

            Call CheckFolders()

            ' Sent Items is subscribed after CheckFolders. Its entry ID is the value YSItemEvent
            ' compares with folderEntryId.
            olFolder = olNms.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)
            m_sentItemsFolderEntryId = olFolder.EntryID
            m_sentItemsFolderStoreId = olFolder.StoreID
            m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.OlEventSelectorFolderItemAdd, m_sentItemsFolderEntryId, m_sentItemsFolderStoreId)
            olFolder = Nothing

            ' EnableButton defaults to "1", so the button is shown unless the setting is
            ' explicitly zero. The hotkey below defaults to off.
            showButtonExplorer = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "EnableButton", "1")
            If showButtonExplorer <> vbFalse Then
                m_engine.YSAddButtonExplorer(Me, GarsatraButtonTypes.btShow, 258, m_explorerToolTip, False, explorer, "", "")
            End If

            Dim showHotkey As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "HotkeyEnabled", "0")
            If showHotkey <> vbFalse Then
                Dim newHotkeyString As String
                newHotkeyString = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "HotkeyKeystroke", CStr(Keys.F3))
                Dim newHotkey As KeyStroke = CYSUtil.YSUtil_ConvertToHotkey(newHotkeyString)
                m_engine.YSAddHotkey(Me, newHotkey)
            End If

            m_olExplorer = Nothing
            m_olExplorer = explorer

            ' Both lists are recreated each time an explorer opens, which discards any entries
            ' collected earlier.
            m_userSavedList = New Collection(Of String)
            m_pendingList = New Collection(Of String)

            olNms = Nothing

        End If
    End Function

    ''' <summary>
    ''' Reads each configured folder by index from 0 to FolderCount minus 1, using "Not Found" as
    ''' the marker for a missing value. CheckAndFixFolder is called only when the name, entry ID and
    ''' full path are all present. When it reports a change, the corrected entry ID and store ID are
    ''' written back under the same index. An error at any index ends the scan for the remaining
    ''' indices.
    ''' </summary>
    Private Sub CheckFolders()
        On Error GoTo Error_Handler

        Dim i As Integer
        Dim folderCount As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderCount", "0")
        Dim folderName As String
        Dim folderEntryId As String
        Dim folderStoreId As String
        Dim folderPath As String
        Dim savedFolder As CFolder
        Dim changed As Boolean

        ' For example, when FolderCount is 3, indices 0, 1 and 2 are checked. When it is 0, the
        ' loop body never runs.
        For i = 0 To folderCount - 1
            folderName = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderName" & CStr(i), "Not Found")
            If folderName <> "Not Found" Then
                folderEntryId = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderEntryId" & CStr(i), "Not Found")
                folderStoreId = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderStoreId" & CStr(i), "Not Found")
                folderPath = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderFullPath" & CStr(i), "Not Found")
                If folderEntryId <> "Not Found" Then
                    savedFolder = New CFolder()
                    savedFolder.Name = folderName
                    savedFolder.EntryId = folderEntryId
                    savedFolder.StoreId = folderStoreId

                    If folderPath <> "Not Found" Then
                        changed = False
                        Call CheckAndFixFolder(savedFolder, changed, folderPath, m_engine.olApp)
                        If changed Then
                            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderEntryId" & CStr(i), savedFolder.EntryId)
                            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderStoreId" & CStr(i), savedFolder.StoreId)
                        End If
                    End If

                    savedFolder = Nothing

                End If
            End If
        Next

        Exit Sub

Error_Handler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.CheckFolders")
        Exit Sub
    End Sub


    ''' <summary>
    ''' Only writes a log entry. Returns the default 0.
    ''' </summary>
    Private Function YSExplorerClose(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerClose
        WriteToLog("YSExplorerClose", "YSExplorerClose occurred")
    End Function

    Private Function YSExplorerActivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

    End Function

    Private Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

    End Function
    ''' <summary>
    ''' Not bound to the interface. IModuleAPI_YSInspectorDeactivate below is the implementation the
    ''' engine calls.
    ''' </summary>
    Private Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer

    End Function
    ''' <summary>
    ''' Maps the inspector's item, then clears the reset state in the same way YSExplorerOpen does,
    ''' except that m_noToAllWanted is left unchanged.
    ''' </summary>
    Private Function YSInspectorOpen(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        On Error GoTo Error_Handler

        MapUnderlyingItem(inspector)

        m_resetNeeded = True
        m_yesToAllWanted = False
        m_resetCount = 0

        Exit Function

Error_Handler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AttachmentSave.YSInspectorOpen")
        Exit Function
    End Function

    Private Function YSInspectorClose(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorClose

    End Function
    Private Function YSInspectorActivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function
    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

    End Function

    ''' <summary>
    ''' Reacts only to this module's button id, but returns 1 for any button id when no error
    ''' occurs. Busy is sent before the save and Ready after it. The error handler also sends Ready,
    ''' so an exception does not leave the status at Busy; in that case the result is 0.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        On Error GoTo Error_Handler
        If buttonId = m_explorerAttachmentSaveButtonId Then
            m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Busy")
            Call AttachmentSaveClick()
            m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")
        End If

        YSButtonAction = 1
        Exit Function

Error_Handler:
        m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.YSButtonAction")
        Exit Function

    End Function

    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction

    End Function

    ''' <summary>
    ''' Runs the same save as the button, but without the Busy and Ready status messages. The result
    ''' is always 0.
    ''' </summary>
    Private Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
        AttachmentSaveClick()
    End Function

    ''' <summary>
    ''' Events for sent items only set lineNo. Events for added items are turned into a status ID,
    ''' routed by folder, and reported to the queue as Done or Error. lineNo records how far
    ''' processing got, so the error message can show the step that failed.
    ''' </summary>
    Private Function YSItemEvent(ByRef eventSelector As EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        On Error GoTo Error_Handler

        Dim lineNo As Integer
        Dim itemType As String
        Dim tmpId As Guid
        Dim contextMessage As String
        Dim errMessage As String

        ' Events that arrive before YSExplorerOpen has set m_olApp are ignored.
        If m_olApp Is Nothing = True Then
            Exit Function
        End If


        If eventSelector = EventSelectorType.OlEventSelectorFolderItemSend Then
            lineNo = 2

        ElseIf eventSelector = EventSelectorType.OlEventSelectorFolderItemAdd Then
            itemType = CYSUtil.OutlookTypeName(item)
            If itemType = "MailItem" Then
                ' tmpId is a GUID derived from an MD5 hash of the module name, folder ID, subject,
                ' received time and entry ID, so the same mail item added to the same folder
                ' always gets the same ID. The item is late-bound, so an item without these
                ' members raises an error that goes to the handler.
                tmpId = YSUtil_GetMD5FromStringConvertToGUID("AttachmentSave" + folderEntryId + item.subject + item.ReceivedTime.ToString() + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Processing; " + tmpId.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Busy")
            Else
                ' Items that are not mail leave the received time out of the hash. They report
                ' Ready instead of Busy.
                tmpId = YSUtil_GetMD5FromStringConvertToGUID("AttachmentSave" + folderEntryId + item.subject + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Processing; " + tmpId.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")
            End If

            ' Storage items are logged and reported as an error with their ID, and processing
            ' stops before any handler runs.
            If itemType = "StorageItem" Then
                contextMessage = "YSItemEvent"
                errMessage = "Not Support type: " + itemType
                WriteToLog(contextMessage, errMessage)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Processing; " + tmpId.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Error; " + tmpId.ToString + "; Not Support type: " + itemType)
                m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")
                Exit Function
            End If

            'sent items handling
            If folderEntryId = m_sentItemsFolderEntryId Then
                lineNo = 4
                Call HandleSentItemsFolderAdd(item)
                If SaveAttsWhenSentItemsFolderChanges() Then
                    lineNo = 6
                    Call HandleUserItemsFolderAdd(item, folderEntryId, folderStoreId)
                End If
            ElseIf folderEntryId = m_deletedItemsFolderEntryId Then
                lineNo = 8
                Call HandleDeletedItemsFolderAdd(item)
            Else
                lineNo = 10
                Call HandleUserItemsFolderAdd(item, folderEntryId, folderStoreId)
            End If
            ' Forces a full garbage collection after every handled item, before Done is reported.
            System.GC.Collect()
            m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Done; " + tmpId.ToString + "; Complete")
            m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")

        End If

        Exit Function

Error_Handler:
        m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Error; " + tmpId.ToString + "; Error " + Err.Description)
        m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSave; Status:Ready")
        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNo & ".  Reason: " & Err.Description, vbOKOnly, "AttachmentSave.YSItemEvent")
        Exit Function
    End Function

    ''' <summary>
    ''' Returns True when any configured FolderEntryIdN matches the cached Sent Items entry ID, and
    ''' False otherwise. The loop does not stop at the first match. Unlike CheckFolders, FolderCount
    ''' defaults to "1" here. For example, with FolderCount 2 and FolderEntryId1 equal to the Sent
    ''' Items ID, index 1 sets the result to True.
    ''' </summary>
    Private Function SaveAttsWhenSentItemsFolderChanges() As Boolean
        Dim cntr As Integer
        Dim folderCount As Object = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", "FolderCount", "1"))
        Dim folderEntryKey As String
        Dim folderEntryId As String
        For cntr = 0 To folderCount - 1
            folderEntryKey = "FolderEntryId" & CStr(cntr)
            folderEntryId = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSave", folderEntryKey, "1")
            If folderEntryId = m_sentItemsFolderEntryId Then
                SaveAttsWhenSentItemsFolderChanges = True
            End If
        Next
    End Function
End Class
