' Handles the Outlook item a reply is being built from, with one of two paths chosen by an index.
' With index 0 it finds the item currently being edited, erases its links, saves it and brings its
' window to the front. With indexes 1 to 10 it picks one of ten numbered stored items by type
' name, creates a ReplyAll from it, erases links in the new reply and shows it. The numbered
' m_ol...Item fields must already hold the item for the given index and type before this runs.
' Option Strict Off lets Object values be assigned to typed Outlook variables and lets late-bound
' calls compile.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Environment
Imports ElnetoShared
Partial Public Class CAttachmentSave

#Region "ReplyItem"

    ''' <summary>
    ''' Neither ByRef argument is changed. An index outside 0 to 10, or a type name other than the
    ''' four handled, matches no branch, so nothing happens and the result is still True. The result
    ''' is True whenever the method finishes without an exception.
    ''' </summary>
    Private Function ReplyAllItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean
        Dim returnVal As Boolean = False

        'THIS CAN BE Reply/ReplyAll
        If theIndex = 0 Then
            ' Index 0 works on whatever item the user is editing now, not on a stored field.
            Dim olApp As Outlook.Application = m_engine.olApp
            Dim olInspector As Outlook.Inspector
            Dim olExplorer As Outlook.Explorer

            ' ActiveInspector is Nothing when no item is open in its own window, as when a reply
            ' is being written inline in the explorer's reading pane.
            olInspector = olApp.ActiveInspector

            If (olInspector Is Nothing) = True Then
                ' The inline path expects the active explorer to have an inline response open,
                ' since its inspector is read from it without a Nothing check.
                olExplorer = m_engine.olApp.ActiveExplorer
                ' Held as Object, so GetInspector is resolved at run time; this relies on Option
                ' Strict Off.
                Dim objInline As Object = olExplorer.ActiveInlineResponse
                olInspector = objInline.GetInspector
            End If

            ' CurrentItem is the item in the window found above, whether that window is a
            ' standalone inspector or an inline response.
            Dim tmpItem As Object = olInspector.CurrentItem
            ' Brings the window holding the item to the front before its content is changed.
            olInspector.Activate()

            ' The returned type name decides which typed Outlook interface the Object is treated
            ' as below. A name other than the four checked leaves the item unchanged and unsaved.
            Dim tmpType As String = CYSUtil.OutlookTypeName(tmpItem)

            If tmpType = "MailItem" Then
                ' The assignment from Object to the typed variable is an implicit cast that Option
                ' Strict Off allows; it gives JustEraseLinks and Save a typed item.
                Dim tmpMail As Outlook.MailItem = tmpItem
                JustEraseLinks(tmpMail)
                ' Saving keeps the link removal in the draft that is being edited; the index 1 to
                ' 10 paths display their new replies instead.
                tmpMail.Save()
                ' Clearing the local variable only drops this reference to the COM object; no
                ' explicit release call is made.
                tmpMail = Nothing
            ElseIf tmpType = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = tmpItem
                JustEraseLinks(tmpPost)
                tmpPost.Save()
                tmpPost = Nothing
            ElseIf tmpType = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = tmpItem
                JustEraseLinks(tmpMeet)
                tmpMeet.Save()
                tmpMeet = Nothing
            ElseIf tmpType = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = tmpItem
                JustEraseLinks(tmpReport)
                tmpReport.Save()
                tmpReport = Nothing
            End If

            ' Drops the untyped reference to the current item in the same way as the typed ones
            ' above.
            tmpItem = Nothing
            'THIS IS THE FIRST REPLY
        ElseIf theIndex = 1 Then
            ' For indexes 1 to 10, theTypeName must name the type of the item stored in that slot,
            ' because it decides which field is read, for example m_olMailItem1 rather than
            ' m_olPostItem1.
            If theTypeName = "MailItem" Then
                ' ReplyAll creates a new item addressed to the sender and all recipients of the
                ' stored item; the stored item stays the same. For example, theIndex 3 with
                ' theTypeName "PostItem" reads m_olPostItem3.
                Dim tmpMail As Outlook.MailItem = m_olMailItem1.ReplyAll
                JustEraseLinks(tmpMail)
                ' Display opens the new reply in its own window; it isn't saved here, so the user
                ' decides what to do with it.
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                ' Posts follow the same steps as mail, using the PostItem field for this slot.
                Dim tmpPost As Outlook.PostItem = m_olPostItem1.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                ' Meeting items get a ReplyAll too, built from the MeetingItem field for this
                ' slot.
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem1.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                ' Report items use the same steps through the ReportItem field for this slot.
                Dim tmpReport As Outlook.ReportItem = m_olReportItem1.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #2
        ElseIf theIndex = 2 Then
            ' Slot 2 repeats the slot 1 steps, reading the fields ending in 2; slots 3 to 10 below
            ' differ only in that number.
            If theTypeName = "MailItem" Then
                ' Each slot reads its own field, so a reply for slot 2 never uses the item in slot
                ' 1, even when both hold mail.
                Dim tmpMail As Outlook.MailItem = m_olMailItem2.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem2.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem2.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem2.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #3
        ElseIf theIndex = 3 Then
            ' Adding a slot means adding fields of all four types with the new number and a branch
            ' like this one.
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem3.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem3.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem3.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem3.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #4
        ElseIf theIndex = 4 Then
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem4.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem4.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem4.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem4.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #5
        ElseIf theIndex = 5 Then
            ' Slot 5 follows the same type checks; a type name whose field for this slot is empty
            ' would fail at ReplyAll.
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem5.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem5.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem5.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem5.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #6
        ElseIf theIndex = 6 Then
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem6.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem6.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem6.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem6.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #7
        ElseIf theIndex = 7 Then
            ' Slot 7 uses the fields ending in 7 in the same four-way check.
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem7.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem7.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem7.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem7.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #8
        ElseIf theIndex = 8 Then
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem8.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem8.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem8.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem8.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #9
        ElseIf theIndex = 9 Then
            ' Slot 9 follows the same four-way choice on theTypeName.
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem9.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem9.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem9.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim tmpReport As Outlook.ReportItem = m_olReportItem9.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
            'REPLY #10
        ElseIf theIndex = 10 Then
            ' Slot 10 is the highest; an index of 11 or more, or below 0, falls past the last
            ' ElseIf without doing anything.
            If theTypeName = "MailItem" Then
                Dim tmpMail As Outlook.MailItem = m_olMailItem10.ReplyAll
                JustEraseLinks(tmpMail)
                tmpMail.Display()
                tmpMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim tmpPost As Outlook.PostItem = m_olPostItem10.ReplyAll
                JustEraseLinks(tmpPost)
                tmpPost.Display()
                tmpPost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim tmpMeet As Outlook.MeetingItem = m_olMeetingItem10.ReplyAll
                JustEraseLinks(tmpMeet)
                tmpMeet.Display()
                tmpMeet = Nothing
            ElseIf theTypeName = "ReportItem" Then
                ' The last case handled; any other type name in slot 10 creates no reply.
                Dim tmpReport As Outlook.ReportItem = m_olReportItem10.ReplyAll
                JustEraseLinks(tmpReport)
                tmpReport.Display()
                tmpReport = Nothing
            End If
        End If

        ' Set after every branch without checking whether a branch ran, so callers can't use the
        ' result to tell whether a reply was saved or shown.
        returnVal = True

        Return returnVal

    End Function

#End Region

End Class
