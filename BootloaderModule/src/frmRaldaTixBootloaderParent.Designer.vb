Partial Class frmRaldaTixBootloaderParent

#Region " Windows Form Designer generated code "

    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblDipSwitchNumbers As System.Windows.Forms.Label
    Friend WithEvents cmbDeviceType As System.Windows.Forms.ComboBox
    Friend WithEvents chkMultipleDevices As System.Windows.Forms.CheckBox
    Friend WithEvents btnBootloadMultipleDevices As System.Windows.Forms.Button
    Friend WithEvents lblUsingMultipleDevices As System.Windows.Forms.Label
    Friend WithEvents tbbMultipleDevices As System.Windows.Forms.ToolBarButton

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmRaldaTixBootloaderParent))
        Me.lblDipSwitchNumbers = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbDeviceType = New System.Windows.Forms.ComboBox
        Me.chkMultipleDevices = New System.Windows.Forms.CheckBox
        Me.btnBootloadMultipleDevices = New System.Windows.Forms.Button
        Me.lblUsingMultipleDevices = New System.Windows.Forms.Label
        Me.tbbMultipleDevices = New System.Windows.Forms.ToolBarButton
        Me.grpTargetAddress.SuspendLayout()
        CType(Me.nudAddress, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpFileName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpBootloaderStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpBootloaderDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpTargetPower, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpProgress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panDipSwitches.SuspendLayout()
        Me.SuspendLayout()
        '
        'picByte6
        '
        Me.picByte6.Image = CType(resources.GetObject("picByte6.Image"), System.Drawing.Image)
        Me.picByte6.Location = New System.Drawing.Point(26, 0)
        Me.picByte6.Name = "picByte6"
        Me.picByte6.Visible = False
        '
        'picByte5
        '
        Me.picByte5.Cursor = System.Windows.Forms.Cursors.No
        Me.picByte5.Image = CType(resources.GetObject("picByte5.Image"), System.Drawing.Image)
        Me.picByte5.Location = New System.Drawing.Point(37, 0)
        Me.picByte5.Name = "picByte5"
        Me.ToolTip1.SetToolTip(Me.picByte5, "End Of Line (EOL) temination")
        Me.picByte5.Visible = False
        '
        'picByte7
        '
        Me.picByte7.Image = CType(resources.GetObject("picByte7.Image"), System.Drawing.Image)
        Me.picByte7.Location = New System.Drawing.Point(15, 0)
        Me.picByte7.Name = "picByte7"
        Me.picByte7.Visible = False
        '
        'grpVoltage
        '
        Me.grpVoltage.Location = New System.Drawing.Point(324, 0)
        Me.grpVoltage.Name = "grpVoltage"
        Me.grpVoltage.Size = New System.Drawing.Size(32, 48)
        Me.grpVoltage.Visible = False
        '
        'grpTargetAddress
        '
        Me.grpTargetAddress.Controls.Add(Me.cmbDeviceType)
        Me.grpTargetAddress.Controls.Add(Me.chkMultipleDevices)
        Me.grpTargetAddress.Controls.Add(Me.btnBootloadMultipleDevices)
        Me.grpTargetAddress.Controls.Add(Me.lblDipSwitchNumbers)
        Me.grpTargetAddress.Controls.Add(Me.lblUsingMultipleDevices)
        Me.grpTargetAddress.Name = "grpTargetAddress"
        Me.grpTargetAddress.Size = New System.Drawing.Size(324, 48)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.chkShowDipswitches, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.lblUsingMultipleDevices, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.nudAddress, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.lblDipSwitchNumbers, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.btnBootloadMultipleDevices, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.chkMultipleDevices, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.panDipSwitches, 0)
        Me.grpTargetAddress.Controls.SetChildIndex(Me.cmbDeviceType, 0)
        '
        'stbStatus
        '
        Me.stbStatus.Name = "stbStatus"
        '
        'mnuFile
        '
        Me.mnuFile.Visible = False
        '
        'nudAddress
        '
        Me.nudAddress.Location = New System.Drawing.Point(188, 18)
        Me.nudAddress.Name = "nudAddress"
        Me.nudAddress.Value = New Decimal(New Integer() {0, 0, 0, 0})
        Me.nudAddress.Visible = False
        '
        'mnuSettings
        '
        Me.mnuSettings.Visible = False
        '
        'stbpBootloaderStatus
        '
        Me.stbpBootloaderStatus.Text = "Bootloader OFF"
        '
        'stbpBootloaderDevice
        '
        Me.stbpBootloaderDevice.Text = "BID Connected"
        '
        'stbpTargetPower
        '
        Me.stbpTargetPower.Text = "Target OFF"
        '
        'lblON
        '
        Me.lblON.Location = New System.Drawing.Point(23, 0)
        Me.lblON.Name = "lblON"
        Me.lblON.Visible = False
        '
        'picByte0
        '
        Me.picByte0.Image = CType(resources.GetObject("picByte0.Image"), System.Drawing.Image)
        Me.picByte0.Location = New System.Drawing.Point(92, 0)
        Me.picByte0.Name = "picByte0"
        Me.picByte0.Visible = False
        '
        'panDipSwitches
        '
        Me.panDipSwitches.Location = New System.Drawing.Point(80, 16)
        Me.panDipSwitches.Name = "panDipSwitches"
        Me.panDipSwitches.Visible = True
        '
        'picByte4
        '
        Me.picByte4.Image = CType(resources.GetObject("picByte4.Image"), System.Drawing.Image)
        Me.picByte4.Location = New System.Drawing.Point(48, 0)
        Me.picByte4.Name = "picByte4"
        Me.picByte4.Visible = False
        '
        'picByte2
        '
        Me.picByte2.Image = CType(resources.GetObject("picByte2.Image"), System.Drawing.Image)
        Me.picByte2.Location = New System.Drawing.Point(70, 0)
        Me.picByte2.Name = "picByte2"
        Me.picByte2.Visible = False
        '
        'tbbReadEEPROM
        '
        Me.tbbReadEEPROM.Enabled = False
        '
        'tbbUpdateVersions
        '
        Me.tbbUpdateVersions.Enabled = False
        '
        'tbbVersions
        '
        Me.tbbVersions.Enabled = False
        '
        'chkShowDipswitches
        '
        Me.chkShowDipswitches.Name = "chkShowDipswitches"
        Me.chkShowDipswitches.Visible = False
        '
        'tbBootloader
        '
        Me.tbBootloader.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.tbbMultipleDevices})
        Me.tbBootloader.Name = "tbBootloader"
        '
        'picByte3
        '
        Me.picByte3.Image = CType(resources.GetObject("picByte3.Image"), System.Drawing.Image)
        Me.picByte3.Location = New System.Drawing.Point(59, 0)
        Me.picByte3.Name = "picByte3"
        Me.picByte3.Visible = False
        '
        'picByte1
        '
        Me.picByte1.Image = CType(resources.GetObject("picByte1.Image"), System.Drawing.Image)
        Me.picByte1.Location = New System.Drawing.Point(81, 0)
        Me.picByte1.Name = "picByte1"
        Me.picByte1.Visible = False
        '
        'lblDipSwitchNumbers
        '
        Me.lblDipSwitchNumbers.Font = New System.Drawing.Font("Microsoft Sans Serif", 5.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDipSwitchNumbers.Location = New System.Drawing.Point(116, 40)
        Me.lblDipSwitchNumbers.Name = "lblDipSwitchNumbers"
        Me.lblDipSwitchNumbers.Size = New System.Drawing.Size(76, 6)
        Me.lblDipSwitchNumbers.TabIndex = 113
        Me.lblDipSwitchNumbers.Text = "1    2   3    4   5    6"
        Me.lblDipSwitchNumbers.Visible = False
        '
        'cmbDeviceType
        '
        Me.cmbDeviceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDeviceType.Items.AddRange(New Object() {"Controller", "Slave Head", "Take Up Head"})
        Me.cmbDeviceType.Location = New System.Drawing.Point(4, 18)
        Me.cmbDeviceType.Name = "cmbDeviceType"
        Me.cmbDeviceType.Size = New System.Drawing.Size(97, 21)
        Me.cmbDeviceType.TabIndex = 4
        '
        'chkMultipleDevices
        '
        Me.chkMultipleDevices.Enabled = False
        Me.chkMultipleDevices.Location = New System.Drawing.Point(240, 16)
        Me.chkMultipleDevices.Name = "chkMultipleDevices"
        Me.chkMultipleDevices.Size = New System.Drawing.Size(16, 24)
        Me.chkMultipleDevices.TabIndex = 108
        Me.chkMultipleDevices.Visible = False
        '
        'btnBootloadMultipleDevices
        '
        Me.btnBootloadMultipleDevices.Enabled = False
        Me.btnBootloadMultipleDevices.Location = New System.Drawing.Point(256, 18)
        Me.btnBootloadMultipleDevices.Name = "btnBootloadMultipleDevices"
        Me.btnBootloadMultipleDevices.Size = New System.Drawing.Size(96, 20)
        Me.btnBootloadMultipleDevices.TabIndex = 107
        Me.btnBootloadMultipleDevices.Text = "Multiple Devices"
        Me.btnBootloadMultipleDevices.Visible = False
        '
        'lblUsingMultipleDevices
        '
        Me.lblUsingMultipleDevices.Location = New System.Drawing.Point(68, 20)
        Me.lblUsingMultipleDevices.Name = "lblUsingMultipleDevices"
        Me.lblUsingMultipleDevices.Size = New System.Drawing.Size(168, 16)
        Me.lblUsingMultipleDevices.TabIndex = 109
        Me.lblUsingMultipleDevices.Text = "Send To Multiple Devices"
        Me.lblUsingMultipleDevices.Visible = False
        '
        'tbbMultipleDevices
        '
        Me.tbbMultipleDevices.Enabled = False
        Me.tbbMultipleDevices.ImageIndex = 10
        Me.tbbMultipleDevices.Tag = ""
        Me.tbbMultipleDevices.ToolTipText = "Bootload multiple devices"
        '
        'frmRaldaTixBootloaderParent
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(760, 526)
        Me.Name = "frmRaldaTixBootloaderParent"
        Me.grpTargetAddress.ResumeLayout(False)
        CType(Me.nudAddress, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpFileName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpBootloaderStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpBootloaderDevice, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpTargetPower, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpInfo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpProgress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panDipSwitches.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
