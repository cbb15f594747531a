' Stand-in for DevExpress's WinForms controls (XtraRichEdit), built on System.Windows.Forms.
' The control is a RichTextBox; a syntax highlight service colours the document's text ranges.
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Services

Namespace DevExpress.XtraRichEdit
    Public Enum RichEditViewType
        PrintLayout
        Draft
        Simple
    End Enum

    Public Enum DocumentLayoutUnit
        Document
        Pixel
    End Enum

    Public Enum RichEditRulerVisibility
        [Auto]
        Visible
        Hidden
    End Enum

    Public Class RulerOptions
        ''' <summary>
        ''' Visibility is ignored here, as this stub draws no ruler; in DevExpress it shows or hides
        ''' the control's horizontal ruler.
        ''' </summary>
        Public Property Visibility As RichEditRulerVisibility
    End Class

    Public Class SearchOptions
        Public Property RegExResultMaxGuaranteedLength As Integer = 128
    End Class

    Public Class RichEditControlOptions
        Public ReadOnly Property HorizontalRuler As New RulerOptions
        Public ReadOnly Property Search As New SearchOptions
    End Class

    Public Class RichEditControl
        Inherits UserControl
        Private ReadOnly m_Box As New RichTextBox With {.Dock = DockStyle.Fill, .AcceptsTab = True, .WordWrap = False}
        Private ReadOnly m_Services As New Dictionary(Of Type, Object)
        Private m_Highlighting As Boolean

        Public Sub New()
            Controls.Add(m_Box)
            Document = New Document(m_Box)
            AddHandler m_Box.TextChanged, AddressOf Box_TextChanged
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Options As New RichEditControlOptions
        ''' <summary>
        ''' ActiveViewType and LayoutUnit are only stored in this stub, which always shows one plain
        ''' text box; the real control switches its view and its measuring units by them.
        ''' </summary>
        Public Property ActiveViewType As RichEditViewType
        Public Property LayoutUnit As DocumentLayoutUnit

        Public Overrides Property Text As String
            Get
                Return m_Box.Text
            End Get
            Set(value As String)
                m_Box.Text = value
            End Set
        End Property

        Public Sub ReplaceService(Of T)(newService As T)
            m_Services(GetType(T)) = newService
            Box_TextChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub Box_TextChanged(sender As Object, e As EventArgs)
            If m_Highlighting Then Return
            Dim svc As Object = Nothing
            If Not m_Services.TryGetValue(GetType(ISyntaxHighlightService), svc) Then Return
            m_Highlighting = True
            Try
                CType(svc, ISyntaxHighlightService).Execute()
            Finally
                m_Highlighting = False
            End Try
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit.Services
    Public Interface ISyntaxHighlightService
        Sub Execute()
        Sub ForceExecute()
    End Interface
End Namespace

Namespace DevExpress.XtraRichEdit.API.Native
    Public Class CharacterProperties
        Private ReadOnly m_Box As RichTextBox
        Friend Sub New(box As RichTextBox)
            m_Box = box
        End Sub
        Public Property FontName As String
            Get
                Return m_Box.Font.Name
            End Get
            Set(value As String)
                m_Box.Font = New Font(value, m_Box.Font.Size)
            End Set
        End Property
    End Class

    Public Class SectionPage
        ''' <summary>
        ''' Width is stored but nothing reads it in this stub; in DevExpress it sets the page width
        ''' of the section.
        ''' </summary>
        Public Property Width As Single
    End Class

    Public Class Section
        Public ReadOnly Property Page As New SectionPage
    End Class

    Public Class SectionCollection
        Inherits List(Of Section)
    End Class

    Public Class SyntaxHighlightProperties
        Public Property ForeColor As Color?
    End Class

    ''' <summary>A range of the document's text and the colour it is shown in.</summary>
    Public Class SyntaxHighlightToken
        Public Sub New(start As Integer, length As Integer, properties As SyntaxHighlightProperties)
            Me.Start = start
            Me.Length = length
            Me.Properties = properties
        End Sub
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property Properties As SyntaxHighlightProperties
    End Class

    ''' <summary>The text of a rich-edit control.</summary>
    Public Class Document
        Private ReadOnly m_Box As RichTextBox
        Friend Sub New(box As RichTextBox)
            m_Box = box
            DefaultCharacterProperties = New CharacterProperties(box)
            Sections.Add(New Section)
        End Sub
        Public ReadOnly Property Sections As New SectionCollection
        Public ReadOnly Property DefaultCharacterProperties As CharacterProperties

        Public ReadOnly Property Text As String
            Get
                Return m_Box.Text
            End Get
        End Property

        ''' <summary>Colours the text: the tokens' ranges in their colours, the rest in the default colour.</summary>
        Public Sub ApplySyntaxHighlight(tokens As List(Of SyntaxHighlightToken))
            Dim selStart = m_Box.SelectionStart, selLength = m_Box.SelectionLength
            m_Box.SelectAll()
            m_Box.SelectionColor = m_Box.ForeColor
            For Each t In tokens
                If t.Properties.ForeColor.HasValue AndAlso t.Start + t.Length <= m_Box.TextLength Then
                    m_Box.Select(t.Start, t.Length)
                    m_Box.SelectionColor = t.Properties.ForeColor.Value
                End If
            Next
            m_Box.Select(selStart, selLength)
        End Sub

    End Class
End Namespace
