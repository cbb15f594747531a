' Stand-in for DevExpress's WinForms controls (XtraEditors, XtraWaitForm), built on System.Windows.Forms.
Namespace DevExpress.XtraEditors

    ''' <summary>Icon settings of a form: Icon and Image set the form's icon, ShowIcon shows it.</summary>
    Public Class FormIconOptions
        Private ReadOnly m_Form As Form
        Private m_Image As Image
        Friend Sub New(f As Form)
            m_Form = f
        End Sub
        Public Property Icon As Icon
            Get
                Return m_Form.Icon
            End Get
            Set(value As Icon)
                If value IsNot Nothing Then m_Form.Icon = value
            End Set
        End Property
        Public Property ShowIcon As Boolean
            Get
                Return m_Form.ShowIcon
            End Get
            Set(value As Boolean)
                m_Form.ShowIcon = value
            End Set
        End Property
        Public Property Image As Image
            Get
                Return m_Image
            End Get
            Set(value As Image)
                m_Image = value
                If value Is Nothing Then Return
                Try
                    m_Form.Icon = Drawing.Icon.FromHandle(New Bitmap(value, 16, 16).GetHicon())
                Catch
                End Try
            End Set
        End Property
    End Class

    Public Class XtraForm
        Inherits Form
        Private ReadOnly m_IconOptions As FormIconOptions
        Public Sub New()
            m_IconOptions = New FormIconOptions(Me)
        End Sub
        Public ReadOnly Property IconOptions As FormIconOptions
            Get
                Return m_IconOptions
            End Get
        End Property
    End Class

    Public Class SimpleButton
        Inherits Button
        ''' <summary>The caption is drawn on one line, also where the button is too low for the standard padding.</summary>
        Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
            MyBase.OnPaint(pevent)
            If ClientSize.Height >= Font.Height + 10 Then Return
            TextRenderer.DrawText(pevent.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText),
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        End Sub
    End Class

    Public Class LabelControl
        Inherits Label
        Public Sub New()
            AutoSize = True
        End Sub
    End Class

    ''' <summary>File dialog component; the program sets its file name and shows the plain OpenFileDialog instead.</summary>
    Public Class XtraOpenFileDialog
        Inherits Component
        Public Property FileName As String = ""
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraWaitForm
    ''' <summary>
    ''' UseBackColor is only stored here, and ProgressPanel applies Appearance.BackColor whether it
    ''' is set or not. In DevExpress, the appearance's BackColor takes effect only when UseBackColor
    ''' is true.
    ''' </summary>
    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
    End Class

    Public Class PanelAppearance
        Private ReadOnly m_Owner As Control
        Friend Sub New(owner As Control)
            m_Owner = owner
        End Sub
        Public ReadOnly Property Options As New AppearanceOptions
        Public Property BackColor As Color
            Get
                Return m_Owner.BackColor
            End Get
            Set(value As Color)
                m_Owner.BackColor = value
            End Set
        End Property
    End Class

    ''' <summary>Shows a bold caption (headline) above a description.</summary>
    Public Class ProgressPanel
        Inherits Control
        Private ReadOnly m_Caption As New Label With {.Dock = DockStyle.Top, .Height = 24, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold), .BackColor = Color.Transparent}
        Private ReadOnly m_Description As New Label With {.Dock = DockStyle.Fill, .BackColor = Color.Transparent}
        ''' <summary>
        ''' Only the caption and description labels are built. There is no animated wait indicator
        ''' as in the DevExpress ProgressPanel.
        ''' </summary>
        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            Appearance = New PanelAppearance(Me)
            Controls.Add(m_Description)
            Controls.Add(m_Caption)
        End Sub
        Public ReadOnly Property Appearance As PanelAppearance
        Public Property Caption As String
            Get
                Return m_Caption.Text
            End Get
            Set(value As String)
                m_Caption.Text = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return m_Description.Text
            End Get
            Set(value As String)
                m_Description.Text = value
            End Set
        End Property
    End Class
End Namespace
