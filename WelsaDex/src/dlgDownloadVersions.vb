' The dialog loads two version summaries at the same time on background workers and shows each in
' its own tree. One summary comes from the remote location in settings, and if that fails it falls
' back to a search of CD drives and then to a file picker. The other comes from the local summary
' path in settings. Each completion handler sets its flag under SyncObj, and SetMousePointer keeps
' the wait cursor until both loads are done. Checked web nodes become CFileDownload items that
' pass through a validation dialog and a download dialog. After a download, the local version and
' summary files are rebuilt and the local tree is reloaded.
Imports System.ComponentModel
Imports System.IO
Public Class dlgDownloadVersions
    ''' <summary>
    ''' A new collection replaces this on each web refresh before the worker starts. The worker
    ''' fills it through LoadFromFile, and the completion handler then reads it on the UI thread.
    ''' </summary>
    Private vscFromWeb As CVersionSummaryCollection
    ''' <summary>
    ''' The local worker replaces this on each disk refresh that finds the file. It is also replaced
    ''' by the summary rebuilt after a download.
    ''' </summary>
    Private vscFromLocal As CVersionSummaryCollection
    ''' <summary>
    ''' Both flags are reset to False just before their load starts. The matching completion handler
    ''' sets them back to True whether the load succeeded, failed or was cancelled.
    ''' </summary>
    Private _RefreshLocalFinished As Boolean = False
    Private _RefreshWebFinished As Boolean = False
    Private SyncObj As New Object

    ''' <summary>
    ''' Alternates between 0 and 1 across Select All clicks. Unselect All resets it to 0, so the
    ''' next Select All again checks only the latest versions.
    ''' </summary>
    Private SelectAllClickNumber As Integer
    ''' <summary>
    ''' Shows the default cursor only when both flags are True, so a refresh still pending on either
    ''' tree keeps the wait cursor. It is called after every flag change.
    ''' </summary>
    Private Sub SetMousePointer()
        SyncLock SyncObj
            If _RefreshLocalFinished And _RefreshWebFinished Then
                Me.Cursor = Cursors.Default
            Else
                Me.Cursor = Cursors.WaitCursor
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Disabling the button stops a second press. Setting DialogResult closes the modal dialog.
    ''' Cancellation is only requested; each completion handler checks CancellationPending and then
    ''' skips filling its tree.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Try
            Me.Cancel_Button.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            If bgwLocalVersionFile.IsBusy Then bgwLocalVersionFile.CancelAsync()
            If bgwVersionFileDownloader.IsBusy Then bgwVersionFileDownloader.CancelAsync()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Call this only after an OK result. The cast needs a PeldenixVersionTreeNode, and AfterSelect
    ''' enables OK only for one.
    ''' </summary>
    ReadOnly Property GetSelectedFile() As String
        Get
            'Note this had better be an increpy version tree node as the Ok button is disabled unless it is...
            Return CType(tvwVersionsLocal.SelectedNode, PeldenixVersionTreeNode).GetLocation.LocalPath
        End Get
    End Property


    ''' <summary>
    ''' Sorts the summary ascending and clears the tree. It then re-enables the toolbar buttons for
    ''' whichever tree is being filled, since the load routines disabled them. Last, it adds one
    ''' top-level node per CPeldenixVersionCollection through the other overload, so the top-level
    ''' order follows the ascending sort.
    ''' </summary>
    Private Sub SetVersionsFile(ByVal VerTreeView As VersionsTreeView, ByVal VerFileCollection As CVersionSummaryCollection)
        VerFileCollection.Sort(SortOrder.Ascending)
        VerTreeView.Nodes.Clear()
        If VerTreeView Is tvwVersionsWeb Then
            tvwVersionsWeb.ShowLines = True
            tbbExpandWebTree.Enabled = True
            tbbSelectAllWeb.Enabled = True
            tbbUnselectAllWeb.Enabled = True
            tbbSelectMostRecent.Enabled = True
        Else
            tbbExpandLocalTree.Enabled = True
        End If
        For Each VerNum As CPeldenixVersionCollection In VerFileCollection.PeldenixVersions
            SetVersionsFile(VerTreeView, VerNum)
        Next
    End Sub

    ''' <summary>
    ''' Sorts the versions inside one collection descending. Web nodes get an Unchecked box so they
    ''' can be picked for download, and local nodes get None, which means no checkbox. A node is
    ''' added only for these two trees.
    ''' </summary>
    Private Sub SetVersionsFile(ByVal VerTreeView As VersionsTreeView, ByVal IncVerCollection As CPeldenixVersionCollection)
        IncVerCollection.Sort(SortOrder.Descending)
        If VerTreeView Is tvwVersionsWeb Then
            VerTreeView.AddNode(New VersionCollectionTreeNode(IncVerCollection), TriStateTreeViewDLL.CheckBoxState.Unchecked, False)
        ElseIf VerTreeView Is tvwVersionsLocal Then
            VerTreeView.AddNode(New VersionCollectionTreeNode(IncVerCollection), TriStateTreeViewDLL.CheckBoxState.None, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns at once if a download is already running, so a repeated refresh neither restarts it
    ''' nor replaces vscFromWeb in the middle of a load. The web buttons stay disabled unless the
    ''' load succeeds, because only SetVersionsFile turns them back on.
    ''' </summary>
    Private Sub LoadVersionSummaryFromWeb()
        If bgwVersionFileDownloader.IsBusy Then Exit Sub
        vscFromWeb = New CVersionSummaryCollection
        tbbExpandWebTree.Enabled = False
        tbbSelectAllWeb.Enabled = False
        tbbUnselectAllWeb.Enabled = False
        tbbSelectMostRecent.Enabled = False
        SyncLock SyncObj
            _RefreshWebFinished = False
        End SyncLock
        SetMousePointer()
        ' New Uri throws if the setting is not a valid absolute URI. The Uri is passed to the
        ' worker as its argument.
        bgwVersionFileDownloader.RunWorkerAsync(New Uri(My.Settings.RemoteVersionFileLocation))
    End Sub
    ''' <summary>
    ''' Has no busy check of its own. If the local worker is already running, the flag is still
    ''' reset, tbbRefreshVersionFromDisk_Click returns without starting a new load, and the running
    ''' load's completion handler sets the flag back to True.
    ''' </summary>
    Private Sub LoadVersionSummaryLocal()
        tbbExpandLocalTree.Enabled = False
        SyncLock SyncObj
            _RefreshLocalFinished = False
        End SyncLock
        SetMousePointer()
        tbbRefreshVersionFromDisk_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' AdminMode only controls whether MenuStrip1 is shown.
    ''' </summary>
    Public Sub New(Optional ByVal AdminMode As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MenuStrip1.Visible = AdminMode

    End Sub

    ''' <summary>
    ''' Both loads run at once. The cursor goes back to default only after both completion handlers
    ''' have run, in whatever order they finish.
    ''' </summary>
    Private Sub dlgDownloadVersions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadVersionSummaryFromWeb()
        LoadVersionSummaryLocal()
    End Sub

    Private Sub bgwVersionFileDownloader_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwVersionFileDownloader.DoWork
        ' Any exception is swallowed, and e.Result keeps whatever was last set. If nothing was
        ' set, or the argument was not a Uri, e.Result is Nothing, which CBool turns into False in
        ' the completion handler.
        Try
            Dim uLocation As Uri = Nothing
            If TypeOf e.Argument Is Uri Then
                uLocation = CType(e.Argument, Uri)
                ' Joins the URI text and the fixed file name with Path.Combine. The URI itself is
                ' passed as the base location for the entries that are loaded.
                Dim FilePath As String = System.IO.Path.Combine(uLocation.ToString, "VersionsSummary.xml")
                e.Result = vscFromWeb.LoadFromFile(FilePath, uLocation)
                ' e.Result is an Object, so this compares it late-bound against False. A failed
                ' first load leads to the question about the CD.
                If e.Result = False Then
                    Dim VersionSummaryFiles() As System.IO.FileInfo = Nothing

                    If MessageBox.Show("There is problem connecting to the internet. Do you want to search for the Updates File on the installation CD?", "No Internet Connection Found", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' Searches each ready CD-ROM drive recursively and stops after the first
                        ' drive that yields a match. The first file found is then loaded, with its
                        ' folder as the base Uri.
                        For Each DriveInfo As DriveInfo In My.Computer.FileSystem.Drives
                            If DriveInfo.DriveType = DriveType.CDRom AndAlso DriveInfo.IsReady Then
                                VersionSummaryFiles = DriveInfo.RootDirectory.GetFiles("VersionsSummary.xml", IO.SearchOption.AllDirectories)
                            End If
                            If VersionSummaryFiles IsNot Nothing AndAlso VersionSummaryFiles.GetLength(0) > 0 Then Exit For
                        Next
                        If VersionSummaryFiles IsNot Nothing AndAlso VersionSummaryFiles.GetLength(0) > 0 Then
                            e.Result = vscFromWeb.LoadFromFile(VersionSummaryFiles(0).FullName, New Uri(VersionSummaryFiles(0).DirectoryName))
                        Else
                            ' When nothing is found, e.Result keeps the False from the first
                            ' attempt, so the completion handler moves on to its file picker.
                            MessageBox.Show("No Update File was found. Please check that the installation CD is in inserted in one of the CD Drives.", "No Update File Found!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    Else
                        e.Result = False
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When cancelled or while the form is being disposed, all tree work is skipped. The web flag
    ''' and the cursor are still updated, so a cancel does not leave the wait cursor showing. DoWork
    ''' never sets e.Cancel, so the CancellationPending check is what catches a cancel.
    ''' </summary>
    Private Sub bgwVersionFileDownloader_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwVersionFileDownloader.RunWorkerCompleted
        Dim FileLoaded As Boolean
        If Not e.Cancelled And Not bgwVersionFileDownloader.CancellationPending And Not Me.IsDisposed And Not Me.Disposing Then
            FileLoaded = CBool(e.Result)
            If FileLoaded = False Then
                ' The last fallback is a file picked by the user. It is loaded only if its name is
                ' exactly "VersionsSummary.xml", compared case-sensitively, and its folder becomes
                ' the base Uri.
                If ofdOpenVersionsFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                    If Path.GetFileName(ofdOpenVersionsFile.FileName) = "VersionsSummary.xml" Then
                        FileLoaded = vscFromWeb.LoadFromFile(ofdOpenVersionsFile.FileName, New Uri(System.IO.Path.GetDirectoryName(ofdOpenVersionsFile.FileName)))
                    End If
                End If
            End If

            If FileLoaded Then

                SetVersionsFile(tvwVersionsWeb, vscFromWeb)
            Else
                ' On failure the tree holds one plain text node. That node is not a
                ' VersionCollectionTreeNode, so the select, unselect and latest-version handlers
                ' skip it.
                tvwVersionsWeb.Nodes.Clear()
                tvwVersionsWeb.Nodes.Add("Error Loading File or No Network Available")
            End If
        End If
        SyncLock SyncObj
            _RefreshWebFinished = True
        End SyncLock
        SetMousePointer()

    End Sub

    ''' <summary>
    ''' Recomputed after every check change, including those made in code by the select buttons.
    ''' Transfer stays enabled while at least one web node is checked.
    ''' </summary>
    Private Sub tvwVersionsWeb_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwVersionsWeb.AfterCheck
        If TypeOf tvwVersionsWeb Is VersionsTreeView AndAlso tvwVersionsWeb.GetCheckedNodes.Count > 0 Then
            tbbTransferFiles.Enabled = True
        Else
            tbbTransferFiles.Enabled = False
        End If
    End Sub

    Private Sub tbbRefreshVersionsFromWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbRefreshVersionsFromWeb.Click
        LoadVersionSummaryFromWeb()
    End Sub

    ''' <summary>
    ''' Checks the GetLatestVersionNode of each top-level collection node. Nodes that are already
    ''' checked are left as they are.
    ''' </summary>
    Private Sub tbbSelectMostRecent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbSelectMostRecent.Click
        For Each tnode As Windows.Forms.TreeNode In tvwVersionsWeb.Nodes
            If TypeOf tnode Is VersionCollectionTreeNode Then
                Dim BestVersionTNode As PeldenixVersionTreeNode = (CType(tnode, VersionCollectionTreeNode)).GetLatestVersionNode
                If BestVersionTNode IsNot Nothing Then BestVersionTNode.Checked = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' BeginUpdate stops repainting during the expand or collapse, and the Finally makes sure
    ''' EndUpdate runs. EnsureVisible on the first node scrolls back to the top after ExpandAll.
    ''' </summary>
    Private Sub tbbExpandWebTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbExpandWebTree.Click
        Try
            tvwVersionsWeb.BeginUpdate()
            If tbbExpandWebTree.Checked Then
                tvwVersionsWeb.ExpandAll()
                If tvwVersionsWeb.GetNodeCount(False) > 0 Then
                    tvwVersionsWeb.Nodes(0).EnsureVisible()
                End If
            Else
                tvwVersionsWeb.CollapseAll()
            End If
        Finally
            tvwVersionsWeb.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one CFileDownload per checked version node. RemoteLocation is the full URI text, and
    ''' SavedLocation is that URI's LocalPath.
    ''' </summary>
    Private Sub tbbTransferFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbTransferFiles.Click
        Dim FilesToDownload As New List(Of CFileDownload)
        For Each tNode As TreeNode In tvwVersionsWeb.GetCheckedNodes
            If TypeOf tNode Is PeldenixVersionTreeNode Then
                Dim CFD As CFileDownload

                CFD = New CFileDownload
                With CType(tNode, PeldenixVersionTreeNode)
                    CFD.RemoteLocation = .GetLocation.ToString
                    CFD.SavedLocation = .GetLocation.LocalPath
                    CFD.PeldenixVersion = .PeldenixVersion
                    FilesToDownload.Add(CFD)
                End With

            End If
        Next

        If FilesToDownload.Count > 0 Then
            Dim ValidateDownloadSelectionDlg As New dlgValidateDownloadSelection
            Try
                Dim FilesGood As Boolean
                ' If CompareVersions returns False, the validation dialog is not shown and the
                ' unfiltered list goes straight to the download step below.
                FilesGood = ValidateDownloadSelectionDlg.CompareVersions(FilesToDownload, tvwVersionsLocal)
                If FilesGood Then
                    If ValidateDownloadSelectionDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                        ' Takes the list returned by the validation dialog. Entries flagged
                        ' ToRemove are matched to checked nodes by remote location, unchecked, and
                        ' dropped. Exit For follows each Remove, so the loop stops before reading
                        ' the changed list. A Cancel in the validation dialog ends the whole
                        ' transfer.
                        FilesToDownload = ValidateDownloadSelectionDlg.FilesToDownload
                        For Each tNode As Windows.Forms.TreeNode In tvwVersionsWeb.GetCheckedNodes
                            If TypeOf tNode Is PeldenixVersionTreeNode Then
                                For Each CFD As CFileDownload In FilesToDownload
                                    If CFD.RemoteLocation = CType(tNode, PeldenixVersionTreeNode).GetLocation.ToString AndAlso CFD.ToRemove Then
                                        CType(tNode, TriStateTreeViewDLL.TriStateTreeNode).SetTreeNodeState(TriStateTreeViewDLL.CheckBoxState.Unchecked)
                                        FilesToDownload.Remove(CFD)
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    Else
                        Exit Sub
                    End If
                End If
            Finally
                ValidateDownloadSelectionDlg.Dispose()
            End Try
        End If
        If FilesToDownload.Count > 0 Then
            Dim FileDownloadDlg As New dlgFileDownloader
            Try
                Try
                    ' Preselects the folder of the local summary. Any exception, such as one from
                    ' an empty setting, is ignored and the dialog keeps its default folder.
                    FileDownloadDlg.fbdFileSaveLocation.SelectedPath = System.IO.Path.GetDirectoryName(My.Settings.LocalVersionsSummaryLocation)
                Catch ex As Exception

                End Try
                FileDownloadDlg.Files = FilesToDownload
                If FileDownloadDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' Unchecks only the nodes whose download was Successful, so failed downloads
                    ' stay checked for a retry.
                    For Each Node As System.Windows.Forms.TreeNode In Me.tvwVersionsWeb.GetCheckedNodes
                        For Each CFD As CFileDownload In FileDownloadDlg.Files
                            If TypeOf Node Is PeldenixVersionTreeNode AndAlso CFD.RemoteLocation = CType(Node, PeldenixVersionTreeNode).GetLocation.ToString AndAlso CFD.Successful Then
                                CType(Node, TriStateTreeViewDLL.TriStateTreeNode).SetTreeNodeState(TriStateTreeViewDLL.CheckBoxState.Unchecked)
                            End If
                        Next
                    Next
                    ' Regenerates the version files in the save folder, then builds a summary
                    ' there and saves it as VersionsSummary.xml. The local setting is pointed at
                    ' that file and saved, and the local tree is reloaded. If CreateVersionsFiles
                    ' returns False, none of this runs and the setting is left unchanged.
                    If dlgCreateVersionsFile.CreateVersionsFiles(FileDownloadDlg.fbdFileSaveLocation.SelectedPath, True) Then
                        vscFromLocal = dlgCreateSummaryFile.CreateSummaryFile(FileDownloadDlg.fbdFileSaveLocation.SelectedPath, True)
                        vscFromLocal.SaveToFile(IO.Path.Combine(FileDownloadDlg.fbdFileSaveLocation.SelectedPath, "VersionsSummary.xml"))
                        My.Settings.LocalVersionsSummaryLocation = IO.Path.Combine(FileDownloadDlg.fbdFileSaveLocation.SelectedPath, "VersionsSummary.xml")
                        My.Settings.Save()
                        tbbRefreshVersionFromDisk_Click(Nothing, Nothing)
                    End If
                End If
            Finally
                FileDownloadDlg.Dispose()
            End Try
        End If
    End Sub

    Private Sub tbbExpandLocalTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbExpandLocalTree.Click
        Try
            tvwVersionsLocal.BeginUpdate()
            If tbbExpandLocalTree.Checked Then
                tvwVersionsLocal.ExpandAll()
                If tvwVersionsLocal.GetNodeCount(False) > 0 Then
                    tvwVersionsLocal.Nodes(0).EnsureVisible()
                End If
            Else
                tvwVersionsLocal.CollapseAll()
            End If
        Finally
            tvwVersionsLocal.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' A refresh while a load is running is ignored. This routine is also called directly, with
    ''' Nothing arguments, by the local load, the browse button and the transfer.
    ''' </summary>
    Private Sub tbbRefreshVersionFromDisk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbRefreshVersionFromDisk.Click
        If bgwLocalVersionFile.IsBusy Then Exit Sub
        bgwLocalVersionFile.RunWorkerAsync()
    End Sub

    Private Sub tvwVersionsLocal_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwVersionsLocal.AfterSelect
        If TypeOf tvwVersionsLocal.SelectedNode Is PeldenixVersionTreeNode Then
            OK_Button.Enabled = True
        Else
            OK_Button.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Uses the same file-name rule as the fallback picker. The chosen path is saved to settings
    ''' before the reload, so it is kept for later sessions.
    ''' </summary>
    Private Sub tbbBrowseForFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbBrowseForFile.Click

        ' Show open file dialog box

        Try
            ' An empty or invalid setting makes this throw, and the picker then keeps its default
            ' folder.
            ofdOpenVersionsFile.InitialDirectory = Path.GetDirectoryName(My.Settings.LocalVersionsSummaryLocation)
        Catch ex As Exception

        End Try


        If ofdOpenVersionsFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            If Path.GetFileName(ofdOpenVersionsFile.FileName) = "VersionsSummary.xml" Then
                My.Settings.LocalVersionsSummaryLocation = ofdOpenVersionsFile.FileName
                My.Settings.Save()
                tbbRefreshVersionFromDisk_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub tbbSelectAllWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbSelectAllWeb.Click
        'Click once means select most recent versions
        'Click more than once means select all nodes.
        Try
            tvwVersionsWeb.BeginUpdate()
            ' For example, the first click checks the latest version in each group and sets the
            ' counter to 1. The second click checks every version and sets it back to 0. A third
            ' click then changes nothing, since nothing is ever unchecked here.
            Select Case SelectAllClickNumber
                Case 0
                    For Each tnode As Windows.Forms.TreeNode In tvwVersionsWeb.Nodes
                        If TypeOf tnode Is VersionCollectionTreeNode Then
                            Dim BestVersionTNode As PeldenixVersionTreeNode = (CType(tnode, VersionCollectionTreeNode)).GetLatestVersionNode
                            If BestVersionTNode IsNot Nothing Then BestVersionTNode.Checked = True
                        End If
                    Next
                    SelectAllClickNumber = 1
                Case 1
                    For Each tnode As System.Windows.Forms.TreeNode In tvwVersionsWeb.Nodes
                        If TypeOf tnode Is VersionCollectionTreeNode Then
                            ' Every child of a file node must be a PeldenixVersionTreeNode,
                            ' because the typed loop variable casts each one.
                            For Each subnode As PeldenixVersionTreeNode In tnode.Nodes
                                subnode.Checked = True
                            Next
                        End If
                    Next
                    SelectAllClickNumber = 0
            End Select
        Finally
            tvwVersionsWeb.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks every version child under each collection node and resets the Select All cycle.
    ''' </summary>
    Private Sub tbbUnselectAllWeb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbUnselectAllWeb.Click
        Try
            tvwVersionsWeb.BeginUpdate()
            For Each tnode As System.Windows.Forms.TreeNode In tvwVersionsWeb.Nodes
                If TypeOf tnode Is VersionCollectionTreeNode Then
                    For Each subnode As PeldenixVersionTreeNode In tnode.Nodes
                        subnode.Checked = False
                    Next
                End If
            Next
            SelectAllClickNumber = 0
        Finally
            tvwVersionsWeb.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. When the file is missing, vscFromLocal is not replaced, but the
    ''' result is False, so the completion handler clears the tree anyway.
    ''' </summary>
    Private Sub bgwLocalVersionFile_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwLocalVersionFile.DoWork
        If File.Exists(My.Settings.LocalVersionsSummaryLocation) AndAlso Not String.IsNullOrEmpty(My.Settings.LocalVersionsSummaryLocation) Then
            vscFromLocal = New CVersionSummaryCollection
            e.Result = vscFromLocal.LoadFromFile(My.Settings.LocalVersionsSummaryLocation)
        Else
            e.Result = False
        End If
    End Sub

    Private Sub bgwLocalVersionFile_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwLocalVersionFile.RunWorkerCompleted
        ' AndAlso matters here, because reading e.Result throws when the worker raised an error or
        ' was cancelled. Cancelled and Error must be checked first.
        If Not e.Cancelled AndAlso Not bgwLocalVersionFile.CancellationPending AndAlso e.Error Is Nothing AndAlso e.Result = True Then
            SetVersionsFile(tvwVersionsLocal, vscFromLocal)
        Else
            tvwVersionsLocal.Nodes.Clear()
        End If
        ' Set on every path, including cancel and failure, so SetMousePointer can restore the
        ' cursor.
        SyncLock SyncObj
            _RefreshLocalFinished = True
        End SyncLock
        SetMousePointer()
    End Sub

    ''' <summary>
    ''' The settings dialog is shown modally and then disposed by the Using block. Its result is not
    ''' used here.
    ''' </summary>
    Private Sub tsmiEditSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiEditSettings.Click
        Using dlg As New dlgDownloadVersionsSettings
            dlg.ShowDialog()
        End Using
    End Sub
End Class
