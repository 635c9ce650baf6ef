' Stand-in for the TriStateTreeView control library: the states of a node's check box.
Public Enum CheckBoxState
    ''' <summary>The node shows no check box.</summary>
    None = 0
    Unchecked
    Checked
    Indeterminate
End Enum
