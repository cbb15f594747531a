' Stand-in for DevExpress's WinForms controls (XtraTreeList), built on System.Windows.Forms.
' Nodes are shown by an owner-drawn TreeView, one text column after another, under a header row.
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraTreeList.Nodes

Namespace DevExpress.XtraTreeList

    ''' <summary>
    ''' Only two hit kinds, so CalcHitInfo here reports a cell or nothing; the real enum has many
    ''' more, such as column headers and expand buttons.
    ''' </summary>
    Public Enum HitInfoType
        None
        Cell
    End Enum

    Public Class TreeListHitInfo
        Public Property HitInfoType As HitInfoType = HitInfoType.None
        Public Property Node As TreeListNode
        Public Property Column As TreeListColumn
    End Class

    Public Class FocusedNodeChangedEventArgs
        Inherits EventArgs
        Public Sub New(oldNode As TreeListNode, node As TreeListNode)
            Me.OldNode = oldNode
            Me.Node = node
        End Sub
        Public ReadOnly Property OldNode As TreeListNode
        Public ReadOnly Property Node As TreeListNode
    End Class

    Public Delegate Sub FocusedNodeChangedEventHandler(sender As Object, e As FocusedNodeChangedEventArgs)

    Public Class TreeListColumnCollection
        Inherits List(Of TreeListColumn)
        Friend Owner As TreeList
        Public Shadows Function Add() As TreeListColumn
            Dim c As New TreeListColumn With {.Owner = Owner, .AbsoluteIndex = Count}
            MyBase.Add(c)
            Return c
        End Function
    End Class

    ''' <summary>Walks all nodes, collapsed ones' children included.</summary>
    Public Class TreeListNodesIterator
        Private ReadOnly m_Owner As TreeList
        Friend Sub New(owner As TreeList)
            m_Owner = owner
        End Sub
        Public ReadOnly Property All As IEnumerable(Of TreeListNode)
            Get
                Return Walk(m_Owner.Nodes).ToList()
            End Get
        End Property
        Private Iterator Function Walk(nodes As IEnumerable(Of TreeListNode)) As IEnumerable(Of TreeListNode)
            For Each n In nodes
                Yield n
                For Each c In Walk(n.Nodes)
                    Yield c
                Next
            Next
        End Function
    End Class

    Public Class TreeListSelection
        Private ReadOnly m_Owner As TreeList
        Friend Sub New(owner As TreeList)
            m_Owner = owner
        End Sub
        ''' <summary>
        ''' Gives only the focused node at index 0 and throws for any other index; the real
        ''' selection can hold several nodes when multiple selection is enabled.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As TreeListNode
            Get
                If index <> 0 OrElse m_Owner.FocusedNode Is Nothing Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return m_Owner.FocusedNode
            End Get
        End Property
    End Class

    ''' <summary>Tree of unbound nodes with a value per column; the focused node is the selection.</summary>
    Public Class TreeList
        Inherits UserControl
        Implements ISupportInitialize
        Private ReadOnly m_Header As New Panel With {.Dock = DockStyle.Top, .Height = 22}
        Friend ReadOnly Tree As New TreeView With {.Dock = DockStyle.Fill, .DrawMode = TreeViewDrawMode.OwnerDrawText, .FullRowSelect = True, .HideSelection = False, .ShowNodeToolTips = False}
        Private m_Focused As TreeListNode
        Private m_Loading As Integer
        Private m_ToolTips As ToolTipController
        Friend ReadOnly Nodes As New List(Of TreeListNode)
        Public Event FocusedNodeChanged As FocusedNodeChangedEventHandler

        Public Sub New()
            Columns = New TreeListColumnCollection With {.Owner = Me}
            NodesIterator = New TreeListNodesIterator(Me)
            Selection = New TreeListSelection(Me)
            Controls.Add(Tree)
            Controls.Add(m_Header)
            AddHandler m_Header.Paint, AddressOf Header_Paint
            AddHandler Tree.DrawNode, AddressOf Tree_DrawNode
            AddHandler Tree.AfterSelect, Sub(s, e) FocusedNode = TryCast(e.Node.Tag, TreeListNode)
            AddHandler Tree.AfterExpand, Sub(s, e) CType(e.Node.Tag, TreeListNode).m_Expanded = True
            AddHandler Tree.AfterCollapse, Sub(s, e) CType(e.Node.Tag, TreeListNode).m_Expanded = False
            AddHandler Tree.DoubleClick, Sub() OnDoubleClick(EventArgs.Empty)
            AddHandler Tree.MouseMove, AddressOf Tree_MouseMove
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            For Each n In NodesIterator.All
                If n.m_Expanded Then n.View.Expand()
            Next
        End Sub

        Public ReadOnly Property Columns As TreeListColumnCollection
        Public ReadOnly Property NodesIterator As TreeListNodesIterator
        Public ReadOnly Property Selection As TreeListSelection

        Public Property ToolTipController As ToolTipController
            Get
                Return m_ToolTips
            End Get
            Set(value As ToolTipController)
                m_ToolTips = value
            End Set
        End Property

        Public Property FocusedNode As TreeListNode
            Get
                Return m_Focused
            End Get
            Set(value As TreeListNode)
                If value Is m_Focused Then Return
                Dim old = m_Focused
                m_Focused = value
                If value IsNot Nothing AndAlso Tree.SelectedNode IsNot value.View Then Tree.SelectedNode = value.View
                RaiseEvent FocusedNodeChanged(Me, New FocusedNodeChangedEventArgs(old, value))
            End Set
        End Property

        ''' <summary>
        ''' BeginInit and EndInit do nothing in this stub, whereas the real control holds back its
        ''' layout between them.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub BeginUpdate()
            Tree.BeginUpdate()
        End Sub

        Public Sub EndUpdate()
            Tree.EndUpdate()
            m_Header.Invalidate()
            Tree.Invalidate()
        End Sub

        Public Sub BeginUnboundLoad()
            m_Loading += 1
            Tree.BeginUpdate()
        End Sub

        ''' <summary>Ends loading; the first node gets the focus when none has it.</summary>
        Public Sub EndUnboundLoad()
            m_Loading -= 1
            Tree.EndUpdate()
            If m_Loading = 0 AndAlso m_Focused Is Nothing AndAlso Nodes.Count > 0 Then FocusedNode = Nodes(0)
        End Sub

        ''' <summary>Adds a node with one value per column under parentNode (Nothing: a root node).</summary>
        Public Function AppendNode(nodeData As Object, parentNode As TreeListNode) As TreeListNode
            Dim n As New TreeListNode(Me, TryCast(nodeData, Object()), parentNode)
            If parentNode Is Nothing Then
                Nodes.Add(n)
                Tree.Nodes.Add(n.View)
            Else
                parentNode.Nodes.Add(n)
                parentNode.View.Nodes.Add(n.View)
            End If
            Return n
        End Function

        Friend Function VisibleColumns() As List(Of TreeListColumn)
            Return Columns.Where(Function(c) c.VisibleIndex >= 0).OrderBy(Function(c) c.VisibleIndex).ToList()
        End Function

        ''' <summary>Node and column under a point in this control's client coordinates.</summary>
        Public Function CalcHitInfo(pt As Point) As TreeListHitInfo
            Dim hit As New TreeListHitInfo
            Dim inTree = Tree.PointToClient(PointToScreen(pt))
            Dim tn = Tree.GetNodeAt(inTree)
            If tn Is Nothing OrElse inTree.X < tn.Bounds.Left Then Return hit
            hit.Node = CType(tn.Tag, TreeListNode)
            Dim x = tn.Bounds.Left
            For Each c In VisibleColumns()
                Dim w = If(c Is VisibleColumns()(0), ColumnStart(1) - x, c.Width)
                If inTree.X >= x AndAlso inTree.X < x + w Then
                    hit.Column = c
                    Exit For
                End If
                x += w
            Next
            If hit.Column IsNot Nothing Then hit.HitInfoType = HitInfoType.Cell
            Return hit
        End Function

        ''' <summary>Left edge of the visible column at position index; the first column fills what the later ones leave.</summary>
        Private Function ColumnStart(index As Integer) As Integer
            Dim cols = VisibleColumns()
            Dim right = Tree.ClientSize.Width
            For i = cols.Count - 1 To index Step -1
                right -= cols(i).Width
            Next
            Return If(index = 0, 0, right)
        End Function

        Private Sub Header_Paint(sender As Object, e As PaintEventArgs)
            Dim cols = VisibleColumns()
            For i = 0 To cols.Count - 1
                Dim left = ColumnStart(i)
                Dim w = If(i = cols.Count - 1, Tree.ClientSize.Width - left, ColumnStart(i + 1) - left)
                Dim r As New Rectangle(left, 0, w, m_Header.Height - 1)
                e.Graphics.FillRectangle(SystemBrushes.Control, r)
                e.Graphics.DrawRectangle(SystemPens.ControlDark, r)
                TextRenderer.DrawText(e.Graphics, cols(i).Caption, Font, r, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            Next
        End Sub

        Private Sub Tree_DrawNode(sender As Object, e As DrawTreeNodeEventArgs)
            Dim n = TryCast(e.Node.Tag, TreeListNode)
            If n Is Nothing OrElse e.Bounds.IsEmpty Then Return
            Dim selected = (e.State And TreeNodeStates.Selected) <> 0
            Dim fore = If(selected, SystemColors.HighlightText, ForeColor)
            Dim full As New Rectangle(e.Bounds.Left, e.Bounds.Top, Tree.ClientSize.Width - e.Bounds.Left, e.Bounds.Height)
            e.Graphics.FillRectangle(If(selected, SystemBrushes.Highlight, New SolidBrush(Tree.BackColor)), full)
            Dim cols = VisibleColumns()
            For i = 0 To cols.Count - 1
                Dim left = If(i = 0, e.Bounds.Left, ColumnStart(i))
                Dim right = If(i = cols.Count - 1, Tree.ClientSize.Width, ColumnStart(i + 1))
                Dim text = Convert.ToString(n.GetValue(cols(i).AbsoluteIndex))
                TextRenderer.DrawText(e.Graphics, text, Tree.Font, New Rectangle(left, e.Bounds.Top, Math.Max(right - left, 0), e.Bounds.Height), fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
            Next
        End Sub

        Private Sub Tree_MouseMove(sender As Object, e As MouseEventArgs)
            If m_ToolTips Is Nothing Then Return
            Dim pt = PointToClient(Tree.PointToScreen(e.Location))
            m_ToolTips.ProcessMouseMove(Me, pt, Tree, e.Location)
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraTreeList.Columns
    Public Class TreeListOptionsColumn
        ''' <summary>
        ''' AllowEdit is ignored because this stub has no in-place editors; in DevExpress it decides
        ''' whether users can edit the column's cells.
        ''' </summary>
        Public Property AllowEdit As Boolean = True
    End Class

    Public Class TreeListColumn
        Friend Owner As TreeList
        Friend AbsoluteIndex As Integer
        Private m_Caption As String = ""
        Private m_VisibleIndex As Integer = -1
        Private m_Width As Integer = 150
        Public ReadOnly Property OptionsColumn As New TreeListOptionsColumn
        Public Property Caption As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = value
                Changed()
            End Set
        End Property
        Public Property VisibleIndex As Integer
            Get
                Return m_VisibleIndex
            End Get
            Set(value As Integer)
                m_VisibleIndex = value
                Changed()
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
                Changed()
            End Set
        End Property
        Private Sub Changed()
            If Owner IsNot Nothing Then Owner.Invalidate(True)
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraTreeList.Nodes
    ''' <summary>A node: one value per column, a tag, child nodes and its expanded state.</summary>
    Public Class TreeListNode
        Private ReadOnly m_Values As Object()
        Friend ReadOnly View As TreeNode
        Friend ReadOnly Nodes As New List(Of TreeListNode)
        Friend m_Expanded As Boolean

        Friend Sub New(owner As TreeList, values As Object(), parent As TreeListNode)
            m_Values = If(values, New Object() {})
            ParentNode = parent
            View = New TreeNode(Convert.ToString(If(m_Values.Length > 0, m_Values(0), ""))) With {.Tag = Me}
        End Sub

        Public ReadOnly Property ParentNode As TreeListNode
        Public Property Tag As Object

        ''' <summary>The value of column index; Nothing where the node has none.</summary>
        Public Function GetValue(index As Integer) As Object
            If index < 0 OrElse index >= m_Values.Length Then Return Nothing
            Return m_Values(index)
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return GetValue(index)
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub, changed only by Expand and by the tree view's expand and
        ''' collapse events; the real node's Expanded can also be set, and setting it to false
        ''' collapses the node.
        ''' </summary>
        Public ReadOnly Property Expanded As Boolean
            Get
                Return m_Expanded
            End Get
        End Property

        Public Sub Expand()
            m_Expanded = True
            View.Expand()
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraTreeList.ViewInfo
    Public Class TreeListCellToolTipInfo
        Public Sub New(node As TreeListNode, column As TreeListColumn, obj As Object)
            Me.Node = node
            Me.Column = column
            Me.Object = obj
        End Sub
        Public ReadOnly Property Node As TreeListNode
        Public ReadOnly Property Column As TreeListColumn
        Public ReadOnly Property [Object] As Object
    End Class
End Namespace

Namespace DevExpress.XtraTreeList.Data
    ''' <summary>Kind of data a tree list is bound to.</summary>
    Public Enum TreeListDataMode
        Unbound
        Bound
    End Enum
End Namespace
