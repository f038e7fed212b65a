' Cleans links out of Outlook items through one function, with two actions. It either cleans and
' saves the item open in the active inspector or inline reply, or creates a reply to an item
' remembered in one of ten numbered slots per type, cleans that reply and shows it. JustEraseLinks
' runs before each Save or Display. The slot fields and m_engine are class state this function
' only reads. A requested slot must hold an item, or Reply fails and the error path runs. Option
' Strict Off allows the Object-to-item assignments and late-bound calls such as GetInspector.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports ElnetoShared.CYSUtil
Imports ElnetoInterfaceEngine

Partial Public Class CAttachmentSave
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Runs one of two actions. Index 0 erases links in the item open in the current inspector and
    ''' saves it. Indexes 1 to 10 open a reply to the remembered item of that slot
    ''' whose type matches theTypeName. Returns True on success and False after an error has been
    ''' shown.
    ''' </summary>
    Private Function ReplyItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean

        ' Any run-time error in the body jumps to ErrHandler, including an empty slot or a missing
        ' inspector. Steps after the failing one are skipped, so an item can be left with its
        ' links erased but not saved or displayed.
        On Error GoTo ErrHandler

        ' objItem is typed Object so it can hold whichever item class the inspector shows; its
        ' members are resolved at run time.
        Dim objItem As Object
        Dim strType As String

        ' There is one typed variable per supported item class. Each branch uses only the one
        ' matching the type name and clears it afterwards.
        Dim olMailItem As Outlook.MailItem
        Dim olPostItem As Outlook.PostItem
        Dim olMeetingItem As Outlook.MeetingItem
        Dim olReportItem As Outlook.ReportItem
        Dim olApp As Outlook.Application
        Dim olInspector As Outlook.Inspector
        Dim olExplorer As Outlook.Explorer

        ' Index 0 ignores theTypeName and reads the type from the item itself. Indexes 1 to 10
        ' take the type from the caller and never check it against the stored item.
        If theIndex = 0 Then
            olApp = m_engine.olApp
            ' ActiveInspector returns Nothing when no item window is active, which is why the
            ' explorer's inline response is tried next.
            olInspector = olApp.ActiveInspector()
            If olInspector Is Nothing Then
                olExplorer = m_engine.olApp.ActiveExplorer
                ' If no inline response is open either, objItem is Nothing and the GetInspector
                ' call raises an error that lands in ErrHandler.
                objItem = olExplorer.ActiveInlineResponse
                olInspector = objItem.GetInspector
            End If
            ' Both paths meet here: the item is read from whichever inspector was found, so the
            ' rest of the index 0 branch does not care how it was located.
            objItem = olInspector.CurrentItem
            ' Activate brings that inspector window to the front before the item is changed.
            olInspector.Activate()
            ' OutlookTypeName supplies the class name compared below. Any other name, such as an
            ' appointment's, matches no branch, so nothing changes and the function still returns
            ' True.
            strType = OutlookTypeName(objItem)
            If strType = "MailItem" Then
                olMailItem = objItem
                JustEraseLinks(olMailItem)
                ' Save writes the item with its links erased back to its store. The reply branches
                ' below display their new items instead of saving them.
                olMailItem.Save()
                olMailItem = Nothing
            ElseIf strType = "PostItem" Then
                olPostItem = objItem
                JustEraseLinks(olPostItem)
                olPostItem.Save()
                olPostItem = Nothing
            ElseIf strType = "MeetingItem" Then
                olMeetingItem = objItem
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Save()
                olMeetingItem = Nothing
            ElseIf strType = "ReportItem" Then
                olReportItem = objItem
                JustEraseLinks(olReportItem)
                olReportItem.Save()
                olReportItem = Nothing
            End If
            ' This drops only the local reference to the current item; the inspector variable is
            ' left as it is.
            objItem = Nothing
        ElseIf theIndex = 1 Then
            If theTypeName = "MailItem" Then
                ' The reply is a separate item, so the remembered original keeps its links; only
                ' the reply is cleaned and then shown with Display, unsaved.
                olMailItem = m_olMailItem1.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem1.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem1.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                ' CObj turns Reply into a late-bound call, resolved on the COM object at run time
                ' instead of against the ReportItem type.
                olReportItem = CObj(m_olReportItem1).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 2 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem2.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem2.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem2.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem2).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 3 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem3.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem3.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem3.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem3).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 4 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem4.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem4.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem4.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem4).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 5 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem5.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem5.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem5.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem5).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 6 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem6.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem6.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem6.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem6).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 7 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem7.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem7.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem7.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem7).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 8 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem8.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem8.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem8.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem8).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 9 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem9.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem9.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem9.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem9).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 10 Then
            If theTypeName = "MailItem" Then
                olMailItem = m_olMailItem10.Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                olPostItem = m_olPostItem10.Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                olMeetingItem = m_olMeetingItem10.Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                olReportItem = CObj(m_olReportItem10).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        End If

        ' Returning here ends the function before the handler label, so the success path never
        ' reaches the message box.
        Return True

ErrHandler:

        Dim tmpstring As String

        ' Err.Description carries the text of the COM or run-time error that caused the jump.
        tmpstring = "Error occurred.  Reason: " & Err.Description
        ' The box title names the method so the message can be traced to this action. Only an OK
        ' button is offered, and the box's result is not used.
        YSUtil_MsgBox(tmpstring, MsgBoxResult.Ok, "AttachmentSave.ReplyItem")

        ' ReplyItem is the function's implicit result variable and is never assigned in this
        ' method, so it still holds the Boolean default, False.
        Return ReplyItem

    End Function


End Class
