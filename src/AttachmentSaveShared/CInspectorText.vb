' Inserts text into the Word editor of an open Outlook mail item: at the cursor, at the start, at
' the end, or just above the first quoted reply header. Each position has an Inspector overload
' that edits the document taken from Inspector.WordEditor. It also has a MailItem overload that
' gets the item's inspector, hands it to the Inspector overload and, for three of the four
' positions, saves the item. Every method traps errors with On Error GoTo, shows its progress
' marker and the error text in a message box, and returns False instead of raising.
Option Strict On

Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
Imports ElnetoShared
Imports Word = Microsoft.Office.Interop.Word

Namespace AttachmentSaveShared
Partial Public Class CInspectorText

    ''' <summary>
    ''' Opens the item's inspector, hands it to the Inspector overload, then saves the item so the
    ''' inserted text is kept with it.
    ''' </summary>
    Public Function InsertTextAtCurrentPosition(ByRef olMailItem As MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim insp As Inspector
        Dim lastLineNumber As Long = 2
        insp = olMailItem.GetInspector
        lastLineNumber = 2
        ' The Inspector overload traps its own errors, so a failure there shows its own message
        ' and arrives here as False rather than reaching this handler.
        retVal = InsertTextAtCurrentPosition(insp, textToInsert)
        olMailItem.Save()
        insp = Nothing
        Return retVal

' If Save fails after the insertion succeeded, retVal already holds True, so the handler reports
' the error yet still returns True.
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtCurrentPosition(mailitem)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function
    ''' <summary>
    ''' Types the text at the cursor of the item's editor, in place of any selected text.
    ''' </summary>
    Public Function InsertTextAtCurrentPosition(ByRef insp As Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim doc As Word.Document
        Dim lastLineNumber As Integer = 2
        ' The editor is treated as a Word document; if it is not one, the cast or the next call
        ' fails and control goes to the handler.
        doc = CType(insp.WordEditor, Word.Document)
        lastLineNumber = 4
        doc.Application.Selection.TypeText(textToInsert)
        lastLineNumber = 6
        doc = Nothing
        Return True
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtCurrentPosition(Inspector)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function
    Public Function InsertTextAtStart(ByRef insp As Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim doc As Word.Document
        Dim rng As Word.Range
        Dim lastLineNumber As Long = 2
        doc = CType(insp.WordEditor, Word.Document)
        lastLineNumber = 4
        ' Range(0, 0) is an empty range at the very start of the body, so assigning its Text
        ' inserts ahead of the existing content without replacing any of it.
        rng = doc.Range(0, 0)
        lastLineNumber = 6
        lastLineNumber = 7
        rng.Text = textToInsert
        lastLineNumber = 9
        rng = Nothing
        doc = Nothing
        Return True
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtStart"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function
    Public Function InsertTextAtStart(ByRef olMailItem As MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim insp As Inspector
        Dim lastLineNumber As Integer = 2
        insp = olMailItem.GetInspector
        lastLineNumber = 4
        retVal = InsertTextAtStart(insp, textToInsert)
        olMailItem.Save()
        insp = Nothing
        Return retVal
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtEnd(MailItem)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function

    Public Function InsertTextAtEnd(ByRef insp As Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim doc As Word.Document
        Dim lastLineNumber As Integer = 2
        doc = CType(insp.WordEditor, Word.Document)
        lastLineNumber = 4
        ' Appends the text after everything already in the body; this call adds no paragraph mark
        ' of its own.
        doc.Content.InsertAfter(textToInsert)
        lastLineNumber = 6
        doc = Nothing
        Return True
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtEnd(Inspector)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function

    Public Function InsertTextAtEnd(ByRef olMailItem As MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retVal As Boolean = False
        Dim insp As Inspector
        Dim lastLineNumber As Integer = 2
        insp = olMailItem.GetInspector
        lastLineNumber = 2
        retVal = InsertTextAtEnd(insp, textToInsert)
        olMailItem.Save()
        insp = Nothing
        Return retVal
generic_handler:
        Const section As String = "CInspectorText.InsertTextAtEnd(MailItem)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retVal
    End Function
    ''' <summary>
    ''' Places the text above the first paragraph that opens a quoted message, so it sits between
    ''' the new reply and the message it quotes. With no such paragraph it falls back to appending
    ''' at the end.
    ''' </summary>
    Public Function InsertTextBeforeNextEmailHeader(ByRef insp As Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retFunc As Boolean = False
        Dim doc As Word.Document
        Dim rng As Word.Range

        Dim par As String
        Dim nonBlankParaFound As Boolean
        Dim counter As Integer
        Dim nonBlankLineCounter As Integer
        Dim lastLineNumber As Integer = 2
        doc = CType(insp.WordEditor, Word.Document)
        lastLineNumber = 4
        '
        'Loop through the paragraphs in the active document. 
        '
        nonBlankParaFound = False
        ' The upper bound is read once when the loop starts; the loop exits right after inserting,
        ' so the added paragraphs never shift the scan.
        For counter = 1 To doc.Paragraphs.Count
            rng = doc.Paragraphs(counter).Range
            par = rng.Text
            ' The match is case-sensitive and tied to the first characters of the paragraph, so an
            ' indented or lower-case header is not found; Or evaluates both tests.
            If par.StartsWith("From:") Or par.StartsWith("-----Original Message") Then
                ' A header in paragraph 1 or 2 has no paragraph two before it, so new empty
                ' paragraphs are created ahead of the first paragraph instead.
                If counter < 3 Then
                    'we want something in the email so skip past Outlook blank lines
                    nonBlankLineCounter = 1
                    rng = doc.Paragraphs(nonBlankLineCounter).Range
                    rng.InsertParagraphBefore()
                    rng.InsertParagraphBefore()
                    rng = Nothing
                    ' After the two InsertParagraphBefore calls, paragraph 1 is the first new
                    ' empty paragraph; its text is overwritten with textToInsert and a mark added
                    ' after it, which keeps the header below.
                    rng = doc.Paragraphs(1).Range
                    rng.Text = textToInsert
                    rng.InsertParagraphAfter()

                Else
                    'find a non blank line from the selected Paragraph
                    'in the range variable.
                    'Then, insert a new paragraph after the current paragraph.

                    nonBlankLineCounter = counter - 2
                    ' Anchors two paragraphs above the header: a header found at paragraph 5 makes
                    ' paragraph 3 the anchor, and two paragraphs are inserted after it.
                    rng = doc.Paragraphs(nonBlankLineCounter).Range
                    rng.InsertParagraphAfter()
                    rng.InsertParagraphAfter()
                    ' A paragraph that holds text keeps it: the text goes into the first new one.
                    If doc.Paragraphs(nonBlankLineCounter).Range.Text <> vbCr Then rng = doc.Paragraphs(nonBlankLineCounter + 1).Range

                    '
                    'add the text to be inserted
                    '
                    rng.Text = textToInsert
                    ' The trailing paragraph mark keeps the inserted text on its own line, apart
                    ' from what follows.
                    rng.InsertParagraphAfter()

                End If
                'Set the variable used to signal and end to the loop.
                nonBlankParaFound = True

                'Release the range object.
                rng = Nothing
                Exit For
            End If
            rng = Nothing
        Next

        ' No header matched, so the text goes to the end of the body; InsertTextAtEnd reports its
        ' own errors and its result is returned unchanged.
        If Not nonBlankParaFound Then
            retFunc = InsertTextAtEnd(insp, textToInsert)
        Else
            retFunc = True
        End If
        doc = Nothing

        Return retFunc
' lastLineNumber is only set before the loop, so any failure inside the loop is reported as 4.
generic_handler:
        Const section As String = "CInspectorText.InsertTextBeforeNextEmailHeader"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retFunc
    End Function

    ''' <summary>
    ''' Unlike the other MailItem overloads, no Save call follows the edit, so the change stays in
    ''' the open editor until the item is saved elsewhere.
    ''' </summary>
    Public Function InsertTextBeforeNextEmailHeader(ByRef olMailItem As MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo generic_handler
        Dim retFunc As Boolean = False
        Dim insp As Inspector
        Dim lastLineNumber As Integer = 2
        insp = olMailItem.GetInspector
        lastLineNumber = 2
        retFunc = InsertTextBeforeNextEmailHeader(insp, textToInsert)
        insp = Nothing
        Return retFunc
generic_handler:
        Const section As String = "CInspectorText.InsertTextBeforeNextEmailHeader(MailItem)"
        Dim msg As String = "Error occurred at line " & CStr(lastLineNumber) & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(msg, MsgBoxResult.Ok, section)
        Return retFunc
    End Function
End Class
End Namespace
