Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Namespace AttachmentSaveShared
''' <summary>
''' The links to saved files that UpdateEmailBody writes into a body: in HTML the paragraph
''' "Attachment saved to" with href="file:///PATH", which a plain-text or RTF body shows as
''' "Attachment saved to &lt;file:///PATH&gt;".
''' </summary>
Public Module AttachmentSaveExtended

    ''' <summary>
    ''' Finds the next link at or after startPos (1-based), puts its PATH in urlText and moves
    ''' startPos past it. Returns False when no link is left.
    ''' </summary>
    Public Function CheckForLink(ByRef body As String, ByRef startPos As Integer, ByVal format As String, ByRef urlText As String, ByVal useNewHighlight As Boolean) As Boolean
        Dim linkStart As String = "<file:///"
        Dim linkEnd As String = ">"
        If format = "HTML" Then
            linkStart = "href=""file:///"
            linkEnd = """"
        End If

        Dim foundPos As Integer = InStr(startPos, body, linkStart, CompareMethod.Text)
        If foundPos = 0 Then Return False
        Dim pathPos As Integer = foundPos + Len(linkStart)
        Dim endPos As Integer = InStr(pathPos, body, linkEnd)
        If endPos = 0 Then Return False

        urlText = Mid(body, pathPos, endPos - pathPos)
        startPos = endPos + 1
        Return True
    End Function

    ''' <summary>
    ''' Removes the first link paragraph from an HTML or RTF body, with the line break after it.
    ''' </summary>
    Public Function EraseString(ByVal body As String, ByVal format As String) As String
        Dim linkParagraph As String = "Attachment saved to <file:///[^>]*>(\\par)?(\r\n)?"
        If format = "HTML" Then
            linkParagraph = "<p>Attachment saved to <a href=""file:///[^""]*"">[^<]*</a></p>"
        End If
        Return New Regex(linkParagraph, RegexOptions.IgnoreCase).Replace(body, "", 1)
    End Function

    ''' <summary>
    ''' The file name at the end of a path.
    ''' </summary>
    Public Function StripPath(ByVal pathName As String) As String
        Return Mid(pathName, InStrRev(Replace(pathName, "/", "\"), "\") + 1)
    End Function

    ''' <summary>
    ''' Attaches the linked file to the item when the file still exists. Returns True when it was
    ''' attached.
    ''' </summary>
    Public Function TestAttachmentLink(ByRef olItem As Object, ByVal pathName As String) As Boolean
        If Not My.Computer.FileSystem.FileExists(pathName) Then Return False
        olItem.Attachments.Add(pathName)
        Return True
    End Function

End Module
End Namespace
