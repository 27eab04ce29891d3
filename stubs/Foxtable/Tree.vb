' Stand-in for the host platform: the TreeView control and its nodes. Checking, selecting,
' expanding and double-clicking a node raise the parts' AfterCheckNode_, AfterSelectNode_,
' AfterExpandNode_ and NodeMouseDoubleClick_ handlers.
Namespace WinForm

    Public Class TreeNode
        Public Property Text As String
        Public Property Name As String
        Public Property ParentNode As TreeNode
        Public Property Expanded As Boolean
        Friend TreeView As TreeView
        Public ReadOnly Property Nodes As TreeNodeCollection
        Private _checked As Boolean

        Friend Sub New(tv As TreeView, parent As TreeNode, text As String, name As String)
            TreeView = tv : ParentNode = parent : Me.Text = text : Me.Name = If(name, text)
            Nodes = New TreeNodeCollection(tv, Me)
        End Sub

        Public ReadOnly Property Level As Integer
            Get
                Return If(ParentNode Is Nothing, 0, ParentNode.Level + 1)
            End Get
        End Property

        Public ReadOnly Property FullPath As String
            Get
                Return If(ParentNode Is Nothing, Text, ParentNode.FullPath & "\" & Text)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(ParentNode Is Nothing, TreeView.Nodes.List, ParentNode.Nodes.List).IndexOf(Me)
            End Get
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If _checked = value Then Exit Property
                _checked = value
                TreeView?.Raise("AfterCheckNode", Me)
            End Set
        End Property

        Public Sub Expand()
            If Expanded Then Exit Sub
            Expanded = True
            TreeView?.Raise("AfterExpandNode", Me)
        End Sub

        Public Sub Collapse()
            Expanded = False
        End Sub

        Public Sub BeginEdit()
            TreeView.Editing = Me
        End Sub

        Public Sub CollapseAll()
            For Each n In AllNodes
                n.Collapse()
            Next
            Collapse()
        End Sub

        ' This node's descendants, parents before their children.
        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Return Nodes.Flatten()
            End Get
        End Property

        Public Sub Delete()
            If ParentNode Is Nothing Then TreeView.Nodes.List.Remove(Me) Else ParentNode.Nodes.List.Remove(Me)
            If TreeView.SelectedNode Is Me Then TreeView.SelectedNode = Nothing
        End Sub

    End Class

    Public Class TreeNodeCollection
        Implements IEnumerable(Of TreeNode)
        Friend ReadOnly List As New List(Of TreeNode)
        Private ReadOnly tv As TreeView
        Private ReadOnly parent As TreeNode
        Friend Sub New(tv As TreeView, parent As TreeNode)
            Me.tv = tv : Me.parent = parent
        End Sub
        Public Function Add(text As String, Optional name As String = Nothing) As TreeNode
            Dim n As New TreeNode(tv, parent, text, name)
            List.Add(n)
            Return n
        End Function
        Default Public ReadOnly Property Item(index As Integer) As TreeNode
            Get
                Return List(index)
            End Get
        End Property
        Default Public ReadOnly Property Item(name As String) As TreeNode
            Get
                Return List.FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function
        Public Sub Clear()
            List.Clear()
        End Sub
        ' Adds the values as a path of nodes, one level each, down to the first empty one; nodes
        ' already there are reused.
        Friend Sub AddPath(values As IEnumerable(Of String))
            Dim level = Me
            For Each v In values.TakeWhile(Function(x) x <> "")
                level = If(level(v), level.Add(v)).Nodes
            Next
        End Sub
        Friend Function Flatten() As List(Of TreeNode)
            Dim all As New List(Of TreeNode)
            For Each n In List
                all.Add(n)
                all.AddRange(n.Nodes.Flatten())
            Next
            Return all
        End Function
        Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TreeView
        Inherits Control
        Public ReadOnly Property Nodes As TreeNodeCollection
        Public Property CheckBoxes As Boolean
        Friend Editing As TreeNode
        Private _selected As TreeNode

        Public Sub New()
            Nodes = New TreeNodeCollection(Me, Nothing)
        End Sub

        Public Property SelectedNode As TreeNode
            Get
                Return _selected
            End Get
            Set(value As TreeNode)
                If _selected Is value Then Exit Property
                _selected = value
                If value IsNot Nothing Then Raise("AfterSelectNode", value)
            End Set
        End Property

        ' Every node, parents before their children.
        Public ReadOnly Property AllNodes As List(Of TreeNode)
            Get
                Return Nodes.Flatten()
            End Get
        End Property

        ' Starts editing the selected node's text; the shell's answer ends the edit.
        Public Sub BeginEdit()
            If SelectedNode Is Nothing Then Exit Sub
            Editing = SelectedNode
            Dim text = Host.Ask("节点名称: " & SelectedNode.Text)
            If text IsNot Nothing Then
                Dim node = SelectedNode
                node.Text = text
                Host.RaiseForm(Form, Id, "AfterLabelEdit", New TreeViewEventArgs(Form, Me, node))
            End If
        End Sub

        Friend Overloads Sub Raise(ev As String, node As TreeNode)
            If Form Is Nothing Then Exit Sub
            Host.RaiseForm(Form, Id, ev, New TreeViewEventArgs(Form, Me, node))
        End Sub

        ' Builds the tree from a table's distinct values of the columns "a|b|c", one level each.
        Public Sub BuildTree(table As Object, cols As String, Optional filter As String = "", Optional sort As String = "")
            Nodes.Clear()
            Dim names = cols.Split("|"c)
            Dim rows As IEnumerable(Of DataRow)
            If TypeOf table Is Foxtable.Table Then
                rows = CType(table, Foxtable.Table).DataTable.Select(filter, sort)
            ElseIf TypeOf table Is String Then
                rows = Host.DataTables(CStr(table)).Select(filter, sort)
            Else
                rows = CType(table, DataTable).Select(filter, If(sort = "", String.Join(",", names.Select(Function(n) "[" & n & "]")), sort))
            End If
            For Each r In rows
                Nodes.AddPath(names.Select(Function(n) CStr(r(n) & "")))
            Next
        End Sub

        Public Sub CollapseAll()
            For Each n In AllNodes
                n.Collapse()
            Next
        End Sub

        Public Sub ExpandAll()
            For Each n In AllNodes
                n.Expand()
            Next
        End Sub
    End Class
End Namespace
