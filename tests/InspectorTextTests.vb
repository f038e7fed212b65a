Imports AttachmentSave.AttachmentSaveShared
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>CInspectorText puts text into an item's editor.</summary>
Public Class InspectorTextTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so every test gets its own
    ''' CInspectorText.
    ''' </summary>
    Private ReadOnly m_text As New CInspectorText()

    Private Shared Function NewMail(ByVal body As String) As MailItem
        Dim mail As MailItem = New MailItemClass(New Application("Pat"))
        mail.Body = body
        Return mail
    End Function

    <Fact>
    Public Sub TextGoesToTheStartTheEndAndTheCursorAndTheMailIsSaved()
        Dim mail As MailItem = NewMail("Hello" & vbCrLf & "Bye")
        m_text.InsertTextAtStart(mail, "Note: ")
        m_text.InsertTextAtEnd(mail, "P.S.")
        m_text.InsertTextAtCurrentPosition(mail, "[1]")
        m_text.InsertTextAtCurrentPosition(mail.GetInspector, "[2]")

        Assert.Equal("[1][2]Note: Hello" & vbCrLf & "Bye" & vbCrLf & "P.S.", mail.Body)
        ' Saving the edited mail is expected to put it in Drafts.
        Assert.Equal("Drafts", CType(mail, OutlookItem).Parent.Name)
    End Sub

    <Fact>
    Public Sub AHeaderInTheFirstParagraphGetsNewParagraphsAheadOfIt()
        Dim mail As MailItem = NewMail("-----Original Message-----" & vbCrLf & "Hi")
        Assert.True(m_text.InsertTextBeforeNextEmailHeader(mail, "Seen."))

        ' The header is in the first paragraph, so the text goes ahead of it. One empty paragraph
        ' comes between them.
        Assert.Equal("Seen." & vbCrLf & vbCrLf & "-----Original Message-----" & vbCrLf & "Hi", mail.Body)
    End Sub

    <Fact>
    Public Sub AHeaderFurtherDownTakesTheTextAboveIt()
        ' The two empty paragraphs above the header are taken over by the text and the blank line
        ' after it.
        Dim mail As MailItem = NewMail(vbCrLf & vbCrLf & "From: Sam" & vbCrLf & "Hi")
        Assert.True(m_text.InsertTextBeforeNextEmailHeader(mail, "Seen."))

        Assert.Equal("Seen." & vbCrLf & vbCrLf & "From: Sam" & vbCrLf & "Hi", mail.Body)
    End Sub

    <Fact>
    Public Sub TheUsersTextAboveAHeaderIsKept()
        Dim mail As MailItem = NewMail("Thanks" & vbCrLf & vbCrLf & "From: Sam")
        Assert.True(m_text.InsertTextBeforeNextEmailHeader(mail, "Seen."))
        ' "Thanks" stays first. The new text follows, then three line breaks before the header.
        Assert.Equal("Thanks" & vbCrLf & "Seen." & vbCrLf & vbCrLf & vbCrLf & "From: Sam", mail.Body)

        mail = NewMail("Thanks" & vbCrLf & "From: Sam")
        ' Dialogs shown during this call are handled inside the DialogAnswers scope. When the
        ' header directly follows the user's line, the text goes to the very start.
        Using errorBoxes As New DialogAnswers()
            Assert.True(m_text.InsertTextBeforeNextEmailHeader(mail, "Seen."))
        End Using
        Assert.Equal("Seen." & vbCrLf & vbCrLf & "Thanks" & vbCrLf & "From: Sam", mail.Body)
    End Sub

    <Fact>
    Public Sub WithoutAHeaderTheTextGoesToTheEnd()
        Dim mail As MailItem = NewMail("Hi")
        Assert.True(m_text.InsertTextBeforeNextEmailHeader(mail, "Seen."))

        ' With no header, the text becomes a new last paragraph, joined by one CRLF.
        Assert.Equal("Hi" & vbCrLf & "Seen.", mail.Body)
    End Sub
End Class
