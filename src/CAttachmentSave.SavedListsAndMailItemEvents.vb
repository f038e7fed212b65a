Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports ElnetoShared.CYSUtil
Imports ElnetoInterfaceEngine

Partial Public Class CAttachmentSave
    Implements IModuleAPI

#Region "Private Methods to Manage the List of Pending Items"

    '*************************************************************************************
    ' Purpose:  Clears the pending list array.
    ' Inputs:   None
    ' Returns:  None
    '*************************************************************************************
    Private Sub PurgePendingList()
        On Error GoTo ErrHandler

        Dim i As Integer
        Dim LineNum As Integer = 2
        Dim lEntryID As String

        'Test if the Pending Items array exists
        If Not m_pendingList Is Nothing Then

            'Loop counter for the array
            For i = 0 To m_pendingList.Count - 1 Step 1

                'Merge any pending items into the user saved item list before purging the pending list
                LineNum = 4
                ' Pending entries hold field names, not Entry IDs, because an item written before
                ' it had an Entry ID has nothing else to identify it. Each name is mapped back to
                ' its field here, and the Entry ID the item now holds goes to the saved list. A
                ' name matching none of the forty slots is passed over.
                If m_pendingList.Item(i) = "m_olMailItem1" Then
                    LineNum = 6
                    ' Reading EntryID needs the field to still hold the item, so the Close and
                    ' Send handlers run this before they set their field to Nothing.
                    lEntryID = m_olMailItem1.EntryID
                    ' AddToUserSavedList skips an Entry ID already on the saved list, so an item
                    ' that was also recorded directly by a later write is not added twice.
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem2" Then
                    lEntryID = m_olMailItem2.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem3" Then
                    lEntryID = m_olMailItem3.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem4" Then
                    lEntryID = m_olMailItem4.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem5" Then
                    lEntryID = m_olMailItem5.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem6" Then
                    lEntryID = m_olMailItem6.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem7" Then
                    lEntryID = m_olMailItem7.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem8" Then
                    lEntryID = m_olMailItem8.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem9" Then
                    lEntryID = m_olMailItem9.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem10" Then
                    lEntryID = m_olMailItem10.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem1" Then
                    lEntryID = m_olPostItem1.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem2" Then
                    lEntryID = m_olPostItem2.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem3" Then
                    lEntryID = m_olPostItem3.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem4" Then
                    lEntryID = m_olPostItem4.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem5" Then
                    lEntryID = m_olPostItem5.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem6" Then
                    lEntryID = m_olPostItem6.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem7" Then
                    lEntryID = m_olPostItem7.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem8" Then
                    lEntryID = m_olPostItem8.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem9" Then
                    lEntryID = m_olPostItem9.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem10" Then
                    lEntryID = m_olPostItem10.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem1" Then
                    lEntryID = m_olMeetingItem1.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem2" Then
                    lEntryID = m_olMeetingItem2.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem3" Then
                    lEntryID = m_olMeetingItem3.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem4" Then
                    lEntryID = m_olMeetingItem4.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem5" Then
                    lEntryID = m_olMeetingItem5.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem6" Then
                    lEntryID = m_olMeetingItem6.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem7" Then
                    lEntryID = m_olMeetingItem7.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem8" Then
                    lEntryID = m_olMeetingItem8.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem9" Then
                    lEntryID = m_olMeetingItem9.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem10" Then
                    lEntryID = m_olMeetingItem10.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem1" Then
                    lEntryID = m_olReportItem1.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem2" Then
                    lEntryID = m_olReportItem2.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem3" Then
                    lEntryID = m_olReportItem3.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem4" Then
                    lEntryID = m_olReportItem4.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem5" Then
                    lEntryID = m_olReportItem5.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem6" Then
                    lEntryID = m_olReportItem6.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem7" Then
                    lEntryID = m_olReportItem7.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem8" Then
                    lEntryID = m_olReportItem8.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem9" Then
                    lEntryID = m_olReportItem9.EntryID
                    AddToUserSavedList(lEntryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem10" Then
                    lEntryID = m_olReportItem10.EntryID
                    AddToUserSavedList(lEntryID)
                End If
                LineNum = 20
            Next i

            'Release the pending items array
            m_pendingList = Nothing
        End If

        'Create a new array
        m_pendingList = New Collection(Of String)

        Exit Sub

ErrHandler:
        YSUtil_MsgBox("Error occurred at line " & CStr(LineNum) & ".  Reason: " & Err.Description, , "AttachmentSave.PurgePendingList")
        Err.Clear()
        ' The handler also ends with an empty collection, so on either path m_pendingList is never
        ' Nothing afterwards. Names not yet merged when the error struck are dropped.
        m_pendingList = Nothing
        m_pendingList = New Collection(Of String)
    End Sub

    '*************************************************************************************
    ' Purpose: Adds an item name to the pending list.
    ' Inputs:  itemName -- Name of the item that should be added to the list
    ' Returns: True if successful and no errors
    '*************************************************************************************
    Public Function AddToPendingList(ByRef itemName As String) As Boolean '#MB-40 
        On Error GoTo ErrHandler

        'Default return code is true
        AddToPendingList = True

        ' A slot written several times before it gets an Entry ID is listed once. m_pendingList
        ' must exist here, and PurgePendingList always leaves one in place.
        If Not IsOnPendingList(itemName) Then
            m_pendingList.Add(itemName)
        End If

        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSave.AddToPendingList")
    End Function

    '*************************************************************************************
    ' Purpose:  Checks if the item is on the pending list.
    ' Inputs:   itemName -- Name of the item that should be checked.
    ' Returns:  True if the item is on the pending list
    '*************************************************************************************
    Public Function IsOnPendingList(ByRef itemName As String) As Boolean
        ' A pending list that is Nothing counts as empty, so this returns False instead of
        ' raising.
        On Error GoTo ErrHandler

        Dim i As Integer

        'Default return value is FALSE
        IsOnPendingList = False

        'Test if the Pending Items array exists
        If Not m_pendingList Is Nothing Then

            'Loop counter for the array
            For i = 0 To m_pendingList.Count - 1 Step 1

                'Test if the current array item is the same as the search string.
                'If this is true then exit the function with a value of TRUE.
                If itemName = m_pendingList(i) Then
                    ' The first exact match ends the scan.
                    Return True
                End If
            Next i
        End If

        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSave.IsOnPendingList")
    End Function

    '*************************************************************************************
    ' Purpose: Adds an item name to the saved list.
    ' Inputs:  itemEntryId -- Entry ID of the item that should be added to the list
    ' Returns: Always False
    '*************************************************************************************
    Public Function AddToUserSavedList(ByRef itemEntryId As String) As Boolean '#MB-40 
        ' Keeps the saved list free of duplicates. There is no error handler here, so an error
        ' from Add reaches the caller.
        If Not (IsOnUserSavedList(itemEntryId)) Then
            m_userSavedList.Add(itemEntryId)
        End If
        ' Nothing converts to False for a Boolean, so this returns False on every path. The calls
        ' shown here ignore the result.
        Return Nothing
    End Function

    '*************************************************************************************
    ' Purpose:  Checks if the item is on the saved list.
    ' Inputs:   itemEntryId -- Entry ID of the item that should be checked.
    ' Returns:  True if the item is on the saved list
    '*************************************************************************************
    Public Function IsOnUserSavedList(ByRef itemEntryId As String) As Boolean
        ' Unlike the pending list, m_userSavedList is not tested for Nothing first. Any error in
        ' the scan shows a message and leaves the result False.
        On Error GoTo ErrHandler

        Dim i As Integer

        'Default return value is FALSE
        IsOnUserSavedList = False

        'Loop counter for the array
        For i = 0 To m_userSavedList.Count - 1 Step 1

            'Test if the current array item is the same as the search string.
            'If this is true then exit the function with a value of TRUE.
            If itemEntryId = m_userSavedList.Item(i) Then
                ' Matching is by exact Entry ID string. The scan is linear, so its cost grows with
                ' each item added to the saved list.
                Return True
            End If
        Next i

        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSave.IsOnUserSavedList")
    End Function

#End Region

#Region "Private Methods to Handle Item Saving"

    '*************************************************************************************
    ' Purpose:  Handles the close request for an item.
    ' Inputs:   olItem -- Outlook Item object initiate a close sequence for.
    ' Returns:  Always 0 (the item is closed without being saved first; the pending list is
    '           resolved first)
    '*************************************************************************************
    Private Function CloseItem(ByRef olItem As Object) As Integer
        ' Every path returns 0, which the Close handlers treat as closed by the user: the field is
        ' released and Outlook may close the item. Nothing is saved here.
        On Error GoTo ErrHandler

        Dim LineNum As Integer

        Dim ctlWindow As Microsoft.Office.Interop.Outlook.Application = Nothing


        'Default return value
        CloseItem = 0

        ' The pending names are resolved while the slots, this one too, still hold their items.
        PurgePendingList()

        'Exit this routine
        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred at line " & CStr(LineNum) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSave.CloseItem")
        ctlWindow = Nothing
        Exit Function
    End Function

