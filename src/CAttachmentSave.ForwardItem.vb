' Runs a link-to-attachment rewrite on an Outlook item, either in place on the item currently open
' for editing or on a new forward made from one of ten stored items. The caller picks the source
' with an index: 0 means the active inspector (or the explorer's inline reply), while 1 to 10
' choose a slot, and a type name of MailItem, PostItem, MeetingItem or ReportItem picks which of
' that slot's stored items is used. For the slots, each new forward is rewritten by
' ReplaceLinksWithAttachments, saved so Outlook assigns it an EntryID, and then handed to
' DisplayFromDrafts by that ID. The class fields m_olMailItem1 through m_olReportItem10 must
' already hold items before a slot is requested, and the Interop import supplies the Outlook types
' used throughout.
Imports ElnetoShared
Imports ElnetoInterfaceEngine
Imports HookLibrary
Imports ElnetoTimers
Imports Microsoft.Office.Interop
Imports System.Data.Common
Imports System.Diagnostics.CodeAnalysis

Partial Public Class CAttachmentSave : Implements IModuleAPI

#Region " ForwardItem "
    ''' <summary>
    ''' Returns False for index 0, for any index outside 1 to 10, and for a type name that matches
    ''' none of the four cases; otherwise it returns whatever DisplayFromDrafts reports for the new
    ''' forward. Both parameters are ByRef but neither is assigned here, so callers see them
    ''' unchanged. Example: index 4 with "MeetingItem" forwards m_olMeetingItem4, while index 11
    ''' does nothing and returns False.
    ''' </summary>
    Private Function ForwardItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean
        ' Starts as False and is set only in the slot branches, so the in-place path for index 0
        ' always reports False even when its rewrite and save succeed.
        Dim retVal As Boolean
        Dim selItem As Object
        Dim selTypeName As String
        Dim aMailItem As Outlook.MailItem
        Dim aPostItem As Outlook.PostItem
        Dim aMeetingItem As Outlook.MeetingItem
        Dim aReportItem As Outlook.ReportItem
        ' Holds the EntryID read after Save; it is the only thing passed on to DisplayFromDrafts,
        ' which never receives the item object itself.
        Dim newEntryId As String
        ' Index 0 works on the item the user is editing now rather than a stored one, and ignores
        ' theTypeName because the type is read from the item itself.
        If theIndex = 0 Then
            'handle filter
            'is there an open inspector?
            Dim thisInspector As Outlook.Inspector
            ' An open inspector window takes priority over a reply being composed inline in the
            ' reading pane.
            thisInspector = m_engine.olApp.ActiveInspector
            If thisInspector Is Nothing Then
                'check for reading
                Dim explorer As Outlook.Explorer
                explorer = m_engine.olApp.ActiveExplorer
                ' With no inspector, the active explorer's inline response is used; it is held as
                ' Object, so GetInspector below is resolved by late binding at run time.
                selItem = explorer.ActiveInlineResponse
                ' Opening the inline reply in its own inspector leaves both routes with a single
                ' thisInspector from which CurrentItem is read.
                thisInspector = selItem.GetInspector
                thisInspector.Activate()
            End If
            ' Processes pending window messages, giving the newly activated inspector a chance to
            ' finish opening before CurrentItem is read.
            System.Windows.Forms.Application.DoEvents()
            selItem = thisInspector.CurrentItem
            ' Both the VB TypeName and the shared helper's name are logged so any difference
            ' between them shows up in the log.
            selTypeName = TypeName(selItem)
            WriteToLog("ForwardItem", "Explorer Typename(selItem): " & selTypeName)
            WriteToLog("ForwardItem", "Explorer MyTypename(selItem): " & ElnetoShared.CYSUtil.OutlookTypeName(selItem))
            ' Dispatch uses the helper's name rather than TypeName, so adding a branch means
            ' matching the helper's output strings exactly.
            selTypeName = ElnetoShared.CYSUtil.OutlookTypeName(selItem)
            ' Each recognised type is assigned from Object to its Interop type, rewritten and
            ' saved back in place; no forward is created and no draft is displayed, and an item of
            ' any other type is left untouched.
            If selTypeName = "MailItem" Then
                aMailItem = selItem
                Dim body As String = aMailItem.Body
                ' The rewrite runs before Save so the stored item carries the replaced links.
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                ' Clearing the typed variable drops this method's reference to the COM item once
                ' it has been saved.
                aMailItem = Nothing
            ElseIf selTypeName = "PostItem" Then
                aPostItem = selItem
                Dim body As String = aPostItem.Body
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                aPostItem = Nothing
            ElseIf selTypeName = "MeetingItem" Then
                aMeetingItem = selItem
                Dim body As String = aMeetingItem.Body
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                aMeetingItem = Nothing
            ElseIf selTypeName = "ReportItem" Then
                aReportItem = selItem
                Dim body As String = aReportItem.Body
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                aReportItem = Nothing
            End If
            ' Releases the reference to the inspector's item; the inspector window is not closed
            ' here.
            selItem = Nothing
        ElseIf theIndex = 1 Then
            'my item 1
            If theTypeName = "MailItem" Then
                ' Slot 1: Forward creates a new item from the stored one, and only that new item
                ' is passed to the rewrite, so m_olMailItem1 is not handed to
                ' ReplaceLinksWithAttachments.
                aMailItem = m_olMailItem1.Forward
                ReplaceLinksWithAttachments(aMailItem)
                ' Saving must come before reading EntryID, since an Outlook item that has never
                ' been saved has no EntryID yet.
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                ' The reference is dropped before DisplayFromDrafts runs, so this method holds no
                ' handle to the saved forward while that call works with it by ID.
                aMailItem = Nothing
                ' The result of DisplayFromDrafts becomes the method's return value for this slot
                ' and type.
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                ' The PostItem, MeetingItem and ReportItem branches repeat the same five steps
                ' against their own slot-1 field; only the Interop type differs.
                aPostItem = m_olPostItem1.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem1.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem1.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 2 Then
            'my item 2
            If theTypeName = "MailItem" Then
                ' Slot 2 reads the fields ending in 2 and otherwise matches slot 1 step for step;
                ' if the field for the chosen type is Nothing, the Forward call throws instead of
                ' falling through to False.
                aMailItem = m_olMailItem2.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem2.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem2.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem2.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 3 Then
            'my item 3
            If theTypeName = "MailItem" Then
                ' Slot 3 uses the fields ending in 3; theTypeName must equal one of the four
                ' literal names, so a name such as "Mail" matches no branch and leaves retVal
                ' False.
                aMailItem = m_olMailItem3.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem3.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem3.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem3.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 4 Then
            'my item 4
            If theTypeName = "MailItem" Then
                ' Slot 4 follows the same sequence; only one type branch can match, so each call
                ' forwards and displays at most one item.
                aMailItem = m_olMailItem4.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem4.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem4.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem4.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 5 Then
            'my item 5
            If theTypeName = "MailItem" Then
                ' Slot 5 draws on m_olMailItem5 and its sibling fields; a new forward is created
                ' and saved on every call, so requesting the same slot twice leaves two separate
                ' saved forwards.
                aMailItem = m_olMailItem5.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem5.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem5.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem5.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 6 Then
            'my item 6
            If theTypeName = "MailItem" Then
                ' Slot 6 repeats the forward, rewrite, save, EntryID and DisplayFromDrafts order,
                ' which must stay in that sequence for the ID to exist.
                aMailItem = m_olMailItem6.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem6.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem6.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem6.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 7 Then
            'my item 7
            If theTypeName = "MailItem" Then
                ' Slot 7 uses the fields ending in 7 with the same per-type branching as the
                ' earlier slots.
                aMailItem = m_olMailItem7.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem7.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem7.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem7.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 8 Then
            'my item 8
            If theTypeName = "MailItem" Then
                ' Slot 8 mirrors slot 7 against its own four fields.
                aMailItem = m_olMailItem8.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem8.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem8.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem8.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 9 Then
            'my item 9
            If theTypeName = "MailItem" Then
                ' Slot 9 mirrors the earlier slots; as elsewhere, the stored item in the field is
                ' only read through Forward.
                aMailItem = m_olMailItem9.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem9.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem9.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem9.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        ElseIf theIndex = 10 Then
            'my item 10
            If theTypeName = "MailItem" Then
                ' Slot 10 is the highest index handled; larger values and negative ones match no
                ' branch and the method returns False.
                aMailItem = m_olMailItem10.Forward
                ReplaceLinksWithAttachments(aMailItem)
                aMailItem.Save()
                newEntryId = aMailItem.EntryID
                aMailItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "PostItem" Then
                aPostItem = m_olPostItem10.Forward
                ReplaceLinksWithAttachments(aPostItem)
                aPostItem.Save()
                newEntryId = aPostItem.EntryID
                aPostItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "MeetingItem" Then
                aMeetingItem = m_olMeetingItem10.Forward
                ReplaceLinksWithAttachments(aMeetingItem)
                aMeetingItem.Save()
                newEntryId = aMeetingItem.EntryID
                aMeetingItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            ElseIf theTypeName = "ReportItem" Then
                aReportItem = m_olReportItem10.Forward
                ReplaceLinksWithAttachments(aReportItem)
                aReportItem.Save()
                newEntryId = aReportItem.EntryID
                aReportItem = Nothing
                retVal = DisplayFromDrafts(newEntryId)
            End If
        End If
        ' Still holds the default False unless a slot branch ran DisplayFromDrafts.
        Return retVal
    End Function
#End Region ' ForwardItem

End Class
