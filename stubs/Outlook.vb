' Stand-in for Microsoft Outlook's object model. Outlook, the host program, is not here: this is a
' plain in-memory profile with one store (Inbox, Sent Items, Deleted Items, Outbox, Drafts), its
' items and attachments, one explorer and the inspectors, with the members that the module and the
' engine stand-in call, and the user's actions (select, open, reply, forward, send, close) that the
' host performs. Late-bound reads of BodyFormat give the number, as they do through COM.
Option Strict Off

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlSaveAsType
        olTXT = 0
        olRTF = 1
        olMSG = 3
        olHTML = 5
    End Enum

    ''' <summary>The events every item type raises.</summary>
    Public Interface ItemEvents_10_Event
        Event Forward(ByVal Forward As Object, ByRef Cancel As Boolean)
        Event Reply(ByVal Response As Object, ByRef Cancel As Boolean)
        Event ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean)
        Event Send(ByRef Cancel As Boolean)
        Event Write(ByRef Cancel As Boolean)
        Event Close(ByRef Cancel As Boolean)
    End Interface

    ''' <summary>The members the module calls on a typed item.</summary>
    Public Interface _Item
        ReadOnly Property EntryID As String
        Property Subject As String
        Property Body As String
        ReadOnly Property ReceivedTime As Date
        ReadOnly Property GetInspector As Inspector
        Sub Save()
        Sub Display()
        Function Forward() As Object
        Function Reply() As Object
        Function ReplyAll() As Object
    End Interface

    ' As in Outlook's interop types, each item interface names its class, so that a WithEvents
    ' field of it finds both the method Forward and the event Forward.
    <CoClass(GetType(MailItemClass))>
    Public Interface MailItem
        Inherits _Item, ItemEvents_10_Event
    End Interface

    <CoClass(GetType(PostItemClass))>
    Public Interface PostItem
        Inherits _Item, ItemEvents_10_Event
    End Interface

    <CoClass(GetType(MeetingItemClass))>
    Public Interface MeetingItem
        Inherits _Item, ItemEvents_10_Event
    End Interface

    <CoClass(GetType(ReportItemClass))>
    Public Interface ReportItem
        Inherits _Item, ItemEvents_10_Event
    End Interface

    Public Class MailItemClass
        Inherits OutlookItem
        Implements MailItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
    End Class

    Public Class PostItemClass
        Inherits OutlookItem
        Implements PostItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
    End Class

    Public Class MeetingItemClass
        Inherits OutlookItem
        Implements MeetingItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
    End Class

    Public Class ReportItemClass
        Inherits OutlookItem
        Implements ReportItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
    End Class

    ''' <summary>An item that keeps a program's private data in a folder.</summary>
    Public Class StorageItemClass
        Inherits OutlookItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
    End Class

    ''' <summary>
    ''' What all item types share. Body, HTMLBody and RTFBody stay in step: an HTML item keeps its
    ''' HTML, the others their text, and each of the three is rendered from that on reading.
    ''' </summary>
    Public MustInherit Class OutlookItem
        Implements _Item, ItemEvents_10_Event

        Public Event ItemForward(ByVal Forward As Object, ByRef Cancel As Boolean) Implements ItemEvents_10_Event.Forward
        Public Event ItemReply(ByVal Response As Object, ByRef Cancel As Boolean) Implements ItemEvents_10_Event.Reply
        Public Event ItemReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Implements ItemEvents_10_Event.ReplyAll
        Public Event ItemSend(ByRef Cancel As Boolean) Implements ItemEvents_10_Event.Send
        Public Event ItemWrite(ByRef Cancel As Boolean) Implements ItemEvents_10_Event.Write
        Public Event ItemClose(ByRef Cancel As Boolean) Implements ItemEvents_10_Event.Close

        Private ReadOnly m_app As Application
        Private m_format As Integer = OlBodyFormat.olFormatPlain
        Private m_text As String = ""
        Private m_html As String = ""
        Private m_subject As String = ""
        Private m_saved As Boolean
        Friend m_entryId As String = ""
        Friend m_receivedTime As Date
        Friend m_inspector As Inspector
        Friend Folder As MAPIFolder

        Protected Sub New(ByVal app As Application)
            m_app = app
            CreationTime = Now
            Attachments = New Attachments(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return m_app
            End Get
        End Property

        ''' <summary>The folder that holds the item, Nothing while it is new.</summary>
        Public ReadOnly Property Parent As MAPIFolder
            Get
                Return Folder
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_app.GetNamespace("MAPI")
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements _Item.EntryID
            Get
                Return m_entryId
            End Get
        End Property

        Public Property Subject As String Implements _Item.Subject
            Get
                Return m_subject
            End Get
            Set(ByVal value As String)
                m_subject = value
                m_saved = False
            End Set
        End Property

        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property UnRead As Boolean
        Public ReadOnly Property CreationTime As Date
        Public ReadOnly Property Attachments As Attachments

        Public ReadOnly Property ReceivedTime As Date Implements _Item.ReceivedTime
            Get
                Return m_receivedTime
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return m_saved
            End Get
        End Property

        ''' <summary>Changing the format converts the body, as Outlook does.</summary>
        Public Property BodyFormat As Integer
            Get
                Return m_format
            End Get
            Set(ByVal value As Integer)
                If value = OlBodyFormat.olFormatHTML And m_format <> OlBodyFormat.olFormatHTML Then
                    m_html = TextToHtml(m_text)
                ElseIf value <> OlBodyFormat.olFormatHTML And m_format = OlBodyFormat.olFormatHTML Then
                    m_text = HtmlToText(m_html)
                End If
                m_format = value
                m_saved = False
            End Set
        End Property

        Public Property Body As String Implements _Item.Body
            Get
                If m_format = OlBodyFormat.olFormatHTML Then Return HtmlToText(m_html)
                Return m_text
            End Get
            Set(ByVal value As String)
                If m_format = OlBodyFormat.olFormatHTML Then m_html = TextToHtml(value) Else m_text = value
                m_saved = False
            End Set
        End Property

        ''' <summary>Setting it makes an HTML item.</summary>
        Public Property HTMLBody As String
            Get
                If m_format = OlBodyFormat.olFormatHTML Then Return m_html
                Return TextToHtml(m_text)
            End Get
            Set(ByVal value As String)
                m_html = value
                m_format = OlBodyFormat.olFormatHTML
                m_saved = False
            End Set
        End Property

        ''' <summary>Setting it makes a rich-text item.</summary>
        Public Property RTFBody As String
            Get
                Return "{\rtf1\ansi " & Body.Replace(vbCrLf, "\par" & vbCrLf) & "}"
            End Get
            Set(ByVal value As String)
                Dim text As String = Regex.Replace(value, "^\{\\rtf1\\ansi |\}$", "")
                m_text = text.Replace("\par" & vbCrLf, vbCrLf).Replace("\par", vbCrLf)
                m_format = OlBodyFormat.olFormatRichText
                m_saved = False
            End Set
        End Property

        Friend Sub Changed()
            m_saved = False
        End Sub

        ''' <summary>Raises Write; a new item is stored in Drafts and so gets its EntryID.</summary>
        Public Sub Save() Implements _Item.Save
            If Cancelled(ItemWriteEvent, Nothing) Then Return
            If Folder Is Nothing Then Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts).AddItem(Me)
            m_saved = True
        End Sub

        ''' <summary>Writes the item to a file: the body for text, HTML and RTF, else headers and body.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            Select Case CInt(If(Type, OlSaveAsType.olMSG))
                Case OlSaveAsType.olTXT
                    File.WriteAllText(Path, Body)
                Case OlSaveAsType.olHTML
                    File.WriteAllText(Path, HTMLBody)
                Case OlSaveAsType.olRTF
                    File.WriteAllText(Path, RTFBody)
                Case Else
                    File.WriteAllText(Path, "From: " & SenderName & " <" & SenderEmailAddress & ">" & vbCrLf &
                                      "Subject: " & Subject & vbCrLf & "Date: " & ReceivedTime.ToString("R") & vbCrLf & vbCrLf & Body)
            End Select
        End Sub

        ''' <summary>Moves the item to Deleted Items, or removes it for good when it is there.</summary>
        Public Sub Delete()
            Dim deletedItems As MAPIFolder = Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            Dim from As MAPIFolder = Folder
            m_app.CloseInspectors(Me)
            If from IsNot Nothing Then from.RemoveItem(Me)
            If from IsNot Nothing AndAlso from IsNot deletedItems Then deletedItems.AddItem(Me)
        End Sub

        ''' <summary>Opens the item in an inspector.</summary>
        Public Sub Display() Implements _Item.Display
            GetInspector.Activate()
        End Sub

        ''' <summary>The item's one inspector, opened or not.</summary>
        Public ReadOnly Property GetInspector As Inspector Implements _Item.GetInspector
            Get
                If m_inspector Is Nothing Then m_inspector = New Inspector(m_app, Me)
                Return m_inspector
            End Get
        End Property

        Public Function Forward() As Object Implements _Item.Forward
            Return Respond("FW: ", True)
        End Function

        Public Function Reply() As Object Implements _Item.Reply
            Return Respond("RE: ", False)
        End Function

        Public Function ReplyAll() As Object Implements _Item.ReplyAll
            Return Respond("RE: ", False)
        End Function

        ''' <summary>A new item of this class that quotes this one; a forward keeps the attachments.</summary>
        Private Function Respond(ByVal prefix As String, ByVal withAttachments As Boolean) As OutlookItem
            Dim response As OutlookItem = CType(Activator.CreateInstance(Me.GetType(), m_app), OutlookItem)
            Dim header() As String = {"", "", "-----Original Message-----", "From: " & SenderName, "Subject: " & Subject, ""}
            response.m_subject = prefix & Subject
            response.m_format = m_format
            If m_format = OlBodyFormat.olFormatHTML Then
                Dim inner As Match = Regex.Match(m_html, "<body[^>]*>(.*)</body>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                response.m_html = TextToHtml(String.Join(vbCrLf, header)).Replace("</body></html>", "") &
                                  If(inner.Success, inner.Groups(1).Value, m_html) & "</body></html>"
            Else
                response.m_text = String.Join(vbCrLf, header) & vbCrLf & m_text
            End If
            If withAttachments Then Attachments.CopyTo(response.Attachments)
            Return response
        End Function

        ''' <summary>
        ''' The user's click on Reply, Reply All or Forward: the item raises the event with the response
        ''' it built, and hands the response back unless a handler cancelled it.
        ''' </summary>
        Public Function UserRespond(ByVal action As String) As Object
            Dim response As Object
            Dim cancel As Boolean
            Select Case action
                Case "forward"
                    response = Forward()
                    cancel = Cancelled(ItemForwardEvent, response)
                Case "reply"
                    response = Reply()
                    cancel = Cancelled(ItemReplyEvent, response)
                Case Else
                    response = ReplyAll()
                    cancel = Cancelled(ItemReplyAllEvent, response)
            End Select
            If cancel Then Return Nothing
            Return response
        End Function

        ''' <summary>The user's Send: unless cancelled, the mail leaves its inspector and lands in Sent Items.</summary>
        Public Function UserSend() As Boolean
            If Cancelled(ItemSendEvent, Nothing) Then Return False
            m_app.CloseInspectors(Me)
            If Folder IsNot Nothing Then Folder.RemoveItem(Me)
            m_receivedTime = Now
            SenderName = m_app.UserName
            Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).AddItem(Me)
            Return True
        End Function

        ''' <summary>The user's Close of the item's inspector, unless cancelled.</summary>
        Public Function UserClose() As Boolean
            If Cancelled(ItemCloseEvent, Nothing) Then Return False
            m_app.CloseInspectors(Me)
            Return True
        End Function

        ''' <summary>
        ''' Raises an item event as Outlook does through COM: each add-in's handler in turn; one that
        ''' fails neither stops Outlook nor cancels anything.
        ''' </summary>
        Private Shared Function Cancelled(ByVal handlers As [Delegate], ByVal response As Object) As Boolean
            Dim cancel As Boolean = False
            If handlers Is Nothing Then Return False
            For Each handler As [Delegate] In handlers.GetInvocationList()
                Dim args As Object() = If(response Is Nothing, {CObj(cancel)}, {response, cancel})
                Try
                    handler.DynamicInvoke(args)
                    cancel = CBool(args(args.Length - 1))
                Catch ex As System.Reflection.TargetInvocationException
                    Console.Error.WriteLine("Outlook: an add-in's " & handler.Method.Name & " failed: " & ex.InnerException.Message)
                End Try
            Next
            Return cancel
        End Function

        ''' <summary>
        ''' How Outlook renders HTML as plain text: a paragraph or line break ends a line, a link shows
        ''' as its address in angle brackets, other tags are dropped.
        ''' </summary>
        Private Shared Function HtmlToText(ByVal html As String) As String
            Dim text As String = Regex.Replace(html, "</p>|<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<a\s+href=""([^""]*)""[^>]*>.*?</a>", ChrW(1) & "$1" & ChrW(2), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "<[^>]*>", "")
            Return text.Replace(ChrW(1), "<").Replace(ChrW(2), ">").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&amp;", "&")
        End Function

        ''' <summary>Each line becomes a paragraph; an address in angle brackets becomes a link again.</summary>
        Private Shared Function TextToHtml(ByVal text As String) As String
            Dim html As New System.Text.StringBuilder("<html><body>")
            For Each line As String In text.Replace(vbCrLf, vbLf).Split(vbLf)
                line = line.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
                html.Append("<p>" & Regex.Replace(line, "&lt;(\w+:[^&]*)&gt;", "<a href=""$1"">$1</a>") & "</p>")
            Next
            Return html.Append("</body></html>").ToString()
        End Function
    End Class

    ''' <summary>An Outlook collection, counted from 1.</summary>
    Public Class OutlookCollection(Of T)
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As T
            Get
                Return List(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class Attachments
        Inherits OutlookCollection(Of Attachment)
        Private ReadOnly m_item As OutlookItem

        Friend Sub New(ByVal item As OutlookItem)
            m_item = item
        End Sub

        ''' <summary>Attaches a copy of the file.</summary>
        Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
            Dim added As New Attachment(Me, FileNameOf(CStr(Source)), File.ReadAllBytes(LocalPath(CStr(Source))))
            If DisplayName IsNot Nothing Then added.DisplayName = CStr(DisplayName)
            List.Add(added)
            m_item.Changed()
            Return added
        End Function

        Friend Sub Remove(ByVal attachment As Attachment)
            List.Remove(attachment)
            m_item.Changed()
        End Sub

        Friend Sub CopyTo(ByVal other As Attachments)
            For Each one As Attachment In List
                other.List.Add(New Attachment(other, one.FileName, one.Data) With {.DisplayName = one.DisplayName})
            Next
        End Sub
    End Class

    Public Class Attachment
        Private ReadOnly m_owner As Attachments
        Friend ReadOnly Data As Byte()

        Friend Sub New(ByVal owner As Attachments, ByVal fileName As String, ByVal data As Byte())
            m_owner = owner
            Me.FileName = fileName
            DisplayName = fileName
            Me.Data = data
        End Sub

        Public ReadOnly Property Type As OlAttachmentType = OlAttachmentType.olByValue
        Public ReadOnly Property FileName As String
        Public Property DisplayName As String

        Public ReadOnly Property Size As Integer
            Get
                Return Data.Length
            End Get
        End Property

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, Data)
        End Sub

        Public Sub Delete()
            m_owner.Remove(Me)
        End Sub
    End Class

    Public Class Application
        Public Event NewInspector(ByVal Inspector As Inspector)

        Private ReadOnly m_session As [NameSpace]
        Private ReadOnly m_explorer As Explorer
        Private ReadOnly m_open As New List(Of Inspector)

        ''' <summary>A profile whose one store is the user's mailbox.</summary>
        Public Sub New(ByVal userName As String)
            Me.UserName = userName
            m_session = New [NameSpace](Me, "Mailbox - " & userName)
            m_explorer = New Explorer()
            m_explorer.CurrentFolder = m_session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        End Sub

        Public ReadOnly Property UserName As String
        Public ReadOnly Property Version As String = "16.0.0.0"

        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return m_session
        End Function

        Public Function ActiveExplorer() As Explorer
            Return m_explorer
        End Function

        ''' <summary>The inspector opened or activated last, Nothing when none is open.</summary>
        Public Function ActiveInspector() As Inspector
            If m_open.Count = 0 Then Return Nothing
            Return m_open(m_open.Count - 1)
        End Function

        Friend Sub Activate(ByVal inspector As Inspector)
            If m_explorer.ActiveInlineResponse Is inspector.CurrentItem Then m_explorer.ActiveInlineResponse = Nothing
            If m_open.Remove(inspector) Then
                m_open.Add(inspector)
            Else
                m_open.Add(inspector)
                RaiseEvent NewInspector(inspector)
            End If
        End Sub

        Friend Sub CloseInspectors(ByVal item As OutlookItem)
            m_open.RemoveAll(Function(open) open.CurrentItem Is item)
            item.m_inspector = Nothing
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly m_folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Friend Sub New(ByVal app As Application, ByVal storeName As String)
            Dim storeId As String = ProfileId(storeName)
            Dim names As New Dictionary(Of OlDefaultFolders, String) From {
                {OlDefaultFolders.olFolderInbox, "Inbox"}, {OlDefaultFolders.olFolderSentMail, "Sent Items"},
                {OlDefaultFolders.olFolderDeletedItems, "Deleted Items"}, {OlDefaultFolders.olFolderOutbox, "Outbox"},
                {OlDefaultFolders.olFolderDrafts, "Drafts"}}
            For Each kind As OlDefaultFolders In names.Keys
                m_folders(kind) = New Folder(names(kind), "\\" & storeName & "\" & names(kind), storeId, ProfileId(storeName & "\" & names(kind)))
            Next
        End Sub

        ''' <summary>The session object that a MAPI library such as Redemption can be handed.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Folders As ICollection(Of MAPIFolder)
            Get
                Return m_folders.Values
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return m_folders(FolderType)
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
            For Each one As MAPIFolder In m_folders.Values
                If one.EntryID = EntryIDFolder And (EntryIDStore Is Nothing OrElse one.StoreID = CStr(EntryIDStore)) Then Return one
            Next
            Throw New COMException("The folder " & EntryIDFolder & " was not found.")
        End Function

        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            For Each one As MAPIFolder In m_folders.Values
                For Each item As OutlookItem In one.Items.List
                    If item.EntryID = EntryIDItem Then Return item
                Next
            Next
            Throw New COMException("The item " & EntryIDItem & " was not found.")
        End Function

        Friend Shared Function NewEntryId() As String
            Return "00000000" & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>The profile's stores and folders keep their ids from one start to the next.</summary>
        Private Shared Function ProfileId(ByVal name As String) As String
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return "00000000" & BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(name))).Replace("-", "")
            End Using
        End Function
    End Class

    Public Class MAPIFolder
        Friend Sub New(ByVal name As String, ByVal folderPath As String, ByVal storeId As String, ByVal entryId As String)
            Me.Name = name
            Me.FolderPath = folderPath
            Me.StoreID = storeId
            Me.EntryID = entryId
            Items = New Items()
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FolderPath As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property StoreID As String
        Public ReadOnly Property Items As Items

        ''' <summary>Puts an item into the folder, which raises the folder's ItemAdd.</summary>
        Friend Sub AddItem(ByVal item As OutlookItem)
            item.Folder = Me
            If item.m_entryId = "" Then item.m_entryId = [NameSpace].NewEntryId()
            Items.List.Add(item)
            Items.Added(item)
        End Sub

        Friend Sub RemoveItem(ByVal item As OutlookItem)
            Items.List.Remove(item)
            item.Folder = Nothing
        End Sub

        ''' <summary>A new mail arrives in the folder.</summary>
        Public Sub Deliver(ByVal item As OutlookItem)
            item.m_receivedTime = Now
            item.UnRead = True
            AddItem(item)
        End Sub
    End Class

    Public Class Folder
        Inherits MAPIFolder
        Friend Sub New(ByVal name As String, ByVal folderPath As String, ByVal storeId As String, ByVal entryId As String)
            MyBase.New(name, folderPath, storeId, entryId)
        End Sub
    End Class

    Public Class Items
        Inherits OutlookCollection(Of OutlookItem)
        Public Event ItemAdd(ByVal Item As Object)

        Friend Sub Added(ByVal item As OutlookItem)
            RaiseEvent ItemAdd(item)
        End Sub
    End Class

    Public Class Explorer
        Public Event SelectionChange()

        Public Property CurrentFolder As MAPIFolder
        Public ReadOnly Property Selection As New Selection
        ''' <summary>A reply or forward the user started in the reading pane.</summary>
        Public Property ActiveInlineResponse As Object

        ''' <summary>The user selects items of a folder.</summary>
        Public Sub SelectItems(ByVal folder As MAPIFolder, ByVal items As IEnumerable(Of Object))
            CurrentFolder = folder
            Selection.List.Clear()
            Selection.List.AddRange(items)
            ActiveInlineResponse = Nothing
            RaiseEvent SelectionChange()
        End Sub
    End Class

    Public Class Selection
        Inherits OutlookCollection(Of Object)
    End Class

    Public Class Inspector
        Private ReadOnly m_app As Application
        Private ReadOnly m_item As OutlookItem
        Private m_editor As Word.Document

        Friend Sub New(ByVal app As Application, ByVal item As OutlookItem)
            m_app = app
            m_item = item
        End Sub

        Public ReadOnly Property CurrentItem As Object
            Get
                Return m_item
            End Get
        End Property

        Public ReadOnly Property WordEditor As Object
            Get
                If m_editor Is Nothing Then m_editor = New Word.Document(m_item)
                Return m_editor
            End Get
        End Property

        ''' <summary>Shows the inspector, or brings it to the front.</summary>
        Public Sub Activate()
            m_app.Activate(Me)
        End Sub
    End Class

    ''' <summary>The Windows paths the module writes, on this machine.</summary>
    Friend Module LocalPaths
        ''' <summary>A file of that very name when there is one, else "\" read as the separator.</summary>
        Friend Function LocalPath(ByVal path As String) As String
            If File.Exists(path) Or Directory.Exists(path) Then Return path
            Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        Friend Function FileNameOf(ByVal path As String) As String
            Return path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Function
    End Module
End Namespace