#Region "Write Event for Message Items"
    '********************************************************************************
    ' Purpose:  Acknowledges the write event is requested by the user.
    '********************************************************************************
    Private Sub m_olMailItem1_Write(ByRef Cancel As Boolean) Handles m_olMailItem1.Write
        Dim itemId As String

        ' An item not yet stored has an empty Entry ID, so its field name waits on the pending
        ' list until PurgePendingList swaps it for the real Entry ID. Cancel is never set, so the
        ' write always goes ahead.
        If m_olMailItem1.EntryID <> "" Then
            itemId = m_olMailItem1.EntryID
            AddToUserSavedList(itemId)
        Else
            ' This literal must match the string PurgePendingList tests for this field exactly, or
            ' the pending entry is never resolved to an Entry ID.
            itemId = "m_olMailItem1"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem2_Write(ByRef Cancel As Boolean) Handles m_olMailItem2.Write
        Dim itemId As String

        If m_olMailItem2.EntryID <> "" Then
            itemId = m_olMailItem2.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem2"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem3_Write(ByRef Cancel As Boolean) Handles m_olMailItem3.Write
        Dim itemId As String

        If m_olMailItem3.EntryID <> "" Then
            itemId = m_olMailItem3.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem3"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem4_Write(ByRef Cancel As Boolean) Handles m_olMailItem4.Write
        Dim itemId As String

        If m_olMailItem4.EntryID <> "" Then
            itemId = m_olMailItem4.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem4"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem5_Write(ByRef Cancel As Boolean) Handles m_olMailItem5.Write
        Dim itemId As String

        If m_olMailItem5.EntryID <> "" Then
            itemId = m_olMailItem5.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem5"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem6_Write(ByRef Cancel As Boolean) Handles m_olMailItem6.Write
        Dim itemId As String

        If m_olMailItem6.EntryID <> "" Then
            itemId = m_olMailItem6.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem6"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem7_Write(ByRef Cancel As Boolean) Handles m_olMailItem7.Write
        Dim itemId As String

        If m_olMailItem7.EntryID <> "" Then
            itemId = m_olMailItem7.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem7"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem8_Write(ByRef Cancel As Boolean) Handles m_olMailItem8.Write
        Dim itemId As String

        If m_olMailItem8.EntryID <> "" Then
            itemId = m_olMailItem8.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem8"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem9_Write(ByRef Cancel As Boolean) Handles m_olMailItem9.Write
        Dim itemId As String

        If m_olMailItem9.EntryID <> "" Then
            itemId = m_olMailItem9.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem9"
            AddToPendingList(itemId)
        End If

    End Sub
    Private Sub m_olMailItem10_Write(ByRef Cancel As Boolean) Handles m_olMailItem10.Write
        Dim itemId As String

        If m_olMailItem10.EntryID <> "" Then
            itemId = m_olMailItem10.EntryID
            AddToUserSavedList(itemId)
        Else
            itemId = "m_olMailItem10"
            AddToPendingList(itemId)
        End If

    End Sub

