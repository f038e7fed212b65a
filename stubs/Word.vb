' Stand-in for Microsoft Word's object model as Outlook's item editor (Inspector.WordEditor): a
' document of paragraphs over the item's plain body, each edit written back to the item.
Option Strict Off

Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Word

    Public Class Document
        Private ReadOnly m_item As Outlook._Item

        Friend Sub New(ByVal item As Outlook._Item)
            m_item = item
            Application = New Application(Me)
        End Sub

        Public ReadOnly Property Application As Application

        ''' <summary>The text as Word holds it: each paragraph, the last one too, ends with a carriage return.</summary>
        Friend Property Text As String
            Get
                Dim body As String = m_item.Body.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
                If Not body.EndsWith(vbCr) Then body &= vbCr
                Return body
            End Get
            Set(ByVal value As String)
                If value.EndsWith(vbCr) Then value = value.Substring(0, value.Length - 1)
                m_item.Body = value.Replace(vbCr, vbCrLf)
            End Set
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Return New Range(Me, CInt(If(Start, 0)), CInt(If([End], Text.Length)))
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return Range()
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property
    End Class

    ''' <summary>Word as the editor of one document.</summary>
    Public Class Application
        Friend Sub New(ByVal doc As Document)
            Selection = New Selection(doc)
        End Sub

        Public ReadOnly Property Selection As Selection
    End Class

    ''' <summary>The cursor, or the selected text; it starts at the top of the document.</summary>
    Public Class Selection
        Private ReadOnly m_doc As Document
        Private m_start As Integer
        Private m_end As Integer

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        ''' <summary>Types the text in place of the selection and leaves the cursor after it.</summary>
        Public Sub TypeText(ByVal Text As String)
            Dim whole As String = m_doc.Text
            m_doc.Text = whole.Substring(0, m_start) & Text & whole.Substring(m_end)
            m_start += Text.Length
            m_end = m_start
        End Sub
    End Class

    Public Class Paragraphs
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_doc.Text.Split(vbCr).Length - 1
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
            Get
                If Index < 1 Or Index > Count Then Throw New COMException("The requested member of the collection does not exist.")
                Dim start As Integer = 0
                For i As Integer = 2 To Index
                    start = m_doc.Text.IndexOf(vbCr, start) + 1
                Next
                Return New Paragraph(New Range(m_doc, start, m_doc.Text.IndexOf(vbCr, start) + 1))
            End Get
        End Property
    End Class

    Public Class Paragraph
        Friend Sub New(ByVal range As Range)
            Me.Range = range
        End Sub

        Public ReadOnly Property Range As Range
    End Class

    ''' <summary>A span of the document; inserting at its edges widens it, as in Word.</summary>
    Public Class Range
        Private ReadOnly m_doc As Document
        Private ReadOnly m_start As Integer
        Private m_end As Integer

        Friend Sub New(ByVal doc As Document, ByVal start As Integer, ByVal [end] As Integer)
            m_doc = doc
            m_start = start
            m_end = [end]
        End Sub

        Public Property Text As String
            Get
                Return m_doc.Text.Substring(m_start, m_end - m_start)
            End Get
            Set(ByVal value As String)
                Splice(m_start, m_end - m_start, value)
                m_end = m_start + value.Length
            End Set
        End Property

        Public Sub InsertParagraphBefore()
            Splice(m_start, 0, vbCr)
            m_end += 1
        End Sub

        Public Sub InsertParagraphAfter()
            InsertAfter(vbCr)
        End Sub

        Public Sub InsertAfter(ByVal Text As String)
            Splice(m_end, 0, Text)
            m_end += Text.Length
        End Sub

        Private Sub Splice(ByVal at As Integer, ByVal length As Integer, ByVal inserted As String)
            Dim whole As String = m_doc.Text
            m_doc.Text = whole.Substring(0, at) & inserted & whole.Substring(at + length)
        End Sub
    End Class
End Namespace
