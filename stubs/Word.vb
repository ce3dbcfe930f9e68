' Stand-in for Microsoft.Office.Interop.Word, Outlook's body editor (Inspector.WordEditor).
' A Document is a view over an open item's plain-text body: paragraphs end with a carriage
' return, as in Word, and every edit is written back to the item's Body at once.
Namespace Microsoft.Office.Interop.Word

    Public Class Document
        Private ReadOnly m_item As Outlook.OutlookItem
        Private ReadOnly m_application As Application

        Friend Sub New(ByVal item As Outlook.OutlookItem)
            m_item = item
            m_application = New Application(Me)
        End Sub

        ''' <summary>The whole text, paragraphs ended by a carriage return, the last one too.</summary>
        Friend Property Text As String
            Get
                Return m_item.Body.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr) & vbCr
            End Get
            Set(ByVal value As String)
                If value.EndsWith(vbCr) Then value = value.Substring(0, value.Length - 1)
                m_item.Body = value.Replace(vbCr, vbCrLf)
            End Set
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            Dim length As Integer = Text.Length
            Return New Range(Me, If(Start Is Nothing, 0, CInt(Start)), If([End] Is Nothing, length, CInt([End])))
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return Range()
            End Get
        End Property

        Public ReadOnly Property Characters As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return m_application
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document, ByVal start As Integer, ByVal [end] As Integer)
            m_doc = doc
            Me.Start = start
            Me.End = [end]
        End Sub

        Public Property Start As Integer
        Public Property [End] As Integer

        Public Property Text As String
            Get
                Return m_doc.Text.Substring(Start, [End] - Start)
            End Get
            Set(ByVal value As String)
                Dim t As String = m_doc.Text
                m_doc.Text = t.Substring(0, Start) & value & t.Substring([End])
                [End] = Start + value.Length
            End Set
        End Property

        ''' <summary>Adds a paragraph mark after the range, which grows to take it in.</summary>
        Public Sub InsertParagraphAfter()
            m_doc.Text = m_doc.Text.Insert([End], vbCr)
            [End] += 1
        End Sub

        ''' <summary>Adds a paragraph mark before the range, which grows to take it in.</summary>
        Public Sub InsertParagraphBefore()
            m_doc.Text = m_doc.Text.Insert(Start, vbCr)
            [End] += 1
        End Sub

        Public Sub [Select]()
            m_doc.Application.Selection.SetRange(Start, [End])
        End Sub

        ''' <summary>Collapses the range to its start.</summary>
        Public Sub Collapse(Optional ByVal Direction As Object = Nothing)
            ' Direction is ignored, so the range always collapses to its start. In Word,
            ' wdCollapseEnd collapses it to its end.
            [End] = Start
        End Sub
    End Class

    Public Class Selection
        Private ReadOnly m_doc As Document
        Private m_start, m_end As Integer

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Friend Sub SetRange(ByVal start As Integer, ByVal [end] As Integer)
            m_start = start
            m_end = [end]
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return New Range(m_doc, m_start, m_end)
            End Get
        End Property

        ''' <summary>Collapses the selection to its start.</summary>
        Public Sub Collapse(Optional ByVal Direction As Object = Nothing)
            ' Direction is ignored, so the selection always collapses to its start. In Word,
            ' wdCollapseEnd collapses it to its end.
            m_end = m_start
        End Sub
    End Class

    Public Class Application
        Public ReadOnly Property Selection As Selection

        Friend Sub New(ByVal doc As Document)
            Selection = New Selection(doc)
        End Sub
    End Class

    Public Class Characters
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public ReadOnly Property Last As Range
            Get
                Dim length As Integer = m_doc.Text.Length
                Return New Range(m_doc, length - 1, length)
            End Get
        End Property
    End Class

    Public Class Paragraph
        Public ReadOnly Property Range As Range

        Friend Sub New(ByVal range As Range)
            Me.Range = range
        End Sub
    End Class

    Public Class Paragraphs
        Private ReadOnly m_doc As Document

        Friend Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_doc.Text.Count(Function(c) c = vbCr)
            End Get
        End Property

        ''' <summary>Paragraph 1 is the first, as in Word.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
            Get
                If Index < 1 OrElse Index > Count Then Throw New ArgumentOutOfRangeException("Index", "The requested member of the collection does not exist.")
                Dim t As String = m_doc.Text, start As Integer = 0
                For i As Integer = 1 To Index - 1
                    start = t.IndexOf(vbCr, start) + 1
                Next
                Return New Paragraph(New Range(m_doc, start, t.IndexOf(vbCr, start) + 1))
            End Get
        End Property
    End Class

End Namespace
