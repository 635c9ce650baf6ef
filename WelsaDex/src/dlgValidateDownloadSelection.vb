Public Class dlgValidateDownloadSelection

    ''' <summary>
    ''' Holds the caller's list itself, not a copy, so flags set in OK_Button_Click are seen through
    ''' FilesToDownload and by the caller.
    ''' </summary>
    Private _FilesToDownload As List(Of CFileDownload)

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        'User has clicked OK
        'Modify the _FilesToDownload list appropriately
        For Each vLvwItem As ListViewItem In lvwDuplicatedDownloads.Items
            ' Unticked rows are only flagged with ToRemove; nothing is taken out of the list.
            If vLvwItem.Checked = False Then
                'User does not want to download again
                'The list to downlaod still contains the file
                'Find the file and set a flag
                For Each vFileDownload As CFileDownload In _FilesToDownload
                    ' Subitem 2 is the product code and 1 the version text, in the order
                    ' CompareVersions adds them; changing that order breaks this match.
                    If vFileDownload.Equals(vLvwItem.SubItems.Item(2).Text, vLvwItem.SubItems.Item(1).Text) Then
                        'We have found our match
                        vFileDownload.ToRemove = True
                        ' Only the first matching download is flagged.
                        Exit For
                    End If
                Next
            End If
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    Public ReadOnly Property FilesToDownload() As List(Of CFileDownload)
        Get
            Return _FilesToDownload
        End Get
    End Property

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rows are never cleared here, so call this once per dialog. Returns False when nothing
    ''' matches.
    ''' </summary>
    Public Function CompareVersions(ByVal FilesToDownload As List(Of CFileDownload), ByVal AlreadyDownloaded As VersionsTreeView) As Boolean
        'Compare the file list to download with those versions already downloaded
        'If there are any duplicates then populate the listview with the existing files

        _FilesToDownload = FilesToDownload

        Dim vVerNode As VersionCollectionTreeNode

        For Each vChildNode As TreeNode In AlreadyDownloaded.Nodes
            If TypeOf (vChildNode) Is VersionCollectionTreeNode Then
                vVerNode = vChildNode
                For Each vIncVer As CPeldenixVersion In vVerNode.IncVersionCollection.PeldenixVersions

                    For Each vDL As CFileDownload In FilesToDownload
                        If vIncVer.Equals(vDL.PeldenixVersion) Then
                            Dim vLvwItem As ListViewItem

                            vLvwItem = New ListViewItem(vIncVer.ProductDescription)
                            vLvwItem.SubItems.Add(vIncVer.FirmwareVersionString)
                            vLvwItem.SubItems.Add(vIncVer.ProductCode)
                            vLvwItem.SubItems.Add(vIncVer.FileName)

                            lvwDuplicatedDownloads.Items.Add(vLvwItem)
                            Exit For
                        End If
                    Next
                Next
            End If
        Next

        If lvwDuplicatedDownloads.Items.Count > 0 Then
            Return True
        End If
    End Function

End Class
