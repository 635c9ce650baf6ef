' Stand-in for the TriStateTreeView control library: a TreeView whose TriStateTreeNodes carry a
' three-state check. With SetChildrenAndParentsRecursively, checking or unchecking a node does
' the same to all its children, and each parent becomes Checked when all its children are,
' Unchecked when none is, and Indeterminate otherwise. Nodes in the None state take no part.
' One AfterCheck is raised for the node checked, after the check has spread.
Public Class TriStateTreeView
    Inherits TreeView

    Private _Spreading As Boolean

    Public Property SetChildrenAndParentsRecursively As Boolean

    Protected Overrides Sub OnAfterCheck(ByVal e As TreeViewEventArgs)
        If _Spreading Then Return
        Dim node As TriStateTreeNode = TryCast(e.Node, TriStateTreeNode)
        If node Is Nothing Then
            MyBase.OnAfterCheck(e)
        Else
            Spread(node, If(node.Checked, CheckBoxState.Checked, CheckBoxState.Unchecked), e.Action)
        End If
    End Sub

    Friend Sub Spread(ByVal node As TriStateTreeNode, ByVal state As CheckBoxState, ByVal action As TreeViewAction)
        _Spreading = True
        Try
            node.SetOwnState(state)
            If SetChildrenAndParentsRecursively Then
                If state <> CheckBoxState.Indeterminate Then SetChildren(node, state)
                Dim parent As TriStateTreeNode = TryCast(node.Parent, TriStateTreeNode)
                While parent IsNot Nothing AndAlso parent.State <> CheckBoxState.None
                    parent.SetOwnState(StateOfChildren(parent))
                    parent = TryCast(parent.Parent, TriStateTreeNode)
                End While
            End If
        Finally
            _Spreading = False
        End Try
        MyBase.OnAfterCheck(New TreeViewEventArgs(node, action))
    End Sub

    Private Shared Sub SetChildren(ByVal node As TreeNode, ByVal state As CheckBoxState)
        For Each child As TreeNode In node.Nodes
            Dim triState As TriStateTreeNode = TryCast(child, TriStateTreeNode)
            If triState IsNot Nothing AndAlso triState.State <> CheckBoxState.None Then triState.SetOwnState(state)
            SetChildren(child, state)
        Next
    End Sub

    Private Shared Function StateOfChildren(ByVal node As TreeNode) As CheckBoxState
        Dim seen As New HashSet(Of CheckBoxState)
        For Each child As TreeNode In node.Nodes
            Dim triState As TriStateTreeNode = TryCast(child, TriStateTreeNode)
            If triState IsNot Nothing AndAlso triState.State <> CheckBoxState.None Then seen.Add(triState.State)
        Next
        If seen.Count = 1 Then Return seen.Single
        If seen.Count = 0 Then Return CheckBoxState.Unchecked
        Return CheckBoxState.Indeterminate
    End Function
End Class
