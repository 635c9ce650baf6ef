<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgDownloadVersions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("No Internet Connection Available")
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dlgDownloadVersions))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.tvwVersionsWeb = New WelsaDex.VersionsTreeView(Me.components)
        Me.tsWeb = New System.Windows.Forms.ToolStrip()
        Me.tbbSelectAllWeb = New System.Windows.Forms.ToolStripButton()
        Me.tbbUnselectAllWeb = New System.Windows.Forms.ToolStripButton()
        Me.tbbExpandWebTree = New System.Windows.Forms.ToolStripButton()
        Me.tbbSelectMostRecent = New System.Windows.Forms.ToolStripButton()
        Me.tbbRefreshVersionsFromWeb = New System.Windows.Forms.ToolStripButton()
        Me.tbbTransferFiles = New System.Windows.Forms.ToolStripButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.tvwVersionsLocal = New WelsaDex.VersionsTreeView(Me.components)
        Me.tsLocal = New System.Windows.Forms.ToolStrip()
        Me.tbbExpandLocalTree = New System.Windows.Forms.ToolStripButton()
        Me.tbbRefreshVersionFromDisk = New System.Windows.Forms.ToolStripButton()
        Me.tbbBrowseForFile = New System.Windows.Forms.ToolStripButton()
        Me.ofdOpenVersionsFile = New System.Windows.Forms.OpenFileDialog()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiEditSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgwVersionFileDownloader = New System.ComponentModel.BackgroundWorker()
        Me.bgwLocalVersionFile = New System.ComponentModel.BackgroundWorker()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.tsWeb.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tsLocal.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(527, 363)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Enabled = False
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.GroupBox2)
        Me.SplitContainer1.Size = New System.Drawing.Size(682, 357)
        Me.SplitContainer1.SplitterDistance = 335
        Me.SplitContainer1.TabIndex = 4
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.tvwVersionsWeb)
        Me.GroupBox1.Controls.Add(Me.tsWeb)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(335, 357)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Available from the website"
        '
        'tvwVersionsWeb
        '
        Me.tvwVersionsWeb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwVersionsWeb.Location = New System.Drawing.Point(3, 41)
        Me.tvwVersionsWeb.Name = "tvwVersionsWeb"
        TreeNode2.Name = "Node0"
        TreeNode2.Text = "No Internet Connection Available"
        Me.tvwVersionsWeb.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode2})
        Me.tvwVersionsWeb.SetChildrenAndParentsRecursively = True
        Me.tvwVersionsWeb.ShowLines = False
        Me.tvwVersionsWeb.Size = New System.Drawing.Size(329, 313)
        Me.tvwVersionsWeb.TabIndex = 1
        '
        'tsWeb
        '
        Me.tsWeb.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsWeb.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbbSelectAllWeb, Me.tbbUnselectAllWeb, Me.tbbExpandWebTree, Me.tbbSelectMostRecent, Me.tbbRefreshVersionsFromWeb, Me.tbbTransferFiles})
        Me.tsWeb.Location = New System.Drawing.Point(3, 16)
        Me.tsWeb.Name = "tsWeb"
        Me.tsWeb.Size = New System.Drawing.Size(329, 25)
        Me.tsWeb.TabIndex = 4
        Me.tsWeb.Text = "ToolStrip1"
        '
        'tbbSelectAllWeb
        '
        Me.tbbSelectAllWeb.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbSelectAllWeb.Enabled = False
        Me.tbbSelectAllWeb.Image = CType(resources.GetObject("tbbSelectAllWeb.Image"), System.Drawing.Image)
        Me.tbbSelectAllWeb.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbSelectAllWeb.Name = "tbbSelectAllWeb"
        Me.tbbSelectAllWeb.Size = New System.Drawing.Size(23, 22)
        Me.tbbSelectAllWeb.Text = "Select All"
        Me.tbbSelectAllWeb.ToolTipText = "Click once to select the most recent versions of all the files. Click again to se" & _
            "lect all the versions of all the files."
        '
        'tbbUnselectAllWeb
        '
        Me.tbbUnselectAllWeb.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbUnselectAllWeb.Enabled = False
        Me.tbbUnselectAllWeb.Image = CType(resources.GetObject("tbbUnselectAllWeb.Image"), System.Drawing.Image)
        Me.tbbUnselectAllWeb.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbUnselectAllWeb.Name = "tbbUnselectAllWeb"
        Me.tbbUnselectAllWeb.Size = New System.Drawing.Size(23, 22)
        Me.tbbUnselectAllWeb.Text = "Unselect All"
        '
        'tbbExpandWebTree
        '
        Me.tbbExpandWebTree.CheckOnClick = True
        Me.tbbExpandWebTree.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbExpandWebTree.Enabled = False
        Me.tbbExpandWebTree.Image = CType(resources.GetObject("tbbExpandWebTree.Image"), System.Drawing.Image)
        Me.tbbExpandWebTree.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbExpandWebTree.Name = "tbbExpandWebTree"
        Me.tbbExpandWebTree.Size = New System.Drawing.Size(23, 22)
        Me.tbbExpandWebTree.Text = "Expand Tree"
        Me.tbbExpandWebTree.ToolTipText = "Expand Tree"
        '
        'tbbSelectMostRecent
        '
        Me.tbbSelectMostRecent.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbSelectMostRecent.Enabled = False
        Me.tbbSelectMostRecent.Image = CType(resources.GetObject("tbbSelectMostRecent.Image"), System.Drawing.Image)
        Me.tbbSelectMostRecent.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbSelectMostRecent.Name = "tbbSelectMostRecent"
        Me.tbbSelectMostRecent.Size = New System.Drawing.Size(23, 22)
        Me.tbbSelectMostRecent.Text = "Most Recent"
        Me.tbbSelectMostRecent.ToolTipText = "Most Recent Versions"
        Me.tbbSelectMostRecent.Visible = False
        '
        'tbbRefreshVersionsFromWeb
        '
        Me.tbbRefreshVersionsFromWeb.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbRefreshVersionsFromWeb.Image = CType(resources.GetObject("tbbRefreshVersionsFromWeb.Image"), System.Drawing.Image)
        Me.tbbRefreshVersionsFromWeb.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbRefreshVersionsFromWeb.Name = "tbbRefreshVersionsFromWeb"
        Me.tbbRefreshVersionsFromWeb.Size = New System.Drawing.Size(23, 22)
        Me.tbbRefreshVersionsFromWeb.Text = "Refresh"
        '
        'tbbTransferFiles
        '
        Me.tbbTransferFiles.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbTransferFiles.Enabled = False
        Me.tbbTransferFiles.Image = CType(resources.GetObject("tbbTransferFiles.Image"), System.Drawing.Image)
        Me.tbbTransferFiles.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbTransferFiles.Name = "tbbTransferFiles"
        Me.tbbTransferFiles.Size = New System.Drawing.Size(23, 22)
        Me.tbbTransferFiles.Text = "Transfer >>>"
        Me.tbbTransferFiles.ToolTipText = "Transfer"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.tvwVersionsLocal)
        Me.GroupBox2.Controls.Add(Me.tsLocal)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(343, 357)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Available on this computer"
        '
        'tvwVersionsLocal
        '
        Me.tvwVersionsLocal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwVersionsLocal.HideSelection = False
        Me.tvwVersionsLocal.Location = New System.Drawing.Point(3, 41)
        Me.tvwVersionsLocal.Name = "tvwVersionsLocal"
        Me.tvwVersionsLocal.SetChildrenAndParentsRecursively = False
        Me.tvwVersionsLocal.Size = New System.Drawing.Size(337, 313)
        Me.tvwVersionsLocal.TabIndex = 1
        '
        'tsLocal
        '
        Me.tsLocal.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsLocal.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbbExpandLocalTree, Me.tbbRefreshVersionFromDisk, Me.tbbBrowseForFile})
        Me.tsLocal.Location = New System.Drawing.Point(3, 16)
        Me.tsLocal.Name = "tsLocal"
        Me.tsLocal.Size = New System.Drawing.Size(337, 25)
        Me.tsLocal.TabIndex = 5
        Me.tsLocal.Text = "ToolStrip2"
        '
        'tbbExpandLocalTree
        '
        Me.tbbExpandLocalTree.CheckOnClick = True
        Me.tbbExpandLocalTree.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbExpandLocalTree.Enabled = False
        Me.tbbExpandLocalTree.Image = CType(resources.GetObject("tbbExpandLocalTree.Image"), System.Drawing.Image)
        Me.tbbExpandLocalTree.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbExpandLocalTree.Name = "tbbExpandLocalTree"
        Me.tbbExpandLocalTree.Size = New System.Drawing.Size(23, 22)
        Me.tbbExpandLocalTree.Text = "Expand Tree"
        Me.tbbExpandLocalTree.ToolTipText = "Expand Tree"
        '
        'tbbRefreshVersionFromDisk
        '
        Me.tbbRefreshVersionFromDisk.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbRefreshVersionFromDisk.Image = CType(resources.GetObject("tbbRefreshVersionFromDisk.Image"), System.Drawing.Image)
        Me.tbbRefreshVersionFromDisk.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbRefreshVersionFromDisk.Name = "tbbRefreshVersionFromDisk"
        Me.tbbRefreshVersionFromDisk.Size = New System.Drawing.Size(23, 22)
        Me.tbbRefreshVersionFromDisk.Text = "Refresh"
        '
        'tbbBrowseForFile
        '
        Me.tbbBrowseForFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tbbBrowseForFile.Image = CType(resources.GetObject("tbbBrowseForFile.Image"), System.Drawing.Image)
        Me.tbbBrowseForFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbBrowseForFile.Name = "tbbBrowseForFile"
        Me.tbbBrowseForFile.Size = New System.Drawing.Size(23, 22)
        Me.tbbBrowseForFile.Text = "Browse"
        '
        'ofdOpenVersionsFile
        '
        Me.ofdOpenVersionsFile.FileName = "VersionsSummary.xml"
        Me.ofdOpenVersionsFile.Filter = "Versions Summary File (VersionsSummary.xml)|*.xml|All Files (*.*)|*.*"
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.AutoScroll = True
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.TableLayoutPanel1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(685, 404)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(685, 428)
        Me.ToolStripContainer1.TabIndex = 5
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.MenuStrip1)
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(685, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiEditSettings})
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'tsmiEditSettings
        '
        Me.tsmiEditSettings.Name = "tsmiEditSettings"
        Me.tsmiEditSettings.Size = New System.Drawing.Size(152, 22)
        Me.tsmiEditSettings.Text = "Edit Settings"
        '
        'bgwVersionFileDownloader
        '
        Me.bgwVersionFileDownloader.WorkerSupportsCancellation = True
        '
        'bgwLocalVersionFile
        '
        Me.bgwLocalVersionFile.WorkerSupportsCancellation = True
        '
        'dlgDownloadVersions
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(685, 428)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgDownloadVersions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "View Versions"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tsWeb.ResumeLayout(False)
        Me.tsWeb.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.tsLocal.ResumeLayout(False)
        Me.tsLocal.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents tvwVersionsWeb As WelsaDex.VersionsTreeView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents tvwVersionsLocal As WelsaDex.VersionsTreeView
    Friend WithEvents tsWeb As System.Windows.Forms.ToolStrip
    Friend WithEvents tbbExpandWebTree As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbSelectMostRecent As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbRefreshVersionsFromWeb As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbTransferFiles As System.Windows.Forms.ToolStripButton
    Friend WithEvents ofdOpenVersionsFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents tbbSelectAllWeb As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbUnselectAllWeb As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsLocal As System.Windows.Forms.ToolStrip
    Friend WithEvents tbbExpandLocalTree As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbRefreshVersionFromDisk As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbBrowseForFile As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiEditSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bgwVersionFileDownloader As System.ComponentModel.BackgroundWorker
    Friend WithEvents bgwLocalVersionFile As System.ComponentModel.BackgroundWorker

End Class
