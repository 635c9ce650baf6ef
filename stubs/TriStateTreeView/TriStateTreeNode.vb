' Stand-in for the TriStateTreeView control library: a tree node with a three-state check box.
' The tree shows Checked as a ticked box; Unchecked and Indeterminate as an empty one.
Public Class TriStateTreeNode
    Inherits TreeNode

    Private _State As CheckBoxState

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        MyBase.New(text)
    End Sub

    Public ReadOnly Property State() As CheckBoxState
        Get
            Return _State
        End Get
    End Property

    ''' <summary>Sets the node's state; in a tree that spreads checks, its children and parents follow.</summary>
    Public Sub SetTreeNodeState(ByVal state As CheckBoxState)
        If TypeOf TreeView Is TriStateTreeView Then
            CType(TreeView, TriStateTreeView).Spread(Me, state, TreeViewAction.Unknown)
        Else
            SetOwnState(state)
        End If
    End Sub

    ''' <summary>Sets this node's state alone.</summary>
    Friend Sub SetOwnState(ByVal state As CheckBoxState)
        _State = state
        Checked = (state = CheckBoxState.Checked)
    End Sub
End Class
