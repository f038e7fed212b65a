' Handles Outlook events for ten meeting-item slots and ten report-item slots, plus two helpers
' that find a Drafts folder item by EntryID so it can be displayed or deleted. Each Close handler
' passes its field to CloseItem and turns the returned code into two decisions: whether the field
' keeps its item, and whether Outlook may close. Report-item Forward, Reply and ReplyAll go to
' ProcessClick with the kind "ReportItem", the slot number and an action name, and its result
' becomes Cancel. Write adds the item to the user-saved list by EntryID, or to the pending list by
' field name when it has no EntryID yet. Send calls PurgePendingList and then drops the field.
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Interop
Imports System.Security.Cryptography
Imports HookLibrary
Imports ElnetoShared
Imports ElnetoTimers

Partial Public Class CAttachmentSave
    Implements IModuleAPI

#Region " Global Data "

#End Region

#Region " Outlook Item Declarations "

    ''' <summary>
    ''' Handles Close for meeting slot 1, and CloseItem's result code decides the outcome. With 0
    ''' the field is cleared and the close goes ahead. With 1 the field keeps the item and the close
    ''' is refused. With any other value, for example 2, the field is cleared but the close is still
    ''' refused, because only 0 reaches the False branch.
    ''' </summary>
    Private Sub m_olMeetingItem1_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Close
        ' Cancel starts as True, so the window stays open unless the final check sees result 0.
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        ' The typed field is copied into an Object local, so the one CloseItem routine can serve
        ' every meeting and report slot in this file.
        olItem = m_olMeetingItem1
        result = CloseItem(olItem)
        ' The field is read back from olItem rather than left as it was, so it holds whatever
        ' olItem holds after the call. The assignment throws if that is neither Nothing nor a MeetingItem.
        m_olMeetingItem1 = olItem
        ' Only code 1 keeps the reference. Every other code, including unexpected ones, releases
        ' this handler's hold on the item before the collection below.
        If result <> 1 Then
            m_olMeetingItem1 = Nothing
        End If
        ' A forced collection runs right after the field may have been cleared, so a wrapper
        ' around the released Outlook item can be reclaimed now rather than at some later
        ' collection.
        System.GC.Collect()
        ' The argument is a timeout in milliseconds that limits how long the handler blocks. The
        ' returned status is not checked.
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            ' Cancel already holds True from the start of the handler. Setting it here keeps every
            ' non-zero code on the refusing path.
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Same protocol as slot 1, bound to m_olMeetingItem2. A change to how result codes are handled
    ''' must be copied to all twenty Close handlers in this file.
    ''' </summary>
    Private Sub m_olMeetingItem2_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem2
        result = CloseItem(olItem)
        ' As in slot 1, the field takes back whatever olItem holds after CloseItem returns, before
        ' the result code is checked.
        m_olMeetingItem2 = olItem
        If result <> 1 Then
            m_olMeetingItem2 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 3. Trace for result 1: the field is reassigned from olItem and not
    ''' cleared, and Cancel stays True, so the same item stays tracked and open.
    ''' </summary>
    Private Sub m_olMeetingItem3_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem3
        result = CloseItem(olItem)
        m_olMeetingItem3 = olItem
        If result <> 1 Then
            m_olMeetingItem3 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 4. It uses the same codes: 0 means release and close, 1 means keep
    ''' and stay open, and anything else means release but stay open.
    ''' </summary>
    Private Sub m_olMeetingItem4_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem4
        result = CloseItem(olItem)
        m_olMeetingItem4 = olItem
        If result <> 1 Then
            m_olMeetingItem4 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 5. The GC calls run on every path, including when the field was kept,
    ''' so each close pays for a full collection.
    ''' </summary>
    Private Sub m_olMeetingItem5_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem5
        result = CloseItem(olItem)
        m_olMeetingItem5 = olItem
        If result <> 1 Then
            m_olMeetingItem5 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 6. It follows the same order: copy out, call CloseItem, read back,
    ''' clear unless the code is 1, collect, then set Cancel.
    ''' </summary>
    Private Sub m_olMeetingItem6_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem6
        result = CloseItem(olItem)
        m_olMeetingItem6 = olItem
        If result <> 1 Then
            m_olMeetingItem6 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 7. Cancel is assigned on both branches at the end, so its final value
    ''' depends only on whether result equals 0.
    ''' </summary>
    Private Sub m_olMeetingItem7_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem7
        result = CloseItem(olItem)
        m_olMeetingItem7 = olItem
        If result <> 1 Then
            m_olMeetingItem7 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 8. If CloseItem raises an error, there is no handler here, and Cancel
    ''' has already been set to True.
    ''' </summary>
    Private Sub m_olMeetingItem8_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem8
        result = CloseItem(olItem)
        m_olMeetingItem8 = olItem
        If result <> 1 Then
            m_olMeetingItem8 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 9. It has the same result-code handling as the other meeting slots.
    ''' </summary>
    Private Sub m_olMeetingItem9_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem9
        result = CloseItem(olItem)
        m_olMeetingItem9 = olItem
        If result <> 1 Then
            m_olMeetingItem9 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for meeting slot 10, the last meeting slot. Slot numbers in this file run from 1 to 10
    ''' for both item kinds.
    ''' </summary>
    Private Sub m_olMeetingItem10_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olMeetingItem10
        result = CloseItem(olItem)
        m_olMeetingItem10 = olItem
        If result <> 1 Then
            m_olMeetingItem10 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The slot number passed to ProcessClick must match this field's suffix so that the same
    ''' report slot is resolved. Its return is used directly as Cancel: True stops the forward and
    ''' False lets Outlook continue. The Forward argument is not read.
    ''' </summary>
    Private Sub m_olReportItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.Forward
        Cancel = ProcessClick("ReportItem", 1, "Forward")
    End Sub
    ''' <summary>
    ''' Forward for report slot 2. The arguments are the kind text, the number 2, and the action
    ''' "Forward".
    ''' </summary>
    Private Sub m_olReportItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.Forward
        Cancel = ProcessClick("ReportItem", 2, "Forward")
    End Sub
    Private Sub m_olReportItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.Forward
        Cancel = ProcessClick("ReportItem", 3, "Forward")
    End Sub
    Private Sub m_olReportItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.Forward
        Cancel = ProcessClick("ReportItem", 4, "Forward")
    End Sub
    ''' <summary>
    ''' Forward for report slot 5. When adding a slot, copy the pattern and change both the field in
    ''' Handles and the number argument.
    ''' </summary>
    Private Sub m_olReportItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.Forward
        Cancel = ProcessClick("ReportItem", 5, "Forward")
    End Sub
    Private Sub m_olReportItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.Forward
        Cancel = ProcessClick("ReportItem", 6, "Forward")
    End Sub
    Private Sub m_olReportItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.Forward
        Cancel = ProcessClick("ReportItem", 7, "Forward")
    End Sub
    Private Sub m_olReportItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.Forward
        Cancel = ProcessClick("ReportItem", 8, "Forward")
    End Sub
    Private Sub m_olReportItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.Forward
        Cancel = ProcessClick("ReportItem", 9, "Forward")
    End Sub
    ''' <summary>
    ''' Forward for report slot 10, the highest number passed to ProcessClick for report items.
    ''' </summary>
    Private Sub m_olReportItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.Forward
        Cancel = ProcessClick("ReportItem", 10, "Forward")
    End Sub


    ''' <summary>
    ''' Reply routes through the same ProcessClick as Forward, with the action name "Reply". The
    ''' Response item Outlook passes in is not used.
    ''' </summary>
    Private Sub m_olReportItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.Reply
        Cancel = ProcessClick("ReportItem", 1, "Reply")
    End Sub
    Private Sub m_olReportItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.Reply
        Cancel = ProcessClick("ReportItem", 2, "Reply")
    End Sub
    Private Sub m_olReportItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.Reply
        Cancel = ProcessClick("ReportItem", 3, "Reply")
    End Sub
    ''' <summary>
    ''' Reply for report slot 4. Whether the reply goes ahead depends only on what ProcessClick
    ''' returns.
    ''' </summary>
    Private Sub m_olReportItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.Reply
        Cancel = ProcessClick("ReportItem", 4, "Reply")
    End Sub
    Private Sub m_olReportItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.Reply
        Cancel = ProcessClick("ReportItem", 5, "Reply")
    End Sub
    Private Sub m_olReportItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.Reply
        Cancel = ProcessClick("ReportItem", 6, "Reply")
    End Sub
    ''' <summary>
    ''' Reply for report slot 7. It uses the same kind text and action string as the other Reply
    ''' handlers.
    ''' </summary>
    Private Sub m_olReportItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.Reply
        Cancel = ProcessClick("ReportItem", 7, "Reply")
    End Sub
    Private Sub m_olReportItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.Reply
        Cancel = ProcessClick("ReportItem", 8, "Reply")
    End Sub
    Private Sub m_olReportItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.Reply
        Cancel = ProcessClick("ReportItem", 9, "Reply")
    End Sub
    ''' <summary>
    ''' Reply for report slot 10.
    ''' </summary>
    Private Sub m_olReportItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.Reply
        Cancel = ProcessClick("ReportItem", 10, "Reply")
    End Sub


    ''' <summary>
    ''' The action string is "ReplyToAll", not the event name ReplyAll, so ProcessClick sees this
    ''' spelling for reply-all clicks.
    ''' </summary>
    Private Sub m_olReportItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.ReplyAll
        Cancel = ProcessClick("ReportItem", 1, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.ReplyAll
        Cancel = ProcessClick("ReportItem", 2, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.ReplyAll
        Cancel = ProcessClick("ReportItem", 3, "ReplyToAll")
    End Sub
    ''' <summary>
    ''' ReplyAll for report slot 4. It passes the same "ReplyToAll" spelling with number 4.
    ''' </summary>
    Private Sub m_olReportItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.ReplyAll
        Cancel = ProcessClick("ReportItem", 4, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.ReplyAll
        Cancel = ProcessClick("ReportItem", 5, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.ReplyAll
        Cancel = ProcessClick("ReportItem", 6, "ReplyToAll")
    End Sub
    ''' <summary>
    ''' ReplyAll for report slot 7.
    ''' </summary>
    Private Sub m_olReportItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.ReplyAll
        Cancel = ProcessClick("ReportItem", 7, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.ReplyAll
        Cancel = ProcessClick("ReportItem", 8, "ReplyToAll")
    End Sub
    Private Sub m_olReportItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.ReplyAll
        Cancel = ProcessClick("ReportItem", 9, "ReplyToAll")
    End Sub
    ''' <summary>
    ''' ReplyAll for report slot 10.
    ''' </summary>
    Private Sub m_olReportItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.ReplyAll
        Cancel = ProcessClick("ReportItem", 10, "ReplyToAll")
    End Sub

    ''' <summary>
    ''' Calls PurgePendingList first and then drops the field, so this handler stops tracking the
    ''' slot once the item is sent. Cancel is never assigned, so this handler does not block the
    ''' send.
    ''' </summary>
    Private Sub m_olReportItem1_Send(ByRef Cancel As Boolean) Handles m_olReportItem1.Send
        PurgePendingList()
        m_olReportItem1 = Nothing
    End Sub
    Private Sub m_olReportItem2_Send(ByRef Cancel As Boolean) Handles m_olReportItem2.Send
        PurgePendingList()
        m_olReportItem2 = Nothing
    End Sub
    Private Sub m_olReportItem3_Send(ByRef Cancel As Boolean) Handles m_olReportItem3.Send
        PurgePendingList()
        m_olReportItem3 = Nothing
    End Sub
    ''' <summary>
    ''' Send for report slot 4. The pending list is purged whichever slot sends, not only the slot
    ''' that added an entry.
    ''' </summary>
    Private Sub m_olReportItem4_Send(ByRef Cancel As Boolean) Handles m_olReportItem4.Send
        PurgePendingList()
        m_olReportItem4 = Nothing
    End Sub
    Private Sub m_olReportItem5_Send(ByRef Cancel As Boolean) Handles m_olReportItem5.Send
        PurgePendingList()
        m_olReportItem5 = Nothing
    End Sub
    Private Sub m_olReportItem6_Send(ByRef Cancel As Boolean) Handles m_olReportItem6.Send
        PurgePendingList()
        m_olReportItem6 = Nothing
    End Sub
    ''' <summary>
    ''' Send for report slot 7. It has the same order: purge the list first, then clear the field.
    ''' </summary>
    Private Sub m_olReportItem7_Send(ByRef Cancel As Boolean) Handles m_olReportItem7.Send
        PurgePendingList()
        m_olReportItem7 = Nothing
    End Sub
    Private Sub m_olReportItem8_Send(ByRef Cancel As Boolean) Handles m_olReportItem8.Send
        PurgePendingList()
        m_olReportItem8 = Nothing
    End Sub
    Private Sub m_olReportItem9_Send(ByRef Cancel As Boolean) Handles m_olReportItem9.Send
        PurgePendingList()
        m_olReportItem9 = Nothing
    End Sub
    ''' <summary>
    ''' Send for report slot 10.
    ''' </summary>
    Private Sub m_olReportItem10_Send(ByRef Cancel As Boolean) Handles m_olReportItem10.Send
        PurgePendingList()
        m_olReportItem10 = Nothing
    End Sub

    ''' <summary>
    ''' Records every write of report slot 1 in one of two lists, and leaves Cancel alone so the
    ''' save goes ahead. The EntryID is read again on each write, so one item can be added more than
    ''' once if it is saved repeatedly.
    ''' </summary>
    Private Sub m_olReportItem1_Write(ByRef Cancel As Boolean) Handles m_olReportItem1.Write
        Dim theEntryID As String
        ' Outlook gives an item its EntryID once it is stored. Until then the value is empty, and
        ' the branch below keys the item by its field name instead.
        If m_olReportItem1.EntryID <> "" Then
            theEntryID = m_olReportItem1.EntryID
            AddToUserSavedList(theEntryID)
        Else
            ' The field name serves as the placeholder key because it is unique per slot. For
            ' example, an unsaved item in slot 1 adds "m_olReportItem1" to the pending list, and a
            ' later Send calls PurgePendingList.
            theEntryID = "m_olReportItem1"
            AddToPendingList(theEntryID)
        End If
    End Sub
    ''' <summary>
    ''' Write for report slot 2. The placeholder key is "m_olReportItem2", which matches the field
    ''' name.
    ''' </summary>
    Private Sub m_olReportItem2_Write(ByRef Cancel As Boolean) Handles m_olReportItem2.Write
        Dim theEntryID As String
        If m_olReportItem2.EntryID <> "" Then
            theEntryID = m_olReportItem2.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem2"
            AddToPendingList(theEntryID)
        End If
    End Sub
    Private Sub m_olReportItem3_Write(ByRef Cancel As Boolean) Handles m_olReportItem3.Write
        Dim theEntryID As String
        If m_olReportItem3.EntryID <> "" Then
            theEntryID = m_olReportItem3.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem3"
            AddToPendingList(theEntryID)
        End If
    End Sub
    ''' <summary>
    ''' Write for report slot 4. Keep the literal key in step with the field name if the field is
    ''' renamed.
    ''' </summary>
    Private Sub m_olReportItem4_Write(ByRef Cancel As Boolean) Handles m_olReportItem4.Write
        Dim theEntryID As String
        If m_olReportItem4.EntryID <> "" Then
            theEntryID = m_olReportItem4.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem4"
            AddToPendingList(theEntryID)
        End If
    End Sub
    Private Sub m_olReportItem5_Write(ByRef Cancel As Boolean) Handles m_olReportItem5.Write
        Dim theEntryID As String
        If m_olReportItem5.EntryID <> "" Then
            theEntryID = m_olReportItem5.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem5"
            AddToPendingList(theEntryID)
        End If
    End Sub
    ''' <summary>
    ''' Write for report slot 6. It uses the same two-way split: a non-empty EntryID goes to the
    ''' user-saved list, an empty one to the pending list.
    ''' </summary>
    Private Sub m_olReportItem6_Write(ByRef Cancel As Boolean) Handles m_olReportItem6.Write
        Dim theEntryID As String
        If m_olReportItem6.EntryID <> "" Then
            theEntryID = m_olReportItem6.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem6"
            AddToPendingList(theEntryID)
        End If
    End Sub
    Private Sub m_olReportItem7_Write(ByRef Cancel As Boolean) Handles m_olReportItem7.Write
        Dim theEntryID As String
        If m_olReportItem7.EntryID <> "" Then
            theEntryID = m_olReportItem7.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem7"
            AddToPendingList(theEntryID)
        End If
    End Sub
    ''' <summary>
    ''' Write for report slot 8.
    ''' </summary>
    Private Sub m_olReportItem8_Write(ByRef Cancel As Boolean) Handles m_olReportItem8.Write
        Dim theEntryID As String
        If m_olReportItem8.EntryID <> "" Then
            theEntryID = m_olReportItem8.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem8"
            AddToPendingList(theEntryID)
        End If
    End Sub
    Private Sub m_olReportItem9_Write(ByRef Cancel As Boolean) Handles m_olReportItem9.Write
        Dim theEntryID As String
        If m_olReportItem9.EntryID <> "" Then
            theEntryID = m_olReportItem9.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem9"
            AddToPendingList(theEntryID)
        End If
    End Sub
    ''' <summary>
    ''' Write for report slot 10. Its placeholder is "m_olReportItem10".
    ''' </summary>
    Private Sub m_olReportItem10_Write(ByRef Cancel As Boolean) Handles m_olReportItem10.Write
        Dim theEntryID As String
        If m_olReportItem10.EntryID <> "" Then
            theEntryID = m_olReportItem10.EntryID
            AddToUserSavedList(theEntryID)
        Else
            theEntryID = "m_olReportItem10"
            AddToPendingList(theEntryID)
        End If
    End Sub

    ''' <summary>
    ''' Close for report slot 1. It uses the same result-code protocol as the meeting slots: 0 means
    ''' release and close, 1 means keep and stay open, and other values mean release but stay open.
    ''' </summary>
    Private Sub m_olReportItem1_Close(ByRef Cancel As Boolean) Handles m_olReportItem1.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem1
        result = CloseItem(olItem)
        ' The field is reassigned from olItem after the call. If olItem then holds something other
        ' than Nothing or a ReportItem, this assignment throws.
        m_olReportItem1 = olItem
        If result <> 1 Then
            m_olReportItem1 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 2.
    ''' </summary>
    Private Sub m_olReportItem2_Close(ByRef Cancel As Boolean) Handles m_olReportItem2.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem2
        result = CloseItem(olItem)
        m_olReportItem2 = olItem
        If result <> 1 Then
            m_olReportItem2 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 3. Trace for result 0: the field is cleared, a collection runs, and
    ''' Cancel becomes False.
    ''' </summary>
    Private Sub m_olReportItem3_Close(ByRef Cancel As Boolean) Handles m_olReportItem3.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem3
        result = CloseItem(olItem)
        m_olReportItem3 = olItem
        If result <> 1 Then
            m_olReportItem3 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 4.
    ''' </summary>
    Private Sub m_olReportItem4_Close(ByRef Cancel As Boolean) Handles m_olReportItem4.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem4
        result = CloseItem(olItem)
        m_olReportItem4 = olItem
        If result <> 1 Then
            m_olReportItem4 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 5. Result 1 keeps m_olReportItem5 live, so its Forward, Reply, Write
    ''' and Send handlers stay connected.
    ''' </summary>
    Private Sub m_olReportItem5_Close(ByRef Cancel As Boolean) Handles m_olReportItem5.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem5
        result = CloseItem(olItem)
        m_olReportItem5 = olItem
        If result <> 1 Then
            m_olReportItem5 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 6.
    ''' </summary>
    Private Sub m_olReportItem6_Close(ByRef Cancel As Boolean) Handles m_olReportItem6.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem6
        result = CloseItem(olItem)
        m_olReportItem6 = olItem
        If result <> 1 Then
            m_olReportItem6 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 7.
    ''' </summary>
    Private Sub m_olReportItem7_Close(ByRef Cancel As Boolean) Handles m_olReportItem7.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem7
        result = CloseItem(olItem)
        m_olReportItem7 = olItem
        If result <> 1 Then
            m_olReportItem7 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 8.
    ''' </summary>
    Private Sub m_olReportItem8_Close(ByRef Cancel As Boolean) Handles m_olReportItem8.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem8
        result = CloseItem(olItem)
        m_olReportItem8 = olItem
        If result <> 1 Then
            m_olReportItem8 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 9.
    ''' </summary>
    Private Sub m_olReportItem9_Close(ByRef Cancel As Boolean) Handles m_olReportItem9.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem9
        result = CloseItem(olItem)
        m_olReportItem9 = olItem
        If result <> 1 Then
            m_olReportItem9 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Close for report slot 10, the last of the twenty Close handlers.
    ''' </summary>
    Private Sub m_olReportItem10_Close(ByRef Cancel As Boolean) Handles m_olReportItem10.Close
        Cancel = True
        Dim olItem As Object
        Dim result As Int32
        olItem = m_olReportItem10
        result = CloseItem(olItem)
        m_olReportItem10 = olItem
        If result <> 1 Then
            m_olReportItem10 = Nothing
        End If
        System.GC.Collect()
        System.GC.WaitForFullGCComplete(150)
        If result = 0 Then
            'the item is saved, so it can be released
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Opens the first Drafts item whose EntryID equals theEntryId and returns True. It returns
    ''' False when nothing matches, including an empty Drafts folder, and after an error raised
    ''' before a match. theEntryId is ByRef but is never changed.
    ''' </summary>
    Private Function DisplayFromDrafts(ByRef theEntryId As String) As Boolean
        ' Any error jumps to the label at the end, which shows a message and releases the
        ' references.
        On Error GoTo abnormal_end
        Dim olApp As Outlook.Application
        Dim olNs As Outlook.NameSpace
        Dim oFolder As Outlook.MAPIFolder
        Dim oItems As Outlook.Items
        Dim aItem As Object
        Dim listCount As Integer
        Dim i As Integer
        ' The result starts as False, so every exit that does not reach a match reports failure.
        DisplayFromDrafts = False

        ' The Outlook application object comes from the engine this module is attached to.
        olApp = m_engine.olApp
        olNs = olApp.GetNamespace("MAPI")
        ' Only the default Drafts folder of the MAPI namespace is searched. Items in other folders
        ' are never found.
        oFolder = olNs.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts)
        oItems = oFolder.Items

        listCount = oItems.Count
        ' Outlook collections are 1-based, so the loop runs from Count down to 1. Scanning from
        ' the end means the match with the highest index wins when EntryIDs repeat.
        For i = listCount To 1 Step -1
            ' Each item is fetched through a late-bound Object, so EntryID, Display and Delete are
            ' resolved at run time.
            aItem = oFolder.Items.Item(i)
            ' The comparison is plain string equality with the stored EntryID.
            If aItem.EntryID = theEntryId Then
                ' Display opens the item in its own inspector window, and the search stops at the
                ' first match.
                aItem.Display()
                DisplayFromDrafts = True
                aItem = Nothing
                Exit For
            End If
            ' The local is cleared on each pass so it holds no item between iterations.
            aItem = Nothing
        Next
        ' References are cleared in reverse order of acquisition on the normal exit path.
        oItems = Nothing
        oFolder = Nothing
        olNs = Nothing
        olApp = Nothing
        Exit Function
abnormal_end:
        ' Err.Description is shown in a message box titled with the method name. The function then
        ' returns whatever value it held when the error occurred.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.DisplayFromDrafts")
        aItem = Nothing
        oItems = Nothing
        oFolder = Nothing
        olNs = Nothing
        olApp = Nothing

    End Function
    ''' <summary>
    ''' Works like DisplayFromDrafts but deletes the match instead of showing it. It returns True
    ''' only when an item with that EntryID was found and Delete was called, and False on an empty
    ''' folder, no match, or an error before a match.
    ''' </summary>
    Private Function DeleteFromDrafts(ByRef theEntryId As String) As Boolean
        On Error GoTo abnormal_end
        Dim olApp As Outlook.Application
        Dim olNs As Outlook.NameSpace
        Dim oFolder As Outlook.MAPIFolder
        Dim oItems As Outlook.Items
        Dim aItem As Object
        Dim listCount As Integer
        Dim i As Integer
        DeleteFromDrafts = False

        olApp = m_engine.olApp
        olNs = olApp.GetNamespace("MAPI")
        oFolder = olNs.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts)
        oItems = oFolder.Items

        listCount = oItems.Count
        ' Counting down keeps lower indices valid if an item is removed. The loop exits after the
        ' first deletion anyway, so at most one item is deleted per call.
        For i = listCount To 1 Step -1
            aItem = oFolder.Items.Item(i)
            If aItem.EntryID = theEntryId Then
                ' Delete goes through the late-bound item. If it raises an error, the result stays
                ' False and the error message is shown.
                aItem.Delete()
                DeleteFromDrafts = True
                aItem = Nothing
                Exit For
            End If
            aItem = Nothing
        Next
        oItems = Nothing
        oFolder = Nothing
        olNs = Nothing
        olApp = Nothing
        Exit Function
' This path does the same cleanup as the normal exit, after reporting the error.
abnormal_end:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.DeleteFromDrafts")
        aItem = Nothing
        oItems = Nothing
        oFolder = Nothing
        olNs = Nothing
        olApp = Nothing

    End Function


End Class
