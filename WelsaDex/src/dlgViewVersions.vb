''' <summary>
''' A dialog that lists version collections in a tree, lets the user edit individual versions, and
''' saves those edits on OK. SetVersionsFile must be called first to fill the tree, with one
''' top-level node per collection. On OK, each modified version node under a modified collection is
''' saved, and the collection's file is then rebuilt. Cancel closes the dialog without saving, and a
''' checkbox expands or collapses the whole tree.
''' </summary>
Public Class dlgViewVersions

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim vnode As TreeNodeCollection
        vnode = Me.tvwVersionsWeb.Nodes
        For Each vmnode As TreeNode In vnode
            If TypeOf (vmnode) Is VersionCollectionTreeNode Then
                Dim vNodeColl As VersionCollectionTreeNode
                ' The flag is reset for each collection, so only collections with at least one
                ' saved child get their file rewritten.
                Dim vVersionsChanged As Boolean = False
                vNodeColl = vmnode
                'Has anything in vNodeColl changed since initially populated?
                If vNodeColl.Modified() Then
                    ' Every child node must be a PeldenixVersionTreeNode, or the loop conversion
                    ' throws.
                    For Each vCtreeNode As PeldenixVersionTreeNode In vmnode.Nodes
                        If vCtreeNode.Modified Then
                            vCtreeNode.Save()
                            vVersionsChanged = True
                        End If
                    Next
                End If

                'Save the peldenix version collection to file
                If vVersionsChanged = True Then
                    ' Clearing first means the saved file holds only what
                    ' SearchForExistingVersionFiles adds back, not the entries that were in memory
                    ' before the saves.
                    vNodeColl.IncVersionCollection.PeldenixVersions.Clear()
                    vNodeColl.IncVersionCollection.SearchForExistingVersionFiles()
                    vNodeColl.IncVersionCollection.SaveToFile()
                End If
            End If
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Public Sub SetVersionsFile(ByVal VerFileCollection As CVersionSummaryCollection)
        ' Collections are sorted before being added because each one is appended as a top-level
        ' node, so this sets the order shown in the tree.
        VerFileCollection.Sort(SortOrder.Ascending)
        For Each vIVC As CPeldenixVersionCollection In VerFileCollection.PeldenixVersions
            Me.SetVersionsFile(vIVC)
        Next
    End Sub

    Public Sub SetVersionsFile(ByVal IncVerCollection As CPeldenixVersionCollection)
        'Create a new node for the version collection
        tvwVersionsWeb.AddNode(New VersionCollectionTreeNode(IncVerCollection), Nothing, False)
    End Sub

    Private Sub chkExpandInternetTree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExpandInternetTree.CheckedChanged
        With Me.tvwVersionsWeb
            Try
                ' Redraw stays suspended while nodes expand or collapse, and the Finally block
                ' makes sure it resumes even if that throws.
                .BeginUpdate()
                If Me.chkExpandInternetTree.Checked Then
                    .ExpandAll()
                    ' Item(0) would fail on an empty tree, so the count is checked first.
                    If .GetNodeCount(False) > 0 Then
                        .Nodes.Item(0).EnsureVisible()
                    End If

                Else
                    .CollapseAll()
                End If
            Finally
                .EndUpdate()
            End Try
        End With

    End Sub

End Class
