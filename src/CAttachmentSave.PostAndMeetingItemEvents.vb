Option Strict Off
Option Explicit On

Imports ElnetoShared
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class CAttachmentSave

#Region "Outlook Event Handlers"
    'COMMENTS: Outlook Event handler to handle any email forwarding. Starts
    'the processing or warning.
    Private Sub m_olPostItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.Forward
        ' ProcessClick's result becomes Cancel, so a True result stops Outlook from opening the
        ' forward. The Forward item argument is not passed on.
        Cancel = Me.ProcessClick("PostItem", 7, "Forward")
    End Sub
    'COMMENTS: Outlook Event handler to handle any email forwarding. Starts
    'the processing or warning.
    Private Sub m_olPostItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.Forward
        ' Same as slot 7. The first argument names the item kind and the second the slot number.
        Cancel = Me.ProcessClick("PostItem", 8, "Forward")

    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding. Starts
    'the processing or warning.
    Private Sub m_olPostItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.Forward
        Cancel = Me.ProcessClick("PostItem", 9, "Forward")

    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding. Starts
    'the processing or warning.
    Private Sub m_olPostItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.Forward
        Cancel = Me.ProcessClick("PostItem", 10, "Forward")

    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.Reply

        ' The action text is "Reply". A True result from ProcessClick cancels the reply before
        ' Outlook opens it, and the Response argument is not used.
        Cancel = Me.ProcessClick("PostItem", 1, "Reply")
    End Sub
    'COMMENTS: Outlook Event handler to handle any email reply. 
    'Starts the processing or warning.
    Private Sub m_olPostItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.Reply

        Cancel = Me.ProcessClick("PostItem", 2, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. 
    'Starts the processing or warning.
    Private Sub m_olPostItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.Reply

        Cancel = Me.ProcessClick("PostItem", 3, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.Reply

        Cancel = Me.ProcessClick("PostItem", 4, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.Reply

        Cancel = Me.ProcessClick("PostItem", 5, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.Reply

        Cancel = Me.ProcessClick("PostItem", 6, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.Reply

        Cancel = Me.ProcessClick("PostItem", 7, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.Reply

        Cancel = Me.ProcessClick("PostItem", 8, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.Reply

        Cancel = Me.ProcessClick("PostItem", 9, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olPostItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.Reply

        Cancel = Me.ProcessClick("PostItem", 10, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.ReplyAll

        ' The action text passed is "ReplyToAll", not the event name ReplyAll. Any text matched
        ' against it has to use this spelling.
        Cancel = Me.ProcessClick("PostItem", 1, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. 
    'Starts the processing or warning.
    Private Sub m_olPostItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 2, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 3, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 4, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 5, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 6, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 7, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 8, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 9, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all.
    'Starts the processing or warning.
    Private Sub m_olPostItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.ReplyAll

        Cancel = Me.ProcessClick("PostItem", 10, "ReplyToAll")
    End Sub


    ''' <summary>
    ''' Send resolves the pending list, then drops the slot reference; it never touches Cancel, so
    ''' the send always proceeds.
    ''' Clearing the WithEvents field also unhooks the Close handler, so the close logic above does
    ''' not run for a sent item.
    ''' </summary>
    Private Sub m_olPostItem1_Send(ByRef Cancel As Boolean) Handles m_olPostItem1.Send

        PurgePendingList()
        'Free up handle.  
        m_olPostItem1 = Nothing
    End Sub

    ''' <summary>
    ''' Same as slot 1. Releasing slot 2 on send stops its Write and Close handlers from firing.
    ''' </summary>
    Private Sub m_olPostItem2_Send(ByRef Cancel As Boolean) Handles m_olPostItem2.Send
        PurgePendingList()
        m_olPostItem2 = Nothing
    End Sub

    Private Sub m_olPostItem3_Send(ByRef Cancel As Boolean) Handles m_olPostItem3.Send
        PurgePendingList()
        m_olPostItem3 = Nothing
    End Sub

    Private Sub m_olPostItem4_Send(ByRef Cancel As Boolean) Handles m_olPostItem4.Send
        PurgePendingList()
        m_olPostItem4 = Nothing
    End Sub

    Private Sub m_olPostItem5_Send(ByRef Cancel As Boolean) Handles m_olPostItem5.Send
        PurgePendingList()
        m_olPostItem5 = Nothing
    End Sub

    Private Sub m_olPostItem6_Send(ByRef Cancel As Boolean) Handles m_olPostItem6.Send
        PurgePendingList()
        m_olPostItem6 = Nothing
    End Sub

    Private Sub m_olPostItem7_Send(ByRef Cancel As Boolean) Handles m_olPostItem7.Send
        PurgePendingList()
        m_olPostItem7 = Nothing
    End Sub

    Private Sub m_olPostItem8_Send(ByRef Cancel As Boolean) Handles m_olPostItem8.Send
        PurgePendingList()
        m_olPostItem8 = Nothing
    End Sub

    Private Sub m_olPostItem9_Send(ByRef Cancel As Boolean) Handles m_olPostItem9.Send
        PurgePendingList()
        m_olPostItem9 = Nothing
    End Sub

    Private Sub m_olPostItem10_Send(ByRef Cancel As Boolean) Handles m_olPostItem10.Send
        PurgePendingList()
        m_olPostItem10 = Nothing
    End Sub



    ''' <summary>
    ''' Outlook raises Write before it stores the item, so a brand-new item still has an empty
    ''' EntryID here and cannot yet be recorded by id. Cancel is never set, so the save always goes
    ''' ahead.
    ''' </summary>
    Private Sub m_olPostItem1_Write(ByRef Cancel As Boolean) Handles m_olPostItem1.Write

        Dim lMailId As String

        ' The field is not Nothing here. Clearing it in Send or Close detaches this handler, so
        ' Write only reaches a slot that still holds its item.
        If m_olPostItem1.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem1.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem1"
            ' The pending key is the slot field's name as text, not an id. Every new item saved
            ' through this slot gives the same string, so repeated saves before an id exists all
            ' produce one key.
            Call Me.AddToPendingList(lMailId)
        End If

    End Sub
    ''' <summary>
    ''' Same as slot 1. A stored item is recorded by EntryID, and a new one under the fixed key
    ''' "m_olPostItem2".
    ''' </summary>
    Private Sub m_olPostItem2_Write(ByRef Cancel As Boolean) Handles m_olPostItem2.Write

        Dim lMailId As String

        If m_olPostItem2.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem2.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem2"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem3".
    ''' </summary>
    Private Sub m_olPostItem3_Write(ByRef Cancel As Boolean) Handles m_olPostItem3.Write

        Dim lMailId As String

        If m_olPostItem3.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem3.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem3"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem4".
    ''' </summary>
    Private Sub m_olPostItem4_Write(ByRef Cancel As Boolean) Handles m_olPostItem4.Write

        Dim lMailId As String

        If m_olPostItem4.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem4.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem4"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem5".
    ''' </summary>
    Private Sub m_olPostItem5_Write(ByRef Cancel As Boolean) Handles m_olPostItem5.Write

        Dim lMailId As String

        If m_olPostItem5.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem5.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem5"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem6".
    ''' </summary>
    Private Sub m_olPostItem6_Write(ByRef Cancel As Boolean) Handles m_olPostItem6.Write

        Dim lMailId As String

        If m_olPostItem6.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem6.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem6"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem7".
    ''' </summary>
    Private Sub m_olPostItem7_Write(ByRef Cancel As Boolean) Handles m_olPostItem7.Write

        Dim lMailId As String

        If m_olPostItem7.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem7.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem7"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem8".
    ''' </summary>
    Private Sub m_olPostItem8_Write(ByRef Cancel As Boolean) Handles m_olPostItem8.Write

        Dim lMailId As String

        If m_olPostItem8.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem8.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem8"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem9".
    ''' </summary>
    Private Sub m_olPostItem9_Write(ByRef Cancel As Boolean) Handles m_olPostItem9.Write

        Dim lMailId As String

        If m_olPostItem9.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem9.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem9"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as slot 1, with the pending key "m_olPostItem10". This key shares the prefix of
    ''' "m_olPostItem1", so a match on the start of the text alone would not tell the two apart.
    ''' </summary>
    Private Sub m_olPostItem10_Write(ByRef Cancel As Boolean) Handles m_olPostItem10.Write

        Dim lMailId As String

        If m_olPostItem10.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olPostItem10.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olPostItem10"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub

#End Region

#Region "Close Object Event Handlers"

    ''' <summary>
    ''' Close handler for slot 1. It hands the item to CloseItem and turns the dialog result into
    ''' two decisions: whether the slot keeps the item, and whether the close goes ahead. OK keeps
    ''' the item and blocks the close. None releases the item and allows the close. Any other result
    ''' releases the item but still blocks the close.
    ''' </summary>
    Private Sub m_olPostItem1_Close(ByRef Cancel As Boolean) Handles m_olPostItem1.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        'Dispose of the object reference. Only do this once the user
        'has made a decision (OK or cancel) on the attachment
        'popup
        Cancel = True
        ' Cancel is already True while CloseItem runs, and only the result check further down can
        ' clear it. Leaving this line out would let any path that skips the check fall back to
        ' Outlook's default and close the window.
        iRet = Me.CloseItem(m_olPostItem1)
        ' Only an OK result keeps the reference, so the slot goes on receiving this item's events.
        ' Setting a WithEvents field to Nothing detaches every handler bound to it, so after this
        ' the slot's Reply, Write, Send and Close handlers no longer fire for the item.
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            Me.m_olPostItem1 = Nothing
        End If

        ' Forcing a collection right after the reference is dropped lets the runtime wrapper for
        ' the item be reclaimed now, instead of at some later collection while Outlook still
        ' counts it as held.
        GC.Collect()
        ' The wait is capped at 150 milliseconds, so closing the window cannot stall on the
        ' collector for longer than that.
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        ' Only DialogResult.None lets the close go through. For a result that is neither OK nor
        ' None the window stays open, but the slot no longer watches the item, because the
        ' reference was already dropped above.
        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem2_Close(ByRef Cancel As Boolean) Handles m_olPostItem2.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1. Cancel starts True, OK keeps the item, and only None lets the close
        ' proceed.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem2)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem2 = Nothing
        End If

        ' Collect and wait up to 150 milliseconds so the wrapper released for slot 2 can be
        ' reclaimed at once.
        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem3_Close(ByRef Cancel As Boolean) Handles m_olPostItem3.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1. Any result but OK releases slot 3, and only None allows the close.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem3)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem3 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem4_Close(ByRef Cancel As Boolean) Handles m_olPostItem4.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 4. Cancel stays True unless CloseItem returns None.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem4)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem4 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem5_Close(ByRef Cancel As Boolean) Handles m_olPostItem5.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 5. OK keeps the reference and blocks the close.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem5)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem5 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem6_Close(ByRef Cancel As Boolean) Handles m_olPostItem6.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 6. A result other than OK or None releases the item but
        ' keeps the window open.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem6)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem6 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem7_Close(ByRef Cancel As Boolean) Handles m_olPostItem7.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 7.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem7)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem7 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem8_Close(ByRef Cancel As Boolean) Handles m_olPostItem8.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 8.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem8)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem8 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem9_Close(ByRef Cancel As Boolean) Handles m_olPostItem9.Close

        Dim iRet As Integer
        Dim result As GCNotificationStatus
        Dim MAX_RETRY As Integer

        ' Same flow as slot 1 for slot 9.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem9)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem9 = Nothing
        End If

        GC.Collect()
        MAX_RETRY = 150
        result = GC.WaitForFullGCComplete(MAX_RETRY)

        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Same result mapping as slots 1 to 9, but no forced collection or wait runs after the
    ''' reference is dropped.
    ''' </summary>
    Private Sub m_olPostItem10_Close(ByRef Cancel As Boolean) Handles m_olPostItem10.Close

        Dim iRet As Integer

        ' Cancel starts True here too, so only a None result from CloseItem lets slot 10 close.
        Cancel = True
        iRet = Me.CloseItem(m_olPostItem10)
        If iRet <> DialogResult.OK Then
            'The component popped up a message box and the user has selected to NOT to cancel.
            m_olPostItem10 = Nothing
        End If
        If iRet = DialogResult.None Then

            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

#End Region


    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.Forward

        ' Meeting items go through the same ProcessClick with the kind text "MeetingItem", so one
        ' routine serves both kinds, told apart by this string.
        Cancel = Me.ProcessClick("MeetingItem", 1, "Forward")
    End Sub


    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.Forward

        Cancel = Me.ProcessClick("MeetingItem", 2, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.Forward

        Cancel = Me.ProcessClick("MeetingItem", 3, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.Forward

        Cancel = Me.ProcessClick("MeetingItem", 4, "Forward")
    End Sub


    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.Forward

        Cancel = Me.ProcessClick("MeetingItem", 5, "Forward")
    End Sub


    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.Forward

        Cancel = Me.ProcessClick("MeetingItem", 6, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.Forward

        Cancel = Me.ProcessClick("MeetingItem", 7, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.Forward

        Cancel = Me.ProcessClick("MeetingItem", 8, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.Forward

        Cancel = Me.ProcessClick("MeetingItem", 9, "Forward")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email forwarding.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.Forward

        Cancel = Me.ProcessClick("MeetingItem", 10, "Forward")
    End Sub




    'COMMENTS: Outlook Event handler to handle any email reply.
    'Starts the processing or warning.
    Private Sub m_olMeetingItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.Reply

        ' Same as the post reply. A True result cancels the meeting reply.
        Cancel = Me.ProcessClick("MeetingItem", 1, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. 
    'Starts the processing or warning.
    Private Sub m_olMeetingItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.Reply

        Cancel = Me.ProcessClick("MeetingItem", 2, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.Reply

        Cancel = Me.ProcessClick("MeetingItem", 3, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.Reply

        Cancel = Me.ProcessClick("MeetingItem", 4, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.Reply

        Cancel = Me.ProcessClick("MeetingItem", 5, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.Reply

        Cancel = Me.ProcessClick("MeetingItem", 6, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.Reply

        Cancel = Me.ProcessClick("MeetingItem", 7, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.Reply

        Cancel = Me.ProcessClick("MeetingItem", 8, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.Reply

        Cancel = Me.ProcessClick("MeetingItem", 9, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply. Starts the processing or warning.
    Private Sub m_olMeetingItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.Reply

        Cancel = Me.ProcessClick("MeetingItem", 10, "Reply")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.ReplyAll

        ' Meeting reply-all also passes "ReplyToAll" rather than the event name.
        Cancel = Me.ProcessClick("MeetingItem", 1, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 2, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 3, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 4, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 5, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 6, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 7, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 8, "ReplyToAll")
    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 9, "ReplyToAll")

    End Sub

    'COMMENTS: Outlook Event handler to handle any email reply to all. Starts the processing or warning.
    Private Sub m_olMeetingItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.ReplyAll

        Cancel = Me.ProcessClick("MeetingItem", 10, "ReplyToAll")
    End Sub



    ''' <summary>
    ''' Same as the post slots. The send always proceeds, and the cleared field stops the meeting
    ''' slot's Close and Write handlers.
    ''' </summary>
    Private Sub m_olMeetingItem1_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Send
        PurgePendingList()
        'Free up handle.
        m_olMeetingItem1 = Nothing
    End Sub

    Private Sub m_olMeetingItem2_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Send
        PurgePendingList()
        m_olMeetingItem2 = Nothing
    End Sub

    Private Sub m_olMeetingItem3_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Send
        PurgePendingList()
        m_olMeetingItem3 = Nothing
    End Sub

    Private Sub m_olMeetingItem4_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Send
        PurgePendingList()
        m_olMeetingItem4 = Nothing
    End Sub

    Private Sub m_olMeetingItem5_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Send
        PurgePendingList()
        m_olMeetingItem5 = Nothing
    End Sub

    Private Sub m_olMeetingItem6_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Send
        PurgePendingList()
        m_olMeetingItem6 = Nothing
    End Sub

    Private Sub m_olMeetingItem7_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Send
        PurgePendingList()
        m_olMeetingItem7 = Nothing
    End Sub

    Private Sub m_olMeetingItem8_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Send
        PurgePendingList()
        m_olMeetingItem8 = Nothing
    End Sub

    Private Sub m_olMeetingItem9_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Send
        PurgePendingList()
        m_olMeetingItem9 = Nothing

    End Sub

    Private Sub m_olMeetingItem10_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Send
        PurgePendingList()
        m_olMeetingItem10 = Nothing
    End Sub

    ''' <summary>
    ''' Meeting version of the save handler. The pending keys use the meeting field names, so a post
    ''' slot and a meeting slot with the same number never share a key.
    ''' </summary>
    Private Sub m_olMeetingItem1_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Write

        Dim lMailId As String

        If m_olMeetingItem1.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem1.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem1"
            ' The key is the field name "m_olMeetingItem1" as text. It is the same every time this
            ' slot saves an item that has no EntryID yet.
            Call Me.AddToPendingList(lMailId)
        End If

    End Sub
    ''' <summary>
    ''' Same as meeting slot 1, with the pending key "m_olMeetingItem2".
    ''' </summary>
    Private Sub m_olMeetingItem2_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Write

        Dim lMailId As String

        If m_olMeetingItem2.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem2.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem2"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem3_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Write

        Dim lMailId As String

        If m_olMeetingItem3.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem3.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem3"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem4_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Write

        Dim lMailId As String

        If m_olMeetingItem4.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem4.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem4"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem5_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Write

        Dim lMailId As String

        If m_olMeetingItem5.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem5.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem5"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem6_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Write

        Dim lMailId As String

        If m_olMeetingItem6.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem6.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem6"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem7_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Write

        Dim lMailId As String

        If m_olMeetingItem7.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem7.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem7"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem8_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Write

        Dim lMailId As String

        If m_olMeetingItem8.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem8.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem8"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    Private Sub m_olMeetingItem9_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Write

        Dim lMailId As String

        If m_olMeetingItem9.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem9.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem9"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub
    ''' <summary>
    ''' Same as meeting slot 1. The pending key "m_olMeetingItem10" starts with the text of
    ''' "m_olMeetingItem1".
    ''' </summary>
    Private Sub m_olMeetingItem10_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Write

        Dim lMailId As String

        If m_olMeetingItem10.EntryID <> "" Then

            'If this is a saved email then record it in the list
            lMailId = m_olMeetingItem10.EntryID
            Call Me.AddToUserSavedList(lMailId)
        Else
            'Otherwise we are creating a new email ... record the object reference so we can get the Id 
            'later after it's been saved.
            lMailId = "m_olMeetingItem10"
            Call Me.AddToPendingList(lMailId)
        End If
    End Sub

End Class
