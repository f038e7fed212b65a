' Keeps up to ten open Outlook items of each kind in numbered slot fields of CAttachmentSave and
' routes their events. The Map functions here put an inspector's current post, meeting or report
' item into the lowest-numbered empty slot of that kind, and a slot counts as free exactly when
' its field is Nothing. Each mail item slot has Forward, Reply and ReplyAll handlers. These pass
' the item kind, the slot number and an action name to ProcessClick, and its Boolean result
' becomes the event's Cancel flag. Each Send handler calls PurgePendingList and then empties its
' slot, so the next mapping can reuse that slot.
Imports ElnetoInterfaceEngine
Imports ElnetoShared

Imports Microsoft.Office.Interop

Partial Public Class CAttachmentSave
	Implements IModuleAPI

	'------------------------------------------------------------------------
	' MapPostItem
	'	Assign the specified PostItem to the next available CUIA slot
	'------------------------------------------------------------------------
	Private Function MapPostItem(ByRef olInsp As Outlook.Inspector) As Boolean
		' Any failure, including a CurrentItem that is not a PostItem and makes the assignment throw, jumps
		' to EH. EH shows a message box and returns False.
		On Error GoTo EH
		' fOK is never set to True here, so it only supplies the False that the EH block returns.
		Dim fOK As Boolean = False

		' Slots are probed from 1 upward and the first one that is Nothing takes the item. For
		' example, with slots 1 and 3 filled and slot 2 freed, the new item goes to slot 2. With
		' all ten filled, no branch runs, the item is not kept, and the function still returns
		' True.
		If m_olPostItem1 Is Nothing Then
			m_olPostItem1 = olInsp.CurrentItem
		ElseIf m_olPostItem2 Is Nothing Then
			m_olPostItem2 = olInsp.CurrentItem
		ElseIf m_olPostItem3 Is Nothing Then
			m_olPostItem3 = olInsp.CurrentItem
		ElseIf m_olPostItem4 Is Nothing Then
			m_olPostItem4 = olInsp.CurrentItem
		ElseIf m_olPostItem5 Is Nothing Then
			m_olPostItem5 = olInsp.CurrentItem
		ElseIf m_olPostItem6 Is Nothing Then
			m_olPostItem6 = olInsp.CurrentItem
		ElseIf m_olPostItem7 Is Nothing Then
			m_olPostItem7 = olInsp.CurrentItem
		ElseIf m_olPostItem8 Is Nothing Then
			m_olPostItem8 = olInsp.CurrentItem
		ElseIf m_olPostItem9 Is Nothing Then
			m_olPostItem9 = olInsp.CurrentItem
		ElseIf m_olPostItem10 Is Nothing Then
			m_olPostItem10 = olInsp.CurrentItem
		End If

		' Returning here keeps the success path from falling through the EH label into the error
		' message; without it, every call would show the box and return False.
		Return True
EH:
		' Err.Description holds the text of the error that caused the jump, so the message names
		' the real failure, such as a type mismatch on the assignment.
		Dim msg As String = "Error occurred.  Reason: " & Err.Description
		CYSUtil.YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, "AttachmentSave.MapPostItem")
		Return fOK
	End Function

	'------------------------------------------------------------------------
	' MapMeetingItem
	'	Assign the specified MeetingItem to the next available CUIA slot
	'------------------------------------------------------------------------
	Private Function MapMeetingItem(ByRef olInsp As Outlook.Inspector) As Boolean
		' A CurrentItem that is not a MeetingItem makes the assignment throw and lands in EH, which returns
		' False.
		On Error GoTo EH
		' Like MapPostItem, this flag is never changed and exists only as the False result of the
		' error path.
		Dim fOK As Boolean = False

		' Meeting slots are separate from post and report slots, so ten stored post items do not
		' stop a meeting item from being mapped.
		If m_olMeetingItem1 Is Nothing Then
			m_olMeetingItem1 = olInsp.CurrentItem
		ElseIf m_olMeetingItem2 Is Nothing Then
			m_olMeetingItem2 = olInsp.CurrentItem
		ElseIf m_olMeetingItem3 Is Nothing Then
			m_olMeetingItem3 = olInsp.CurrentItem
		ElseIf m_olMeetingItem4 Is Nothing Then
			m_olMeetingItem4 = olInsp.CurrentItem
		ElseIf m_olMeetingItem5 Is Nothing Then
			m_olMeetingItem5 = olInsp.CurrentItem
		ElseIf m_olMeetingItem6 Is Nothing Then
			m_olMeetingItem6 = olInsp.CurrentItem
		ElseIf m_olMeetingItem7 Is Nothing Then
			m_olMeetingItem7 = olInsp.CurrentItem
		ElseIf m_olMeetingItem8 Is Nothing Then
			m_olMeetingItem8 = olInsp.CurrentItem
		ElseIf m_olMeetingItem9 Is Nothing Then
			m_olMeetingItem9 = olInsp.CurrentItem
		ElseIf m_olMeetingItem10 Is Nothing Then
			m_olMeetingItem10 = olInsp.CurrentItem
		End If

		' True only means nothing threw. The caller cannot tell from it whether a meeting slot was
		' actually free.
		Return True
