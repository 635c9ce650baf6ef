''' <summary>
''' The tree of products (VersionCollectionTreeNode) and their versions (PeldenixVersionTreeNode)
''' in the versions dialogs. Where labels may be edited, a version's label edits its description.
''' </summary>
Public Class VersionsTreeView
    Inherits TriStateTreeViewDLL.TriStateTreeView

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        Container.Add(Me)
    End Sub

    ''' <summary>
    ''' Adds the node; it and the nodes below it take the check state given (None: no check box).
    ''' The third argument, False wherever the dialogs call this, is not used.
    ''' </summary>
    Public Sub AddNode(ByVal Node As TreeNode, ByVal State As CheckBoxState, ByVal Unused As Boolean)
        SetStates(Node, State)
        If State <> CheckBoxState.None Then CheckBoxes = True
        Nodes.Add(Node)
    End Sub

    Private Shared Sub SetStates(ByVal Node As TreeNode, ByVal State As CheckBoxState)
        If TypeOf Node Is TriStateTreeNode Then CType(Node, TriStateTreeNode).SetTreeNodeState(State)
        For Each child As TreeNode In Node.Nodes
            SetStates(child, State)
        Next
    End Sub

    ''' <summary>The checked nodes, at every level, in tree order.</summary>
    Public Function GetCheckedNodes() As List(Of TreeNode)
        Dim found As New List(Of TreeNode)
        AddChecked(Nodes, found)
        Return found
    End Function

    Private Shared Sub AddChecked(ByVal Nodes As TreeNodeCollection, ByVal Found As List(Of TreeNode))
        For Each node As TreeNode In Nodes
            If node.Checked Then Found.Add(node)
            AddChecked(node.Nodes, Found)
        Next
    End Sub

    ' Mono's TreeView forgets its selected node when its window is destroyed, as when a dialog
    ' closes; the node is kept, so that the dialog's caller still finds it (GetSelectedFile).
    Private _SelectedAtClose As TreeNode

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        _SelectedAtClose = SelectedNode
        MyBase.OnHandleDestroyed(e)
    End Sub

    Public Shadows Property SelectedNode As TreeNode
        Get
            If Not IsHandleCreated AndAlso MyBase.SelectedNode Is Nothing Then Return _SelectedAtClose
            Return MyBase.SelectedNode
        End Get
        Set(ByVal value As TreeNode)
            _SelectedAtClose = Nothing
            MyBase.SelectedNode = value
        End Set
    End Property

    Protected Overrides Sub OnBeforeLabelEdit(ByVal e As NodeLabelEditEventArgs)
        If Not TypeOf e.Node Is PeldenixVersionTreeNode Then e.CancelEdit = True
        MyBase.OnBeforeLabelEdit(e)
    End Sub

    Protected Overrides Sub OnAfterLabelEdit(ByVal e As NodeLabelEditEventArgs)
        MyBase.OnAfterLabelEdit(e)
        If e.CancelEdit OrElse String.IsNullOrEmpty(e.Label) Then Return
        CType(e.Node, PeldenixVersionTreeNode).SetDescription(e.Label)
        ' The node shows the text SetDescription gave it.
        e.CancelEdit = True
    End Sub

End Class
