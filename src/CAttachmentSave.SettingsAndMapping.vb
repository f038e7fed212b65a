' Keeps the AttachmentSave registry settings and holds Outlook items in member fields so that
' their reply and forward events can be caught. EnsureSettings writes defaults on first run and
' rewrites per-user values when the stored version differs. LoadSettings then copies the settings
' into member fields. Selecting an item in the explorer stores it in one slot per item type, while
' MapUnderlyingItem stores inspector items in up to ten slots per type. A Forward, Reply or
' ReplyAll event on a stored explorer item records the item type and action in shared fields and
' starts a short timer, whose tick finds the active or inline response inspector and calls
' ProcessClick to run the matching handler.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports ElnetoShared.CYSUtil
Imports ElnetoInterfaceEngine

Partial Public Class CAttachmentSave
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Writes first-run defaults and applies per-user values. LoadSettings falls back to its own
    ''' defaults (mostly "0") for any key not written here, so the values it reads depend on whether
    ''' this method has run.
    ''' </summary>
    Private Sub EnsureSettings()
        Dim strSetting As String
        Dim objNameSpace As Outlook.NameSpace
        Dim objFolder As Outlook.MAPIFolder
        Dim strSavePath As String
        Dim strUserID As String

        ' User is read once here. An empty value skips the whole per-user mapping section below.
        strUserID = User
        ' This call comes before On Error GoTo, so a failure here goes to the caller rather than
        ' to ErrHandler.
        objNameSpace = m_olApp.GetNamespace("MAPI")

        On Error GoTo ErrHandler
        'PRIMARY: in 2000, we had to have an email account already defined - today, not so much,
        'so just make sure this gets set first
        strSetting = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SaveAllAttachments", "Not Found")

        ' The absence of SaveAllAttachments alone marks a first run. If only that value is
        ' removed, every default below, including the folder list, is written again over the
        ' existing values.
        If strSetting = "Not Found" Then  'if the registry key is not there, we will create one
            'add the default folder to the default list
            objFolder = objNameSpace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            ' Folder list entries carry a zero-based index suffix and FolderCount holds how many
            ' there are, so the inbox becomes entry 0 and the count becomes "1". EntryID together
            ' with StoreID identifies the folder across stores.
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "FolderName0", objFolder.Name)
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "FolderEntryId0", objFolder.EntryID)
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "FolderStoreId0", objFolder.StoreID)
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "FolderCount", "1")
            objFolder = Nothing

            'store default settings in registry
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SaveAllAttachments", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SubjectLineEnabled", "0")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SubjectLine", "")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AttachmentNameEnabled", "0")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AttachmentName", "")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "EmailFromEnabled", "0")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "EmailFrom", "")
            ' The save path is the returned user folder with "Saved Attachments\" appended, so the
            ' returned folder needs a trailing separator. For example, a folder of "C:\Users\x\"
            ' gives "C:\Users\x\Saved Attachments\".
            Dim blnForceFixedPath As Boolean = False

            strSavePath = YSUtil_GetUserDefaultFolder(blnForceFixedPath) & "Saved Attachments\"
            ' The directory is created before the path is stored, so the saved setting names a
            ' folder that exists.
            YSUtil_MakeFullPath(strSavePath)
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SavePath", strSavePath)
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "RemoveAttachment", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AddURL", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "RetainPaperclip", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PostProcess", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ImitateOutlookFolders", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "IncludeMailboxName", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AutomaticRename", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ErrorPrompt", "1")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "OptionalRenameWanted", "1")
            ' Both send-time options start off ("0"), while the other behaviour flags written
            ' above start on.
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SendDeleteAttachments", "0")
            SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SendRemoveAttachments", "0")
        End If

        'add new ability to map each user with company values - Sept 2013

        If strUserID <> "" Then
            'get whatever registry has for our version
            Dim strSettingVersion As String = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AttachmentSaveVersion", "")
            'Compare it to our current version
            Dim strFileVersion As String = Version
            ' Any difference between the two strings counts, not only an older stored value. A
            ' downgrade also rewrites the settings, and an empty stored value (first run or
            ' missing key) always does.
            WriteToLog("EnsureDefaultSettings", "Comparing " & strSettingVersion & " to version " & strFileVersion)
            'If no setting or setting is older version, then write our settings to the registry
            If (strSettingVersion = "") Or (strSettingVersion <> strFileVersion) Then
                'Our version is newer than setting that we find in registry - update settings and the reg version setting
                SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AttachmentSaveVersion", Version)
                ' The version is stored before the per-user writes. If one of those writes fails,
                ' ErrHandler reports it, and the next run does not retry because the versions then
                ' match.
                WriteToLog("EnsureDefaultSettings", "Set to reinitialize newer version")

                Select Case strUserID
                    ' Only one exact user value has mapped settings: a fixed UserName, an empty
                    ' SavePath and PostProcess "1". Because the SavePath key then exists,
                    ' LoadSettings reads the empty string as it is instead of using its Documents
                    ' fallback.
                    Case "Northwind Traders"
                        'titles first
                        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "UserName", "Northwind Traders")
                        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SavePath", "")
                        SaveSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PostProcess", "1")
                    ' Any other user value leaves the settings untouched, although the version key
                    ' has already been updated.
                    Case Else
                        'do nothing
                End Select
            End If
        End If

        'cleanup
        objNameSpace = Nothing
        Exit Sub

ErrHandler:
        ' Writes made before the error stay in the registry. The message box is the only sign of
        ' the failure, since nothing is returned to the caller.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description(), , "AttachmentSave.EnsureSettings")
        Exit Sub
    End Sub

    ''' <summary>
    ''' A new CLog is created for every message under the "AttachmentSave" section, so no log object
    ''' is held between calls.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim objLog As ElnetoShared.CLog
        objLog = New ElnetoShared.CLog
        With objLog
            .SaveMessage("AttachmentSave", functionName, msg, False)
        End With
        objLog = Nothing
    End Sub

    ''' <summary>
    ''' Copies the registry values into member fields. Under On Error Resume Next, a value that
    ''' fails to read or convert is skipped and that field keeps its previous value. AutomaticMode
    ''' and ReadWrite are not written by EnsureSettings, so they come from these defaults unless
    ''' they are set elsewhere.
    ''' </summary>
    Private Sub LoadSettings()
        On Error Resume Next

        m_automaticMode = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AutomaticMode", "0")
        m_sendDeleteAttachments = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SendDeleteAttachments", "0")
        m_sendRemoveAttachments = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SendRemoveAttachments", "0")
        m_errorPrompt = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ErrorPrompt", "0")
        m_saveAllAttachments = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SaveAllAttachments", "0")
        m_addURL = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AddURL", "0")
        m_removeAttachment = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "RemoveAttachment", "0")
        m_readWrite = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ReadWrite", "0")

        ' The Documents fallback is used only when the SavePath key is missing. Either value then
        ' passes through YSUtil_ExpandEnvironmentStrings before it is kept in m_savePath.
        Dim strSavePath As String = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "SavePath", My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\")
        m_savePath = YSUtil_ExpandEnvironmentStrings(strSavePath)

        m_imitateOutlookFolders = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "ImitateOutlookFolders", "0")
        m_includeMailboxName = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "IncludeMailboxName", "0")
        m_postProcessing = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "PostProcess", "0")
        ' AutomaticRename is the only value here whose default is "1".
        m_automaticRename = GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AutomaticRename", "1")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs the reattach handler for the action recorded by an item event and returns that
    ''' handler's result. It returns False when in the Outbox, when AutomaticReattachWanted is 0,
    ''' when the action matches none of the three cases, or on error.
    ''' </summary>
    Private Function ProcessClick(ByRef theTypeName As String, ByRef theIndex As Integer, ByRef theAction As String) As Boolean
        Const ThisProcedure As String = "ProcessClick"

        On Error GoTo ErrHandler

        WriteToLog(ThisProcedure, theTypeName & " " & theIndex & " action: " & theAction)

        Dim val As Integer
        Dim bRes As Boolean
        bRes = False
        'check to see if we are in the outbox
        Dim objExp As Outlook.Explorer
        Dim objFolder As Outlook.MAPIFolder
        objExp = m_olApp.ActiveExplorer
        objFolder = objExp.CurrentFolder
        ' The current folder's EntryID is compared with the stored Outbox EntryID, so items viewed
        ' in the Outbox are never processed.
        If objFolder.EntryID = m_outboxFolderEntryId Then
            WriteToLog("Processclick", "In Outbox, skipping processing")
        Else
            'we must do this BEFORE the read only property is taken away on any of these items
            val = CInt(GetSetting(YSUtil_GetAppTitle(), "AttachmentSave", "AutomaticReattachWanted", "1"))
            ' AutomaticReattachWanted defaults to "1" when it is absent. A non-numeric stored
            ' value makes CInt throw, which ends in ErrHandler with False.
            If val <> 0 Then
                ' The action strings must match what the event handlers write, for example
                ' "ReplyToAll" and not "ReplyAll".
                Select Case theAction
                    Case "Forward"
                        bRes = ForwardItem(theIndex, theTypeName)
                    Case "Reply"
                        bRes = ReplyItem(theIndex, theTypeName)
                    Case "ReplyToAll"
                        bRes = ReplyAllItem(theIndex, theTypeName)
                End Select
            End If
        End If
        'cleanup
        objFolder = Nothing
        objExp = Nothing
        Return bRes
' This label is reached only on error, because Return exits earlier. bRes then holds whatever was
' set before the failure, normally False.
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description(), MsgBoxResult.Ok, "AttachmentSave." & ThisProcedure)
        Return bRes
    End Function

    Private Sub m_olExplorer_SelectionChange() Handles m_olExplorer.SelectionChange
        'Called when the active explorer's selection changes
        On Error Resume Next

        Dim theSelection As Outlook.Selection
        ' Reading Selection runs under Resume Next and the error is then cleared. A failed read
        ' leaves theSelection as Nothing, and the handler does nothing; later errors go to
        ' ErrHandler.
        theSelection = m_olExplorer.Selection 'new in interopservice
        Err.Clear()
        On Error GoTo ErrHandler

        WriteToLog("olExplorer.SelectionChange", "Selection changed")
        'don't process if no selection
        If Not theSelection Is Nothing Then
            If theSelection.Count > 0 Then
                WriteToLog("olExplorer.SelectionChange", "Selection count: " & theSelection.Count)
                ' Only non-empty selections are passed on.
                ExplorerMapUnderlyingItem(theSelection)
            End If
        End If
        'cleanup
        theSelection = Nothing
        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , "AttachmentSave.SelectionChange(1)")
    End Sub

    ''' <summary>
    ''' Caches My.Computer.Name in m_machineName on the first call. If reading the name fails,
    ''' "Machine" is returned and nothing is cached, so the next call tries again.
    ''' </summary>
    Public Function GetMachineName() As String
        On Error GoTo ErrHandler

        If m_machineName = "" Then
            m_machineName = My.Computer.Name
        End If
        Return m_machineName
ErrHandler:
        Return "Machine"
    End Function

    ''' <summary>
    ''' Keeps the selected item in the explorer slot for its type so that the item's Forward, Reply
    ''' and ReplyAll events reach the handlers below. Selecting a new mail item replaces the stored
    ''' mail item, while a stored post item stays until another post item is selected. Returns True
    ''' on success, including when in the Outbox, and False after an error.
    ''' </summary>
    Private Function ExplorerMapUnderlyingItem(ByRef olSelection As Outlook.Selection) As Boolean
        Const ThisProcedure As String = "ExplorerMapUnderlyingItem"

        On Error GoTo ErrHandler
        Dim intLine As Integer = 2

        Dim strItemType As String
        Dim objItem As Object

        ExplorerMapUnderlyingItem = False
        WriteToLog(ThisProcedure, "Entering")
        'item #611
        'we need to grab the event here,
        'then store the item here regardless of what happens next
        Dim objExp As Outlook.Explorer
        Dim objFolder As Outlook.MAPIFolder
        objExp = m_olApp.ActiveExplorer
        objFolder = objExp.CurrentFolder

        If objFolder.EntryID = m_outboxFolderEntryId Then
            'we are in the outbox - exit
        Else
            If olSelection.Count > 0 Then
                WriteToLog(ThisProcedure, "Selection Count: " & olSelection.Count)
                ' Item(1) is the first selected item. With three items selected, only the first is
                ' tracked.
                objItem = olSelection.Item(1)
                strItemType = OutlookTypeName(objItem)
                WriteToLog(ThisProcedure, "Item TypeName: " & TypeName(objItem))
                WriteToLog(ThisProcedure, "Outlook TypeName: " & OutlookTypeName(objItem))
                Select Case strItemType
                    Case "MailItem"
                        ' Setting a WithEvents field to Nothing removes its handlers from the old
                        ' item. The forced collection then lets finalizers of unreferenced
                        ' wrappers run before the new item is held and hooked up.
                        m_olExplorerMailItem = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_olExplorerMailItem = objItem
                    Case "PostItem"
                        m_olExplorerPostItem = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_olExplorerPostItem = objItem
                    Case "MeetingItem"
                        m_olExplorerMeetingItem = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_olExplorerMeetingItem = objItem
                    Case "ReportItem"
                        m_olExplorerReportItem = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_olExplorerReportItem = objItem
                End Select
                objItem = Nothing
            End If
        End If

        'cleanup
        objFolder = Nothing
        objExp = Nothing
        ExplorerMapUnderlyingItem = True
        WriteToLog(ThisProcedure, "Leaving")
        Exit Function
ErrHandler:
        'We get an error, which may or may not be (it is) a MAPI error
        'This seems to happen when an exchange cached setup is active (synchronizing)
        'when a shared folder is first selected (during synchronization)
        'If we are in a state other than idle (on the reference machine)
        'we'll pop up an error, otherwise we'll just ignore it
        If GetMachineName() <> "REFHOST01" Then
            'we're not in an Aura environment (yet?), so pop up the message
            YSUtil_MsgBox("Error occurred at line " & intLine & ".  Reason: " & Err.Description() & ".  Check to see if Exchange Cached Mode and Shared Mailboxes are being used at the same time.", , "AttachmentSave.ExplorerMapUnderlyingItem")
        End If
        ' The message is shown on every machine except one named machine. In both cases the error
        ' is cleared and the function returns the False set at entry.
        Err.Clear()
        objItem = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Drops all four explorer slots, which also removes their event handlers. Nothing is assigned
    ''' to the result, so it is False.
    ''' </summary>
    Private Function ExplorerUnMapUnderlyingItems() As Boolean
        m_olExplorerMailItem = Nothing
        m_olExplorerPostItem = Nothing
        m_olExplorerMeetingItem = Nothing
        m_olExplorerReportItem = Nothing
    End Function

    ''' <summary>
    ''' Creates the timer on the first call only and reuses it afterwards, setting the interval to
    ''' 100 and starting it on each call. Returns False after showing a message if setup fails.
    ''' </summary>
    Public Function StartTimer() As Boolean
        'start the explorer button timer
        On Error GoTo ErrHandler

        If m_ExplorerButtonClickTimer Is Nothing Then
            m_ExplorerButtonClickTimer = New ElnetoTimers.COutlookTimer
            m_ExplorerButtonClickTimer.CallerSection = "AttachmentSave"
            m_ExplorerButtonClickTimer.CallerFriendlyName = m_explorerToolTip
        End If

        m_ExplorerButtonClickTimer.Interval = 100
        m_ExplorerButtonClickTimer.StartTimer()
        Return True

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description(), , "AttachmentSave.StartTimer")
        Return False
    End Function

    ''' <summary>
    ''' Stopping the timer first means that one StartTimer call leads to at most one ProcessClick
    ''' call per tick.
    ''' </summary>
    Private Sub m_ExplorerButtonClickTimer_TimerTick() Handles m_ExplorerButtonClickTimer.TimerTick
        'stop the timer immediately
        m_ExplorerButtonClickTimer.StopTimer()

        'if we did not have the inspector, try again
        Dim res As Boolean
        Dim i As Outlook.Inspector, ea As Outlook.Explorer, objExInline As Object

        ' This method uses m_engine.olApp, while the other methods use m_olApp.
        With m_engine.olApp
            i = .ActiveInspector
            ' With no open inspector, the response is taken to be an inline response in the active
            ' explorer, and its inspector is fetched and activated. With neither there is nothing
            ' to process; else ProcessClick is called with index 0.
            If i Is Nothing Then
                ea = m_engine.olApp.ActiveExplorer
                objExInline = ea.ActiveInlineResponse
                If objExInline Is Nothing Then Exit Sub
                i = objExInline.GetInspector
                i.Activate()

            End If
            'by the time we get here, we better have something in i
            res = Me.ProcessClick(m_ProcessClickType, 0, m_ProcessClickAction)
        End With
    End Sub


    'REPLY EVENTS FOR EACH 'MAPPED' ITEM TYPE
    Private Sub m_olExplorerMailItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.Forward
        ' Each handler only records the item type and action and starts the timer. The real work
        ' happens on the tick, after Outlook has finished raising the event, and Cancel = False
        ' lets the forward go ahead.
        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "Forward"
        StartTimer() 'this will allow us to get control
        Cancel = False
    End Sub
    Private Sub m_olExplorerMailItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.Reply
        ' Same pattern for a mail reply.
        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
    End Sub
    Private Sub m_olExplorerMailItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.ReplyAll
        ' The action is recorded as "ReplyToAll" because ProcessClick matches that exact string.
        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False
    End Sub


    ''' <summary>
    ''' Post item events follow the same pattern, with the type recorded as "PostItem".
    ''' </summary>
    Private Sub m_olExplorerPostItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.Forward
        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "Forward"
        StartTimer() 'this will allow us to get control
        Cancel = False
    End Sub
    Private Sub m_olExplorerPostItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.Reply
        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
    End Sub
    Private Sub m_olExplorerPostItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.ReplyAll

        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False
    End Sub


    ''' <summary>
    ''' Meeting item events follow the same pattern, with the type recorded as "MeetingItem".
    ''' </summary>
    Private Sub m_olExplorerMeetingItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.Forward
        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "Forward"
        StartTimer() 'this will allow us to get control
        Cancel = False
    End Sub
    Private Sub m_olExplorerMeetingItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.Reply
        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
    End Sub
    Private Sub m_olExplorerMeetingItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.ReplyAll
        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False
    End Sub


    ''' <summary>
    ''' Report item events follow the same pattern, with the type recorded as "ReportItem".
    ''' </summary>
    Private Sub m_olExplorerReportItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.Forward
        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "Forward"
        StartTimer() 'this will allow us to get control
        Cancel = False
    End Sub
    Private Sub m_olExplorerReportItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.Reply
        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
    End Sub
    Private Sub m_olExplorerReportItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.ReplyAll
        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False
    End Sub

    ''' <summary>
    ''' Passes the inspector to the ten-slot mapper for the type of its current item. Other types
    ''' fall through to Exit Function and return False, and so does an error after the message is
    ''' shown.
    ''' </summary>
    Private Function MapUnderlyingItem(ByRef olInsp As Outlook.Inspector) As Boolean
        Const ThisProcedure As String = "MapUnderlyingItem"
        Dim strShouldBe As String
        Dim blnRetVal As Boolean

        Dim objItem As Object

        On Error GoTo ErrHandler

        blnRetVal = False
        strShouldBe = OutlookTypeName(olInsp.CurrentItem)
        objItem = olInsp.CurrentItem

        If strShouldBe = "MailItem" Then
            Return MapMailItem(olInsp)
        ElseIf strShouldBe = "PostItem" Then
            Return MapPostItem(olInsp)
        ElseIf strShouldBe = "MeetingItem" Then
            Return MapMeetingItem(olInsp)
        ElseIf strShouldBe = "ReportItem" Then
            Return MapReportItem(olInsp)
        End If

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description(), , "AttachmentSave.MapUnderylingItem")
        Exit Function
    End Function

    ''' <summary>
    ''' Clears all forty inspector slots, ten for each of the four types. Resume Next lets the
    ''' remaining slots clear if one assignment fails.
    ''' </summary>
    Private Function UnMapUnderlyingItems() As Boolean
        On Error Resume Next
        m_olMailItem1 = Nothing
        m_olMailItem2 = Nothing
        m_olMailItem3 = Nothing
        m_olMailItem4 = Nothing
        m_olMailItem5 = Nothing
        m_olMailItem6 = Nothing
        m_olMailItem7 = Nothing
        m_olMailItem8 = Nothing
        m_olMailItem9 = Nothing
        m_olMailItem10 = Nothing

        m_olPostItem1 = Nothing
        m_olPostItem2 = Nothing
        m_olPostItem3 = Nothing
        m_olPostItem4 = Nothing
        m_olPostItem5 = Nothing
        m_olPostItem6 = Nothing
        m_olPostItem7 = Nothing
        m_olPostItem8 = Nothing
        m_olPostItem9 = Nothing
        m_olPostItem10 = Nothing

        m_olMeetingItem1 = Nothing
        m_olMeetingItem2 = Nothing
        m_olMeetingItem3 = Nothing
        m_olMeetingItem4 = Nothing
        m_olMeetingItem5 = Nothing
        m_olMeetingItem6 = Nothing
        m_olMeetingItem7 = Nothing
        m_olMeetingItem8 = Nothing
        m_olMeetingItem9 = Nothing
        m_olMeetingItem10 = Nothing

        m_olReportItem1 = Nothing
        m_olReportItem2 = Nothing
        m_olReportItem3 = Nothing
        m_olReportItem4 = Nothing
        m_olReportItem5 = Nothing
        m_olReportItem6 = Nothing
        m_olReportItem7 = Nothing
        m_olReportItem8 = Nothing
        m_olReportItem9 = Nothing
        m_olReportItem10 = Nothing

    End Function

    ''' <summary>
    ''' Stores the inspector's item in the lowest-numbered empty slot, so with slots 1 and 2 held
    ''' the item goes to slot 3. When all ten slots are held, nothing is stored and True is still
    ''' returned. An error shows a message and returns False.
    ''' </summary>
    Private Function MapMailItem(ByRef olInsp As Outlook.Inspector) As Boolean
        ' Identify and map to the first available
        ' This allows us to attach to ten at one time!
        On Error GoTo ErrHandler

        MapMailItem = False
        If m_olMailItem1 Is Nothing Then
            m_olMailItem1 = olInsp.CurrentItem
        Else
            If m_olMailItem2 Is Nothing Then
                m_olMailItem2 = olInsp.CurrentItem
            Else
                If m_olMailItem3 Is Nothing Then
                    m_olMailItem3 = olInsp.CurrentItem
                Else
                    If m_olMailItem4 Is Nothing Then
                        m_olMailItem4 = olInsp.CurrentItem
                    Else
                        If m_olMailItem5 Is Nothing Then
                            m_olMailItem5 = olInsp.CurrentItem
                        Else
                            If m_olMailItem6 Is Nothing Then
                                m_olMailItem6 = olInsp.CurrentItem
                            Else
                                If m_olMailItem7 Is Nothing Then
                                    m_olMailItem7 = olInsp.CurrentItem
                                Else
                                    If m_olMailItem8 Is Nothing Then
                                        m_olMailItem8 = olInsp.CurrentItem
                                    Else
                                        If m_olMailItem9 Is Nothing Then
                                            m_olMailItem9 = olInsp.CurrentItem
                                        Else
                                            If m_olMailItem10 Is Nothing Then
                                                m_olMailItem10 = olInsp.CurrentItem
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return True
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description(), , "AttachmentSave.MapMailItem")
        Exit Function
    End Function
End Class