EH:
		Dim msg As String = "Error occurred.  Reason: " & Err.Description
		CYSUtil.YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, "AttachmentSave.MapMeetingItem")
		Return fOK
	End Function

	'------------------------------------------------------------------------
	' MapReportItem
	'	Assign the specified ReportItem to the next available CUIA slot
	'------------------------------------------------------------------------
	Private Function MapReportItem(ByRef olInsp As Outlook.Inspector) As Boolean
		' A CurrentItem that is not a ReportItem makes the assignment throw and lands in EH, which returns
		' False.
		On Error GoTo EH
		' Never changed, so the error path returns False.
		Dim fOK As Boolean = False

		' Same lowest-free-slot rule as the other Map functions, applied only to the ten report
		' fields.
		If m_olReportItem1 Is Nothing Then
			m_olReportItem1 = olInsp.CurrentItem
		ElseIf m_olReportItem2 Is Nothing Then
			m_olReportItem2 = olInsp.CurrentItem
		ElseIf m_olReportItem3 Is Nothing Then
			m_olReportItem3 = olInsp.CurrentItem
		ElseIf m_olReportItem4 Is Nothing Then
			m_olReportItem4 = olInsp.CurrentItem
		ElseIf m_olReportItem5 Is Nothing Then
			m_olReportItem5 = olInsp.CurrentItem
		ElseIf m_olReportItem6 Is Nothing Then
			m_olReportItem6 = olInsp.CurrentItem
		ElseIf m_olReportItem7 Is Nothing Then
			m_olReportItem7 = olInsp.CurrentItem
		ElseIf m_olReportItem8 Is Nothing Then
			m_olReportItem8 = olInsp.CurrentItem
		ElseIf m_olReportItem9 Is Nothing Then
			m_olReportItem9 = olInsp.CurrentItem
		ElseIf m_olReportItem10 Is Nothing Then
			m_olReportItem10 = olInsp.CurrentItem
		End If

		' As with the other Map functions, a full set of ten report slots still gives True.
		Return True
