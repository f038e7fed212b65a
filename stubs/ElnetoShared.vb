' Stand-in for ElnetoShared, the suite's shared library: settings name, message boxes, paths and
' files, the module's language strings, hotkeys, wildcard filters, the log, and small helpers
' around Outlook items.
Option Strict Off

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports HookLibrary
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoShared

    Public Class CYSUtil
        ''' <summary>The application name under which the suite and its modules keep their settings.</summary>
        Public Shared Function YSUtil_GetAppTitle() As String
            Return "ElnetoSuite"
        End Function

        Public Shared Function YSUtil_MsgBox(ByVal message As String, Optional ByVal buttons As MsgBoxResult = MsgBoxResult.Ok, Optional ByVal title As String = "") As MsgBoxResult
            Return MsgBox(message, MsgBoxStyle.OkOnly, title)
        End Function

        ''' <summary>Creates the folder and its parents; "\" counts as a separator.</summary>
        Public Shared Function YSUtil_MakeFullPath(ByVal path As String) As Boolean
            Try
                Directory.CreateDirectory(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function YSUtil_ExpandEnvironmentStrings(ByVal text As String) As String
            Return Environment.ExpandEnvironmentVariables(text)
        End Function

        ''' <summary>The user's Documents folder, ending with "\".</summary>
        Public Shared Function YSUtil_GetUserDefaultFolder(ByRef forceFixedPath As Boolean) As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\"
        End Function

        ''' <summary>No volume licence is installed here, so there is no licensed user name.</summary>
        Public Shared Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        ''' <summary>Reads the module's strings file (lines "id=text") beside the program.</summary>
        Public Shared Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal moduleName As String)
            strings = New Dictionary(Of String, String)
            For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, moduleName & ".lang"))
                Dim equals As Integer = line.IndexOf("="c)
                If equals > 0 Then strings(line.Substring(0, equals)) = line.Substring(equals + 1)
            Next
        End Sub

        Public Shared Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal id As String) As String
            Dim text As String = ""
            If strings IsNot Nothing AndAlso strings.TryGetValue(id, text) Then Return text
            Return ""
        End Function

        ''' <summary>A stored hotkey is the number of a Keys value, modifiers included.</summary>
        Public Shared Function YSUtil_ConvertToHotkey(ByVal keystroke As String) As KeyStroke
            Return New KeyStroke(CType(CInt(keystroke), Keys))
        End Function

        Public Shared Function YSUtil_GetMD5FromStringConvertToGUID(ByVal text As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        ''' <summary>Moves the file to the user's trash, as the desktop's file manager does.</summary>
        Public Shared Function YSUtil_DeleteToRecycleBin(ByVal path As String) As Boolean
            Dim source As String = Outlook.LocalPath(path)
            Dim trash As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Trash")
            Dim name As String = Outlook.FileNameOf(source)
            Directory.CreateDirectory(IO.Path.Combine(trash, "files"))
            Directory.CreateDirectory(IO.Path.Combine(trash, "info"))
            Dim unique As String = name
            Dim number As Integer = 1
            While File.Exists(IO.Path.Combine(trash, "files", unique))
                number += 1
                unique = name & "." & number
            End While
            File.WriteAllText(IO.Path.Combine(trash, "info", unique & ".trashinfo"),
                              "[Trash Info]" & vbLf & "Path=" & IO.Path.GetFullPath(source) & vbLf & "DeletionDate=" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
            File.Move(source, IO.Path.Combine(trash, "files", unique))
            Return True
        End Function

        ''' <summary>Gives the suite's buttons their look.</summary>
        Public Shared Sub YSUtil_SetTheme(ByRef form As Object)
            For Each control As Control In CType(form, Form).Controls
                If TypeOf control Is C1.Win.C1Input.C1Button Then
                    CType(control, C1.Win.C1Input.C1Button).VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2007Blue
                End If
            Next
        End Sub

        Public Shared Sub YSUtil_CenterForm(ByVal form As Form)
            Dim area As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Drawing.Point(area.Left + (area.Width - form.Width) \ 2, area.Top + (area.Height - form.Height) \ 2)
        End Sub

        ''' <summary>Replaces the characters a file name cannot hold with "-".</summary>
        Public Shared Function YSUtil_MakeValidFileName(ByVal name As String) As String
            For Each bad As Char In "\/:*?""<>|" & New String(Path.GetInvalidFileNameChars())
                name = name.Replace(bad, "-"c)
            Next
            Return name
        End Function

        Public Shared Function YSUtil_FileExists(ByVal path As String) As Boolean
            Return File.Exists(path)
        End Function

        ''' <summary>Non-zero when the text matches one of the ";"-separated wildcard patterns.</summary>
        Public Shared Function YSUtil_CompareFilter(ByVal text As String, ByVal filter As String) As Integer
            For Each pattern As String In filter.Split(";"c)
                If YSUtil_Compare(text, pattern.Trim()) <> 0 Then Return 1
            Next
            Return 0
        End Function

        ''' <summary>Non-zero when the text matches the wildcard pattern (* and ?), ignoring case.</summary>
        Public Shared Function YSUtil_Compare(ByVal text As String, ByVal pattern As String) As Integer
            If pattern <> "" AndAlso CompilerServices.LikeOperator.LikeString(text, pattern, CompareMethod.Text) Then Return 1
            Return 0
        End Function

        ''' <summary>The Outlook class name of an item, or of the item a Redemption wrapper holds.</summary>
        Public Shared Function OutlookTypeName(ByVal item As Object) As String
            If TypeOf item Is Redemption.SafeMailItem Then item = item.Item
            Dim name As String = TypeName(item)
            If TypeOf item Is Outlook.OutlookItem Then name = name.Substring(0, name.Length - "Class".Length)
            Return name
        End Function
    End Class

    ''' <summary>The suite's log: one line a message, appended to a file in the temporary folder.</summary>
    Public Class CLog
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal isError As Boolean)
            File.AppendAllText(Path.Combine(Path.GetTempPath(), section & ".log"),
                               Now.ToString("s") & If(isError, " ERROR ", " ") & functionName & ": " & message & Environment.NewLine)
        End Sub
    End Class

    Public Class CFolder
        Public Property Name As String
        Public Property EntryId As String
        Public Property StoreId As String
    End Class

    Public Class CEditorFormat
        ''' <summary>"HTML", "RTF" or "TEXT", from the item's body format.</summary>
        Public Function GetEditorFormat(ByVal item As Object) As String
            Select Case CInt(item.BodyFormat)
                Case Outlook.OlBodyFormat.olFormatHTML
                    Return "HTML"
                Case Outlook.OlBodyFormat.olFormatRichText
                    Return "RTF"
                Case Else
                    Return "TEXT"
            End Select
        End Function
    End Class

    ''' <summary>The attachments a user sees on an item, counted from 0.</summary>
    Public Class CRealAttachments
        Private m_item As Object

        Public Property Section As String
        Public Property olApp As Object

        Public Function Count(ByVal item As Object) As Integer
            m_item = item
            Return item.Attachments.Count
        End Function

        Public Function OutlookAttachment(ByVal index As Integer) As Outlook.Attachment
            Return m_item.Attachments.Item(index + 1)
        End Function
    End Class

    Public Class CExtendedMAPIProperties
        Public Function GetSMTPAddress(ByVal entry As Object) As String
            Return entry.Address
        End Function

        Public Function GetSenderEmailAddress(ByVal item As Object) As String
            Return item.SenderEmailAddress
        End Function
    End Class
End Namespace
