''' <summary>A product's node in a versions tree; its children are the nodes of the collection's versions, in its order.</summary>
Public Class VersionCollectionTreeNode
    Inherits TriStateTreeViewDLL.TriStateTreeNode

    Private ReadOnly _IncVersionCollection As CPeldenixVersionCollection

    Public Sub New(ByVal VersionCollection As CPeldenixVersionCollection)
        MyBase.New(VersionCollection.ProductDescription & " (" & VersionCollection.ProductCode & ")")
        _IncVersionCollection = VersionCollection
        For Each version As CPeldenixVersion In VersionCollection.PeldenixVersions
            Nodes.Add(New PeldenixVersionTreeNode(version, VersionCollection.Location))
        Next
    End Sub

    Public ReadOnly Property IncVersionCollection As CPeldenixVersionCollection
        Get
            Return _IncVersionCollection
        End Get
    End Property

    ''' <summary>The node of the newest version; Nothing when there is none.</summary>
    Public Function GetLatestVersionNode() As PeldenixVersionTreeNode
        Dim latest As PeldenixVersionTreeNode = Nothing
        For Each node As PeldenixVersionTreeNode In Nodes
            If latest Is Nothing OrElse CPeldenixVersion.Compare(node.PeldenixVersion, latest.PeldenixVersion) > 0 Then latest = node
        Next
        Return latest
    End Function

    ''' <summary>True when a version below has been changed since the tree was filled.</summary>
    Public Function Modified() As Boolean
        Return Nodes.OfType(Of PeldenixVersionTreeNode).Any(Function(node) node.Modified)
    End Function

End Class