EH:
		Dim msg As String = "Error occurred.  Reason: " & Err.Description
		CYSUtil.YSUtil_MsgBox(msg, MsgBoxStyle.OkOnly, "AttachmentSave.MapReportItem")
		' Reached only through the error jump, after the message box has been shown.
		Return fOK
	End Function

	'Forward
	Private Sub m_olMailItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.Forward
		' ProcessClick gets the item kind, this field's slot number and the action name. Its
		' result goes straight into Cancel, so True stops the forward and False lets it proceed.
		' The new forward item in the Forward argument is not passed on.
		Cancel = ProcessClick("MailItem", 1, "Forward")
	End Sub
	''' <summary>
	''' The slot number literal must match the field in the Handles clause; if they differ,
	''' ProcessClick acts on the wrong slot.
	''' </summary>
	Private Sub m_olMailItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.Forward
		Cancel = ProcessClick("MailItem", 2, "Forward")
	End Sub
	Private Sub m_olMailItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.Forward
		Cancel = ProcessClick("MailItem", 3, "Forward")
	End Sub
	Private Sub m_olMailItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.Forward
		Cancel = ProcessClick("MailItem", 4, "Forward")
	End Sub
	Private Sub m_olMailItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.Forward
		Cancel = ProcessClick("MailItem", 5, "Forward")
	End Sub
	Private Sub m_olMailItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.Forward
		Cancel = ProcessClick("MailItem", 6, "Forward")
	End Sub
	Private Sub m_olMailItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.Forward
		Cancel = ProcessClick("MailItem", 7, "Forward")
	End Sub
	Private Sub m_olMailItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.Forward
		Cancel = ProcessClick("MailItem", 8, "Forward")
	End Sub
	Private Sub m_olMailItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.Forward
		Cancel = ProcessClick("MailItem", 9, "Forward")
	End Sub
	Private Sub m_olMailItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.Forward
		' Slot 10 is the last mail slot, matching the ten fields probed by the Map functions.
		Cancel = ProcessClick("MailItem", 10, "Forward")
	End Sub

	'Reply
	Private Sub m_olMailItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.Reply
		' Reply uses the same routing as Forward, with only the action name changed; the Response
		' reply item is not passed on.
		Cancel = ProcessClick("MailItem", 1, "Reply")
	End Sub
	Private Sub m_olMailItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.Reply
		Cancel = ProcessClick("MailItem", 2, "Reply")
	End Sub
	Private Sub m_olMailItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.Reply
		Cancel = ProcessClick("MailItem", 3, "Reply")
	End Sub
	Private Sub m_olMailItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.Reply
		Cancel = ProcessClick("MailItem", 4, "Reply")
	End Sub
	Private Sub m_olMailItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.Reply
		Cancel = ProcessClick("MailItem", 5, "Reply")
	End Sub
	Private Sub m_olMailItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.Reply
		Cancel = ProcessClick("MailItem", 6, "Reply")
	End Sub
	Private Sub m_olMailItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.Reply
		Cancel = ProcessClick("MailItem", 7, "Reply")
	End Sub
	Private Sub m_olMailItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.Reply
		Cancel = ProcessClick("MailItem", 8, "Reply")
	End Sub
	Private Sub m_olMailItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.Reply
		Cancel = ProcessClick("MailItem", 9, "Reply")
	End Sub
	Private Sub m_olMailItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.Reply
		' Same pairing rule: the literal 10 must match m_olMailItem10 in Handles.
		Cancel = ProcessClick("MailItem", 10, "Reply")
	End Sub

	'ReplyAll
	Private Sub m_olMailItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.ReplyAll
		' The action name passed is "ReplyToAll", not the event name ReplyAll, so whatever
		' ProcessClick compares against must use this spelling.
		Cancel = ProcessClick("MailItem", 1, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.ReplyAll
		Cancel = ProcessClick("MailItem", 2, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.ReplyAll
		Cancel = ProcessClick("MailItem", 3, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.ReplyAll
		Cancel = ProcessClick("MailItem", 4, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.ReplyAll
		Cancel = ProcessClick("MailItem", 5, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.ReplyAll
		Cancel = ProcessClick("MailItem", 6, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.ReplyAll
		Cancel = ProcessClick("MailItem", 7, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.ReplyAll
		Cancel = ProcessClick("MailItem", 8, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.ReplyAll
		Cancel = ProcessClick("MailItem", 9, "ReplyToAll")
	End Sub
	Private Sub m_olMailItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.ReplyAll
		' As with the other ReplyAll handlers, a True result from ProcessClick cancels the
		' reply-all for slot 10.
		Cancel = ProcessClick("MailItem", 10, "ReplyToAll")
	End Sub

	'Send
	Private Sub m_olMailItem1_Send(ByRef Cancel As Boolean) Handles m_olMailItem1.Send
		' The pending list is resolved while the slot still holds its item. Clearing the slot after
		' a send detaches this item's handlers and frees the slot. Cancel is left unchanged, so the
		' send always goes ahead.
		PurgePendingList()
		m_olMailItem1 = Nothing
	End Sub
	Private Sub m_olMailItem2_Send(ByRef Cancel As Boolean) Handles m_olMailItem2.Send
		PurgePendingList()
		' Same order as slot 1: the purge runs first, then the slot field is cleared.
		m_olMailItem2 = Nothing
	End Sub
	Private Sub m_olMailItem3_Send(ByRef Cancel As Boolean) Handles m_olMailItem3.Send
		PurgePendingList()
		m_olMailItem3 = Nothing
	End Sub
	Private Sub m_olMailItem4_Send(ByRef Cancel As Boolean) Handles m_olMailItem4.Send
		PurgePendingList()
		m_olMailItem4 = Nothing
	End Sub
	Private Sub m_olMailItem5_Send(ByRef Cancel As Boolean) Handles m_olMailItem5.Send
		PurgePendingList()
		m_olMailItem5 = Nothing
	End Sub
	Private Sub m_olMailItem6_Send(ByRef Cancel As Boolean) Handles m_olMailItem6.Send
		PurgePendingList()
		' Clearing only this field leaves the other nine mail slots and their handlers in place.
		m_olMailItem6 = Nothing
	End Sub
	Private Sub m_olMailItem7_Send(ByRef Cancel As Boolean) Handles m_olMailItem7.Send
		PurgePendingList()
		m_olMailItem7 = Nothing
	End Sub
	Private Sub m_olMailItem8_Send(ByRef Cancel As Boolean) Handles m_olMailItem8.Send
		PurgePendingList()
		m_olMailItem8 = Nothing
	End Sub
	Private Sub m_olMailItem9_Send(ByRef Cancel As Boolean) Handles m_olMailItem9.Send
		PurgePendingList()
		m_olMailItem9 = Nothing
	End Sub
	Private Sub m_olMailItem10_Send(ByRef Cancel As Boolean) Handles m_olMailItem10.Send
		PurgePendingList()
		' After this, slot 10 is Nothing and can take the next item whenever the lower slots are
		' all occupied.
		m_olMailItem10 = Nothing
	End Sub

End Class
