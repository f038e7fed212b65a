' Stand-in for the Redemption library (registered under the ProgIds SSOutlook.*): a safe wrapper
' that reads and writes the members of the Outlook item it holds, the sender's address entry, a
' session that finds the stand-in Outlook's folders by path, and the clean-up of its sessions.
Option Strict Off

Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    ''' <summary>Reads and writes the members of the item it holds, as Redemption passes them through.</summary>
    <ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        Public Property Item As Object

        Public ReadOnly Property Attachments As Object
            Get
                Return Item.Attachments
            End Get
        End Property

        Public Property BodyFormat As Object
            Get
                Return Item.BodyFormat
            End Get
            Set(ByVal value As Object)
                Item.BodyFormat = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return Item.Body
            End Get
            Set(ByVal value As String)
                Item.Body = value
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return Item.HTMLBody
            End Get
            Set(ByVal value As String)
                Item.HTMLBody = value
            End Set
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return Item.Subject
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Item.SenderName
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return Item.SenderEmailAddress
            End Get
        End Property

        ''' <summary>The sender's address entry, Nothing when the item has no sender address.</summary>
        Public ReadOnly Property Sender As AddressEntry
            Get
                If Item.SenderEmailAddress = "" Then Return Nothing
                Return New AddressEntry With {.Name = Item.SenderName, .Address = Item.SenderEmailAddress}
            End Get
        End Property

        Public ReadOnly Property Application As Object
            Get
                Return Item.Application
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return Item.ReceivedTime
            End Get
        End Property

        Public ReadOnly Property CreationTime As Date
            Get
                Return Item.CreationTime
            End Get
        End Property

        Public Sub Save()
            Item.Save()
        End Sub
    End Class

    Public Class AddressEntry
        Public Property Name As String
        Public Property Address As String
        ''' <summary>The stand-in knows Internet addresses only.</summary>
        Public ReadOnly Property Type As String = "SMTP"
    End Class

    ''' <summary>A MAPI session over the Outlook session it is handed in MAPIOBJECT.</summary>
    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Friend Shared ReadOnly Open As New List(Of RDOSession)

        Public Sub New()
            Open.Add(Me)
        End Sub

        Public Property MAPIOBJECT As Object

        ''' <summary>The folder at a path such as \\Mailbox - Name\Inbox, Nothing when there is none.</summary>
        Public Function GetFolderFromPath(ByVal Path As String) As RDOFolder
            If MAPIOBJECT Is Nothing Then Throw New COMException("The session is not logged on.")
            For Each one As Outlook.MAPIFolder In CType(MAPIOBJECT, Outlook.NameSpace).Folders
                If String.Equals(one.FolderPath, Path, StringComparison.OrdinalIgnoreCase) Then
                    Return New RDOFolder With {.EntryID = one.EntryID, .StoreID = one.StoreID}
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class RDOFolder
        Public Property EntryID As String
        Public Property StoreID As String
    End Class

    <ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>Logs off every session and lets go of the MAPI objects they were handed.</summary>
        Public Sub Cleanup()
            For Each session As RDOSession In RDOSession.Open
                session.MAPIOBJECT = Nothing
            Next
            RDOSession.Open.Clear()
        End Sub
    End Class
End Namespace
