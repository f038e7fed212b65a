' Module of an Outlook add-in that plugs into a host engine through IModuleAPI, giving it an
' identity (key, registry name, display name, user, version) and a startup and shutdown pair.
' YSStartup loads the language strings, keeps the engine reference and writes the add-in id to the
' registry. YSShutdown releases the MAPI helper, the lists, the explorer and the item references,
' the language strings, the application and the shared RDO session. The many WithEvents fields
' hold the Outlook objects whose events this class receives, and the shutdown path clears them.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ElnetoShared

Imports Microsoft.Office.Interop

Imports ElnetoInterfaceEngine

Imports Redemption

<ProgId("CAttachmentSave_NET.CAttachmentSave")>
Partial Public Class CAttachmentSave
    Implements IModuleAPI


    ''' <summary>
    ''' Fixed id of this module. Key returns it as the string "5", and YSStartup writes that value
    ''' to the registry.
    ''' </summary>
    Const m_addInId As Integer = 5

    'Global variables to save list of attachment delete/remove.
    Private m_automaticMode As Integer
    ''' <summary>
    ''' These Integer option fields hold per-user settings. None of them is assigned in the code
    ''' shown.
    ''' </summary>
    Private m_sendDeleteAttachments As Integer
    Private m_sendRemoveAttachments As Integer
    Private m_errorPrompt As Integer
    Private m_saveAllAttachments As Integer
    Private m_addURL As Integer
    Private m_removeAttachment As Integer
    Private m_readWrite As Integer
    Private m_savePath As String
    Private m_imitateOutlookFolders As Integer
    Private m_includeMailboxName As Integer
    Private m_postProcessing As Integer
    Private m_automaticRename As Integer

    Private Const m_explorerAttachmentSaveButtonId As Integer = 1
    Private Const m_inspectorAttachmentSaveButtonId As Integer = 2

    Private m_engine As IEngineAPI

    'application object.
    Private m_olApp As Outlook.Application

    ''' <summary>
    ''' Entry and store ids of special folders, kept as strings so the folders can be found again
    ''' without holding folder objects.
    ''' </summary>
    Private m_deletedItemsFolderEntryId As String
    Private m_deletedItemsFolderStoreId As String
    Private m_sentItemsFolderEntryId As String
    Private m_sentItemsFolderStoreId As String

    Private m_inspectorCount As Integer

    Private m_outboxFolderEntryId As String
    Private m_draftsFolderEntryId As String

    Private WithEvents m_olExplorer As Outlook.Explorer

    'mail item for explorer window.
    Private WithEvents m_olExplorerMailItem As Outlook.MailItem

    'post item for explorer window.
    Private WithEvents m_olExplorerPostItem As Outlook.PostItem

    'meeting item for explorer window.
    Private WithEvents m_olExplorerMeetingItem As Outlook.MeetingItem

    'report item for explorer window.
    Private WithEvents m_olExplorerReportItem As Outlook.ReportItem

    'Collection to store all attachment name that user already saved.

    Private m_userSavedList As Collection(Of String)
    ''' <summary>
    ''' Together with m_userSavedList this is set to Nothing in YSShutdown, so any code that runs
    ''' after shutdown must not assume either collection exists.
    ''' </summary>
    Private m_pendingList As Collection(Of String)
    Private m_yesToAllWanted As Boolean
    Private m_noToAllWanted As Boolean
    Private m_resetNeeded As Boolean
    Private m_resetCount As Integer

    ''' <summary>
    ''' Ten slots per item type (mail, post, meeting, report), each declared WithEvents so the class
    ''' receives events from up to ten open items of that type.
    ''' </summary>
    Private WithEvents m_olMailItem1 As Outlook.MailItem
    Private WithEvents m_olMailItem2 As Outlook.MailItem
    Private WithEvents m_olMailItem3 As Outlook.MailItem
    Private WithEvents m_olMailItem4 As Outlook.MailItem
    Private WithEvents m_olMailItem5 As Outlook.MailItem
    Private WithEvents m_olMailItem6 As Outlook.MailItem
    Private WithEvents m_olMailItem7 As Outlook.MailItem
    Private WithEvents m_olMailItem8 As Outlook.MailItem
    Private WithEvents m_olMailItem9 As Outlook.MailItem
    Private WithEvents m_olMailItem10 As Outlook.MailItem

    Private WithEvents m_olPostItem1 As Outlook.PostItem
    Private WithEvents m_olPostItem2 As Outlook.PostItem
    Private WithEvents m_olPostItem3 As Outlook.PostItem
    Private WithEvents m_olPostItem4 As Outlook.PostItem
    Private WithEvents m_olPostItem5 As Outlook.PostItem
    Private WithEvents m_olPostItem6 As Outlook.PostItem
    Private WithEvents m_olPostItem7 As Outlook.PostItem
    Private WithEvents m_olPostItem8 As Outlook.PostItem
    Private WithEvents m_olPostItem9 As Outlook.PostItem
    Private WithEvents m_olPostItem10 As Outlook.PostItem

    Private WithEvents m_olMeetingItem1 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem2 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem3 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem4 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem5 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem6 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem7 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem8 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem9 As Outlook.MeetingItem
    Private WithEvents m_olMeetingItem10 As Outlook.MeetingItem

    Private WithEvents m_olReportItem1 As Outlook.ReportItem
    Private WithEvents m_olReportItem2 As Outlook.ReportItem
    Private WithEvents m_olReportItem3 As Outlook.ReportItem
    Private WithEvents m_olReportItem4 As Outlook.ReportItem
    Private WithEvents m_olReportItem5 As Outlook.ReportItem
    Private WithEvents m_olReportItem6 As Outlook.ReportItem
    Private WithEvents m_olReportItem7 As Outlook.ReportItem
    Private WithEvents m_olReportItem8 As Outlook.ReportItem
    Private WithEvents m_olReportItem9 As Outlook.ReportItem
    Private WithEvents m_olReportItem10 As Outlook.ReportItem

    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' Constant limit of 10, with m_demoCount as the running counter next to it.
    ''' </summary>
    Private Const m_demoLimit As Integer = 10
    Private m_demoCount As Integer
    Private m_machineName As String
    Private m_inSelectionSection As Integer

    ''' <summary>
    ''' Timer whose events this class receives. The two string fields below it carry a click type
    ''' and action alongside it.
    ''' </summary>
    Private WithEvents m_ExplorerButtonClickTimer As ElnetoTimers.COutlookTimer
    Private m_ProcessClickType As String
    Private m_ProcessClickAction As String

    ''' <summary>
    ''' Releases the engine and then runs the full YSShutdown teardown. Because YSShutdown clears
    ''' m_engine again, calling it twice does no harm to that field.
    ''' </summary>
    Private Sub Class_Terminate()
        m_engine = Nothing

        YSShutdown()
    End Sub

    Private ReadOnly Property Key As String Implements IModuleAPI.Key
        Get
            ' The Integer constant is converted to String here, so the engine receives "5".
            Key = m_addInId
        End Get
    End Property

    Private ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            RegistryName = "AttachmentSave"
        End Get
    End Property

    Private ReadOnly Property FriendlyName As String Implements IModuleAPI.FriendlyName
        Get
            FriendlyName = m_explorerToolTip
        End Get
    End Property

    Private ReadOnly Property User As String Implements IModuleAPI.User
        Get
            User = CYSUtil.YSUtil_GetUserNameFromVolumeLicenses
        End Get
    End Property

    Private ReadOnly Property Version As String Implements IModuleAPI.Version
        Get
            Version = My.Application.Info.Version.ToString
        End Get
    End Property

    Private Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup

        ' Any failure below jumps to the handler, which shows the error and clears it. Both paths
        ' return 0, so the caller cannot tell success from failure by the return value.
        On Error GoTo ErrorHandler

        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "AttachmentSave")
        ' Only the first engine passed in is kept. Later calls to YSStartup leave the stored
        ' reference unchanged.
        If (m_engine Is Nothing) Then
            m_engine = Engine
        End If
        ' Stores the add-in id through SaveSetting, under the application title, section
        ' "AttachmentSave" and key "AddInId".
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSave", "AddInId", Key)

        Return 0


ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AttachmentSave.Startup")
        Err.Clear()

    End Function

    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown

        Dim mapiUtils As Redemption.MAPIUtils

        On Error GoTo ErrorHandler

        WriteToLog("Shutdown", "AttachmentSave is stopping")

        ' Late-bound creation by ProgID. If that class is not registered, the error jumps to the
        ' handler, and every release step after this one is skipped.
        mapiUtils = CreateObject("SSOutlook.SSMAPIUtils")
        mapiUtils.Cleanup()
        mapiUtils = Nothing

        m_pendingList = Nothing
        m_userSavedList = Nothing
        m_olExplorer = Nothing

        ' Runs after m_olExplorer is cleared and before m_olApp is cleared, so unmapping the item
        ' references does not depend on the explorer but happens while the application reference
        ' is still held.
        ExplorerUnMapUnderlyingItems()
        UnMapUnderlyingItems()

        m_langStrings = Nothing

        m_olApp = Nothing
        m_engine = Nothing

        ' This session field is shared through AttachmentSaveShared, so clearing it here affects
        ' every other user of AttachmentSaveRoutines.
        AttachmentSaveShared.AttachmentSaveRoutines.m_rdoSession = Nothing

        Exit Function


ErrorHandler:
        ' After an error the function exits, so the fields not yet released in the order above
        ' keep their references. The return value is 0 on this path too.
        CYSUtil.YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.YSShutdown")
        Exit Function

    End Function

End Class
