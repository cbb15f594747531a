' Stand-in for DevExpress's WinForms controls (DevExpress.Utils), built on System.Windows.Forms.
Namespace DevExpress.Utils

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    ''' <summary>How a value is turned into display text.</summary>
    Public Class FormatInfo
        Public Property FormatType As FormatType = FormatType.None
        Public Property FormatString As String = ""

        Public Function GetDisplayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If FormatType <> FormatType.None AndAlso FormatString <> "" Then
                Try
                    If FormatString.Contains("{0") Then Return String.Format(FormatString, value)
                    Return String.Format("{0:" & FormatString & "}", value)
                Catch ex As FormatException
                End Try
            End If
            If TypeOf value Is Date Then
                Dim d = CDate(value)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToShortDateString(), d.ToString())
            End If
            Return Convert.ToString(value)
        End Function
    End Class

    Public Class OptionsColumnLayout
        Public Property AddNewColumns As Boolean = True
        Public Property RemoveOldColumns As Boolean = True
    End Class

    Public Class OptionsLayoutGrid
        Public ReadOnly Property Columns As New OptionsColumnLayout
    End Class

    Public Class ToolTipControlInfo
        Public Sub New(obj As Object, text As String)
            Me.Object = obj
            Me.Text = text
        End Sub
        Public ReadOnly Property [Object] As Object
        Public ReadOnly Property Text As String
    End Class

    Public Class ToolTipControllerGetActiveObjectInfoEventArgs
        Inherits EventArgs
        Public Sub New(control As Control, position As Point)
            SelectedControl = control
            ControlMousePosition = position
        End Sub
        Public ReadOnly Property SelectedControl As Control
        Public ReadOnly Property ControlMousePosition As Point
        Public Property Info As ToolTipControlInfo
    End Class

    Public Delegate Sub ToolTipControllerGetActiveObjectInfoEventHandler(sender As Object, e As ToolTipControllerGetActiveObjectInfoEventArgs)

    ''' <summary>
    ''' Asks its handler, while the mouse moves over an attached control, which text to show, and
    ''' shows that text as a tooltip.
    ''' </summary>
    Public Class ToolTipController
        Inherits Component
        Private ReadOnly m_Tip As New ToolTip
        Private m_Shown As String
        Public Event GetActiveObjectInfo As ToolTipControllerGetActiveObjectInfoEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        ''' <summary>Called by an attached control; host is the control that shows the tip.</summary>
        Friend Sub ProcessMouseMove(control As Control, position As Point, host As Control, hostPosition As Point)
            Dim e As New ToolTipControllerGetActiveObjectInfoEventArgs(control, position)
            RaiseEvent GetActiveObjectInfo(Me, e)
            Dim text = If(e.Info Is Nothing, Nothing, e.Info.Text)
            If text = m_Shown Then Return
            m_Shown = text
            If String.IsNullOrEmpty(text) Then
                m_Tip.Hide(host)
            Else
                m_Tip.Show(text, host, hostPosition.X + 12, hostPosition.Y + 18)
            End If
        End Sub
    End Class
End Namespace

Namespace DevExpress.Utils.Drawing
    ''' <summary>Painting state of an element.</summary>
    Public Enum ObjectState
        Normal
        Hot
        Pressed
    End Enum
End Namespace

Namespace DevExpress.Office.Utils
    Public NotInheritable Class Units
        Private Sub New()
        End Sub
        ''' <summary>Inches to documents (1/300 inch).</summary>
        Public Shared Function InchesToDocumentsF(value As Single) As Single
            Return value * 300.0F
        End Function
    End Class
End Namespace