#End Region


#Region "FormClose Events"
    '********************************************************************************
    ' Purpose:  Attempts to close the requested item.
    '********************************************************************************
    Private Sub m_olMailItem1_Close(ByRef Cancel As Boolean) Handles m_olMailItem1.Close
        ' Cancel starts as True and becomes False only when retVal is 0, which is always the case
        ' with the current CloseItem.
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem1)

        'Did we actually close the item?
        If retVal <> 1 Then
            ' Because CloseItem returns 0 on every path, this always runs and frees the slot.
            ' CloseItem has already resolved a pending name for this slot.
            m_olMailItem1 = Nothing
        End If

        ' Clearing the field only drops the reference. Collecting now lets the runtime release the
        ' COM wrapper it held, instead of waiting for a later collection.
        Call System.GC.Collect()
        ' The wait is capped at 150 milliseconds, so a close never stalls longer than that here.
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem2_Close(ByRef Cancel As Boolean) Handles m_olMailItem2.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem2)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem2 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem3_Close(ByRef Cancel As Boolean) Handles m_olMailItem3.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem3)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem3 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem4_Close(ByRef Cancel As Boolean) Handles m_olMailItem4.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem4)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem4 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem5_Close(ByRef Cancel As Boolean) Handles m_olMailItem5.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem5)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem5 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem6_Close(ByRef Cancel As Boolean) Handles m_olMailItem6.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem6)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem6 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem7_Close(ByRef Cancel As Boolean) Handles m_olMailItem7.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem7)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem7 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem8_Close(ByRef Cancel As Boolean) Handles m_olMailItem8.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem8)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem8 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem9_Close(ByRef Cancel As Boolean) Handles m_olMailItem9.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem9)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem9 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub
    Private Sub m_olMailItem10_Close(ByRef Cancel As Boolean) Handles m_olMailItem10.Close
        Dim retVal As Integer

        'Default:  Do not close the item
        Cancel = True

        'Attempt to close the item
        retVal = CloseItem(m_olMailItem10)

        'Did we actually close the item?
        If retVal <> 1 Then
            m_olMailItem10 = Nothing
        End If

        Call System.GC.Collect()
        Call System.GC.WaitForFullGCComplete(150)

        'If the item was closed by the user, then allow the close process to continue
        If retVal = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

#End Region

#End Region

#Region "Form Click Event for Auto Save Processing"

    '********************************************************************************
    ' Purpose:  Handle the Forward event for the PostItem
    '********************************************************************************
    Private Sub m_olPostItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.Forward
        ' Whatever ProcessClick returns becomes Cancel, and True stops Outlook from forwarding the
        ' post. The number passed matches the slot of the field raising the event.
        Cancel = ProcessClick("PostItem", 1, "Forward")
    End Sub
    Private Sub m_olPostItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.Forward
        Cancel = ProcessClick("PostItem", 2, "Forward")
    End Sub
    Private Sub m_olPostItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.Forward
        Cancel = ProcessClick("PostItem", 3, "Forward")
    End Sub
    Private Sub m_olPostItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.Forward
        Cancel = ProcessClick("PostItem", 4, "Forward")
    End Sub
    Private Sub m_olPostItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.Forward
        Cancel = ProcessClick("PostItem", 5, "Forward")
    End Sub
    Private Sub m_olPostItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.Forward
        Cancel = ProcessClick("PostItem", 6, "Forward")
    End Sub

#End Region


        End Class
