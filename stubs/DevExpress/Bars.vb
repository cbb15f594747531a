' Stand-in for DevExpress's WinForms controls (XtraBars and its Ribbon), built on System.Windows.Forms.
Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always
        Never
        OnlyInCustomizing
        OnlyInRuntime
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As BarItem
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    ''' <summary>
    ''' A command or text shown in a ribbon group or the status bar. Every link shows the item
    ''' through a control of its own, which follows Caption and Visibility.
    ''' </summary>
    Public Class BarItem
        Inherits Component
        Private m_Caption As String = ""
        Private m_Visibility As BarItemVisibility = BarItemVisibility.Always
        Private ReadOnly m_Views As New List(Of Control)
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Event ItemClick As ItemClickEventHandler

        Public Property Caption As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = If(value, "")
                For Each c In m_Views
                    c.Text = m_Caption
                Next
            End Set
        End Property

        Public Property Visibility As BarItemVisibility
            Get
                Return m_Visibility
            End Get
            Set(value As BarItemVisibility)
                m_Visibility = value
                For Each c In m_Views
                    c.Visible = IsShown
                Next
            End Set
        End Property

        Friend ReadOnly Property IsShown As Boolean
            Get
                ' OnlyInCustomizing counts as hidden, because this stub has no customization mode.
                ' In DevExpress such an item appears while the user customizes the bars.
                Return m_Visibility = BarItemVisibility.Always OrElse m_Visibility = BarItemVisibility.OnlyInRuntime
            End Get
        End Property

        Public Sub PerformClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub

        Protected Overridable Function NewView() As Control
            Dim b As New Button With {.AutoSize = True, .MinimumSize = New Size(80, 48), .FlatStyle = FlatStyle.Flat}
            AddHandler b.Click, Sub() PerformClick()
            Return b
        End Function

        Friend Function CreateView() As Control
            Dim c = NewView()
            c.Text = m_Caption
            c.Name = Name
            c.Visible = IsShown
            m_Views.Add(c)
            AddHandler c.Disposed, Sub() m_Views.Remove(c)
            Return c
        End Function
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    Public Class BarStaticItem
        Inherits BarItem
        Protected Overrides Function NewView() As Control
            Return New Label With {.AutoSize = True, .Padding = New Padding(4, 4, 12, 4)}
        End Function
    End Class

    ''' <summary>Items shown by a group or status bar, in the order they were added.</summary>
    Public Class BarItemLinkCollection
        Inherits List(Of BarItem)
        Private ReadOnly m_Changed As Action
        Friend Sub New(changed As Action)
            m_Changed = changed
        End Sub
        ''' <summary>
        ''' Only this Add re-lays out the owner. AddRange, Insert, Remove and Clear inherited from
        ''' List, or an Add made through a List(Of BarItem) reference, change the list without a
        ''' rebuild. DevExpress link collections update the display on every change.
        ''' </summary>
        Public Shadows Function Add(item As BarItem) As BarItem
            MyBase.Add(item)
            m_Changed()
            Return item
        End Function
    End Class

    Public Class BarItemCollection
        Inherits List(Of BarItem)
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon

    Public Class RibbonPageGroup
        Inherits Component
        Private m_Visible As Boolean = True
        Private m_Text As String = ""
        Friend Owner As RibbonControl
        Public Sub New()
            ItemLinks = New BarItemLinkCollection(Sub() Changed())
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public Property Name As String = ""
        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                Changed()
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
                Changed()
            End Set
        End Property
        Private Sub Changed()
            If Owner IsNot Nothing Then Owner.Rebuild()
        End Sub
    End Class

    Public Class RibbonPageGroupCollection
        Inherits List(Of RibbonPageGroup)
        Friend Page As RibbonPage
        Public Shadows Sub AddRange(groups As RibbonPageGroup())
            MyBase.AddRange(groups)
            Page.Changed()
        End Sub
        Public Shadows Sub Add(group As RibbonPageGroup)
            MyBase.Add(group)
            Page.Changed()
        End Sub
    End Class

    Public Class RibbonPage
        Inherits Component
        Private m_Text As String = ""
        Friend Owner As RibbonControl
        Public Sub New()
            Groups = New RibbonPageGroupCollection With {.Page = Me}
        End Sub
        Public ReadOnly Property Groups As RibbonPageGroupCollection
        Public Property Name As String = ""
        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value
                Changed()
            End Set
        End Property
        Friend Sub Changed()
            For Each g In Groups
                g.Owner = Owner
            Next
            If Owner IsNot Nothing Then Owner.Rebuild()
        End Sub
    End Class

    Public Class RibbonPageCollection
        Inherits List(Of RibbonPage)
        Friend Ribbon As RibbonControl
        Public Shadows Sub AddRange(pages As RibbonPage())
            MyBase.AddRange(pages)
            For Each p In pages
                p.Owner = Ribbon
                p.Changed()
            Next
        End Sub
        Public Shadows Sub Add(page As RibbonPage)
            AddRange({page})
        End Sub
    End Class

    Public Class ImagePaddingOptions
        Public Property ImagePadding As Padding
    End Class

    ''' <summary>
    ''' The ribbon: one tab per page; each visible group is a framed row of its items' controls.
    ''' </summary>
    Public Class RibbonControl
        Inherits Control
        Implements ISupportInitialize
        Private ReadOnly m_Tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private m_Initializing As Boolean

        Public Sub New()
            Dock = DockStyle.Top
            Height = 120
            Pages = New RibbonPageCollection With {.Ribbon = Me}
            Controls.Add(m_Tabs)
        End Sub

        Public ReadOnly Property Pages As RibbonPageCollection
        Public ReadOnly Property Items As New BarItemCollection
        ''' <summary>
        ''' Here ExpandCollapseItem and SearchEditItem are plain button items that no group holds,
        ''' so they are never shown and do nothing. In DevExpress they are the ribbon's built-in
        ''' minimize button and search box.
        ''' </summary>
        Public ReadOnly Property ExpandCollapseItem As BarItem = New BarButtonItem With {.Name = "ExpandCollapseItem"}
        Public ReadOnly Property SearchEditItem As BarItem = New BarButtonItem With {.Name = "SearchEditItem"}
        ''' <summary>
        ''' The layout here never reads this, so setting it changes nothing. DevExpress pads the
        ''' ribbon's empty-area image by it.
        ''' </summary>
        Public ReadOnly Property EmptyAreaImageOptions As New ImagePaddingOptions
        Public Property MaxItemId As Integer
        Public Property StatusBar As RibbonStatusBar

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            m_Initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            m_Initializing = False
            Rebuild()
        End Sub

        ''' <summary>Lays the pages, groups and item links out again.</summary>
        Friend Sub Rebuild()
            If m_Initializing Then Return
            Dim selected = m_Tabs.SelectedIndex
            m_Tabs.SuspendLayout()
            Dim old = m_Tabs.TabPages.Cast(Of TabPage).ToList()
            m_Tabs.TabPages.Clear()
            For Each tp In old
                tp.Dispose()
            Next
            For Each p In Pages
                Dim tp As New TabPage(p.Text) With {.Name = p.Name}
                Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
                For Each g In p.Groups
                    If Not g.Visible Then Continue For
                    Dim box As New GroupBox With {.Text = g.Text, .Name = g.Name, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                    Dim inner As New FlowLayoutPanel With {.Location = New Point(3, 16), .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False}
                    For Each it In g.ItemLinks
                        inner.Controls.Add(it.CreateView())
                    Next
                    box.Controls.Add(inner)
                    flow.Controls.Add(box)
                Next
                tp.Controls.Add(flow)
                m_Tabs.TabPages.Add(tp)
            Next
            If selected >= 0 AndAlso selected < m_Tabs.TabPages.Count Then m_Tabs.SelectedIndex = selected
            m_Tabs.ResumeLayout()
        End Sub
    End Class

    ''' <summary>Status bar docked at the bottom; shows its item links from left to right.</summary>
    Public Class RibbonStatusBar
        Inherits Control
        Private ReadOnly m_Flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        Public Sub New()
            Dock = DockStyle.Bottom
            Height = 28
            ItemLinks = New BarItemLinkCollection(AddressOf Rebuild)
            Controls.Add(m_Flow)
        End Sub
        Public ReadOnly Property ItemLinks As BarItemLinkCollection
        Public Property Ribbon As RibbonControl
        Private Sub Rebuild()
            m_Flow.Controls.Clear()
            For Each it In ItemLinks
                m_Flow.Controls.Add(it.CreateView())
            Next
        End Sub
    End Class

    Public Class RibbonForm
        Inherits DevExpress.XtraEditors.XtraForm
        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
    End Class
End Namespace
