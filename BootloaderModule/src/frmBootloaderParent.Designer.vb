Partial Class frmBootloaderParent
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer. Private, because the derived forms' designers declare
    'their own.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.MenuItem
    Friend WithEvents tbBootloader As System.Windows.Forms.ToolBar
    Friend WithEvents tbbOpen As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbClearData As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbBootloadOn As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbSend As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbStop As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbReadEEPROM As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbVersions As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbUpdateVersions As System.Windows.Forms.ToolBarButton
    Friend WithEvents imlBootloader As System.Windows.Forms.ImageList
    Friend WithEvents imlDipSwitches As System.Windows.Forms.ImageList
    Friend WithEvents panTop As System.Windows.Forms.Panel
    Friend WithEvents grpTargetAddress As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowDipswitches As System.Windows.Forms.CheckBox
    Friend WithEvents nudAddress As System.Windows.Forms.NumericUpDown
    Friend WithEvents panDipSwitches As System.Windows.Forms.Panel
    Friend WithEvents lblON As System.Windows.Forms.Label
    Friend WithEvents picByte0 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte1 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte2 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte3 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte4 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte5 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte6 As System.Windows.Forms.PictureBox
    Friend WithEvents picByte7 As System.Windows.Forms.PictureBox
    Friend WithEvents grpVoltage As System.Windows.Forms.GroupBox
    Friend WithEvents nudVoltage As System.Windows.Forms.NumericUpDown
    Friend WithEvents grpCodeFile As System.Windows.Forms.GroupBox
    Friend WithEvents lblCodeProduct As System.Windows.Forms.Label
    Friend WithEvents txtCodeProduct As System.Windows.Forms.TextBox
    Friend WithEvents lblCodeFirmWareVersion As System.Windows.Forms.Label
    Friend WithEvents txtCodeFirmWareVersion As System.Windows.Forms.TextBox
    Friend WithEvents lblCodeHardwareVersion As System.Windows.Forms.Label
    Friend WithEvents txtCodeHardwareVersion As System.Windows.Forms.TextBox
    Friend WithEvents btnClearSendInfo As System.Windows.Forms.Button
    Friend WithEvents rtbSendInfo As System.Windows.Forms.RichTextBox
    Friend WithEvents stbStatus As Objects.CProgressStatus
    Friend WithEvents stbpFileName As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpBootloaderStatus As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpBootloaderDevice As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpTargetPower As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpInfo As System.Windows.Forms.StatusBarPanel
    Friend WithEvents stbpProgress As System.Windows.Forms.StatusBarPanel

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmBootloaderParent))
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuSettings = New System.Windows.Forms.MenuItem
        Me.tbBootloader = New System.Windows.Forms.ToolBar
        Me.tbbOpen = New System.Windows.Forms.ToolBarButton
        Me.tbbClearData = New System.Windows.Forms.ToolBarButton
        Me.tbbBootloadOn = New System.Windows.Forms.ToolBarButton
        Me.tbbSend = New System.Windows.Forms.ToolBarButton
        Me.tbbStop = New System.Windows.Forms.ToolBarButton
        Me.tbbReadEEPROM = New System.Windows.Forms.ToolBarButton
        Me.tbbVersions = New System.Windows.Forms.ToolBarButton
        Me.tbbUpdateVersions = New System.Windows.Forms.ToolBarButton
        Me.imlBootloader = New System.Windows.Forms.ImageList(Me.components)
        Me.imlDipSwitches = New System.Windows.Forms.ImageList(Me.components)
        Me.panTop = New System.Windows.Forms.Panel
        Me.grpTargetAddress = New System.Windows.Forms.GroupBox
        Me.chkShowDipswitches = New System.Windows.Forms.CheckBox
        Me.nudAddress = New System.Windows.Forms.NumericUpDown
        Me.panDipSwitches = New System.Windows.Forms.Panel
        Me.lblON = New System.Windows.Forms.Label
        Me.picByte0 = New System.Windows.Forms.PictureBox
        Me.picByte1 = New System.Windows.Forms.PictureBox
        Me.picByte2 = New System.Windows.Forms.PictureBox
        Me.picByte3 = New System.Windows.Forms.PictureBox
        Me.picByte4 = New System.Windows.Forms.PictureBox
        Me.picByte5 = New System.Windows.Forms.PictureBox
        Me.picByte6 = New System.Windows.Forms.PictureBox
        Me.picByte7 = New System.Windows.Forms.PictureBox
        Me.grpVoltage = New System.Windows.Forms.GroupBox
        Me.nudVoltage = New System.Windows.Forms.NumericUpDown
        Me.grpCodeFile = New System.Windows.Forms.GroupBox
        Me.lblCodeProduct = New System.Windows.Forms.Label
        Me.txtCodeProduct = New System.Windows.Forms.TextBox
        Me.lblCodeFirmWareVersion = New System.Windows.Forms.Label
        Me.txtCodeFirmWareVersion = New System.Windows.Forms.TextBox
        Me.lblCodeHardwareVersion = New System.Windows.Forms.Label
        Me.txtCodeHardwareVersion = New System.Windows.Forms.TextBox
        Me.btnClearSendInfo = New System.Windows.Forms.Button
        Me.rtbSendInfo = New System.Windows.Forms.RichTextBox
        Me.stbStatus = New Objects.CProgressStatus
        Me.stbpFileName = New System.Windows.Forms.StatusBarPanel
        Me.stbpBootloaderStatus = New System.Windows.Forms.StatusBarPanel
        Me.stbpBootloaderDevice = New System.Windows.Forms.StatusBarPanel
        Me.stbpTargetPower = New System.Windows.Forms.StatusBarPanel
        Me.stbpInfo = New System.Windows.Forms.StatusBarPanel
        Me.stbpProgress = New System.Windows.Forms.StatusBarPanel
        Me.panTop.SuspendLayout()
        Me.grpTargetAddress.SuspendLayout()
        CType(Me.nudAddress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panDipSwitches.SuspendLayout()
        Me.grpVoltage.SuspendLayout()
        CType(Me.nudVoltage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCodeFile.SuspendLayout()
        CType(Me.stbpFileName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpBootloaderStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpBootloaderDevice, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpTargetPower, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.stbpProgress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuSettings})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.Text = "&File"
        '
        'mnuSettings
        '
        Me.mnuSettings.Index = 1
        Me.mnuSettings.Text = "&Settings"
        '
        'tbBootloader
        '
        Me.tbBootloader.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.tbBootloader.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.tbbOpen, Me.tbbClearData, Me.tbbBootloadOn, Me.tbbSend, Me.tbbStop, Me.tbbReadEEPROM, Me.tbbVersions, Me.tbbUpdateVersions})
        Me.tbBootloader.DropDownArrows = True
        Me.tbBootloader.ImageList = Me.imlBootloader
        Me.tbBootloader.Location = New System.Drawing.Point(0, 0)
        Me.tbBootloader.Name = "tbBootloader"
        Me.tbBootloader.ShowToolTips = True
        Me.tbBootloader.Size = New System.Drawing.Size(760, 28)
        Me.tbBootloader.TabIndex = 0
        Me.tbBootloader.TextAlign = System.Windows.Forms.ToolBarTextAlign.Right
        '
        'tbbOpen
        '
        Me.tbbOpen.ImageIndex = 0
        Me.tbbOpen.Text = "Open"
        Me.tbbOpen.ToolTipText = "Open an upgrade file"
        '
        'tbbClearData
        '
        Me.tbbClearData.ImageIndex = 1
        Me.tbbClearData.Text = "Clear"
        Me.tbbClearData.ToolTipText = "Clear the upgrade file's data"
        '
        'tbbBootloadOn
        '
        Me.tbbBootloadOn.ImageIndex = 2
        Me.tbbBootloadOn.Style = System.Windows.Forms.ToolBarButtonStyle.ToggleButton
        Me.tbbBootloadOn.Text = "Bootloader"
        Me.tbbBootloadOn.ToolTipText = "Switch the target's bootloader on or off"
        '
        'tbbSend
        '
        Me.tbbSend.Enabled = False
        Me.tbbSend.ImageIndex = 3
        Me.tbbSend.Text = "Send"
        Me.tbbSend.ToolTipText = "Send the upgrade file to the target"
        '
        'tbbStop
        '
        Me.tbbStop.Enabled = False
        Me.tbbStop.ImageIndex = 4
        Me.tbbStop.Text = "Stop"
        Me.tbbStop.ToolTipText = "Stop sending"
        '
        'tbbReadEEPROM
        '
        Me.tbbReadEEPROM.Enabled = False
        Me.tbbReadEEPROM.ImageIndex = 5
        Me.tbbReadEEPROM.Text = "EEPROM"
        Me.tbbReadEEPROM.ToolTipText = "Read an EEPROM location of the target"
        '
        'tbbVersions
        '
        Me.tbbVersions.Enabled = False
        Me.tbbVersions.ImageIndex = 6
        Me.tbbVersions.Text = "Versions"
        Me.tbbVersions.ToolTipText = "Read the target's versions"
        '
        'tbbUpdateVersions
        '
        Me.tbbUpdateVersions.Enabled = False
        Me.tbbUpdateVersions.ImageIndex = 7
        Me.tbbUpdateVersions.Text = "Write Versions"
        Me.tbbUpdateVersions.ToolTipText = "Write the upgrade file's versions to the target"
        '
        'imlBootloader
        '
        ' Eleven images: the buttons here use 0 to 7, the derived forms' buttons the rest.
        Me.imlBootloader.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlBootloader.TransparentColor = System.Drawing.Color.Transparent
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image0"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image1"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image2"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image3"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image4"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image5"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image6"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image7"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image8"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image9"), System.Drawing.Image))
        Me.imlBootloader.Images.Add(CType(resources.GetObject("imlBootloader.Image10"), System.Drawing.Image))
        '
        'imlDipSwitches
        '
        ' Image 0 is a switch that is off, image 1 a switch that is on.
        Me.imlDipSwitches.ImageSize = New System.Drawing.Size(11, 24)
        Me.imlDipSwitches.TransparentColor = System.Drawing.Color.Transparent
        Me.imlDipSwitches.Images.Add(CType(resources.GetObject("imlDipSwitches.Image0"), System.Drawing.Image))
        Me.imlDipSwitches.Images.Add(CType(resources.GetObject("imlDipSwitches.Image1"), System.Drawing.Image))
        '
        'panTop
        '
        Me.panTop.Controls.Add(Me.btnClearSendInfo)
        Me.panTop.Controls.Add(Me.grpCodeFile)
        Me.panTop.Controls.Add(Me.grpVoltage)
        Me.panTop.Controls.Add(Me.grpTargetAddress)
        Me.panTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.panTop.Location = New System.Drawing.Point(0, 28)
        Me.panTop.Name = "panTop"
        Me.panTop.Size = New System.Drawing.Size(760, 50)
        Me.panTop.TabIndex = 1
        '
        'grpTargetAddress
        '
        Me.grpTargetAddress.Controls.Add(Me.chkShowDipswitches)
        Me.grpTargetAddress.Controls.Add(Me.nudAddress)
        Me.grpTargetAddress.Controls.Add(Me.panDipSwitches)
        Me.grpTargetAddress.Location = New System.Drawing.Point(0, 0)
        Me.grpTargetAddress.Name = "grpTargetAddress"
        Me.grpTargetAddress.Size = New System.Drawing.Size(240, 48)
        Me.grpTargetAddress.TabIndex = 0
        Me.grpTargetAddress.TabStop = False
        Me.grpTargetAddress.Text = "Target Address"
        '
        'chkShowDipswitches
        '
        Me.chkShowDipswitches.Checked = True
        Me.chkShowDipswitches.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowDipswitches.Location = New System.Drawing.Point(6, 18)
        Me.chkShowDipswitches.Name = "chkShowDipswitches"
        Me.chkShowDipswitches.Size = New System.Drawing.Size(72, 20)
        Me.chkShowDipswitches.TabIndex = 0
        Me.chkShowDipswitches.Text = "Switches"
        '
        'nudAddress
        '
        Me.nudAddress.Location = New System.Drawing.Point(188, 18)
        Me.nudAddress.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudAddress.Name = "nudAddress"
        Me.nudAddress.Size = New System.Drawing.Size(44, 20)
        Me.nudAddress.TabIndex = 2
        '
        'panDipSwitches
        '
        Me.panDipSwitches.Controls.Add(Me.lblON)
        Me.panDipSwitches.Controls.Add(Me.picByte7)
        Me.panDipSwitches.Controls.Add(Me.picByte6)
        Me.panDipSwitches.Controls.Add(Me.picByte5)
        Me.panDipSwitches.Controls.Add(Me.picByte4)
        Me.panDipSwitches.Controls.Add(Me.picByte3)
        Me.panDipSwitches.Controls.Add(Me.picByte2)
        Me.panDipSwitches.Controls.Add(Me.picByte1)
        Me.panDipSwitches.Controls.Add(Me.picByte0)
        Me.panDipSwitches.Location = New System.Drawing.Point(80, 16)
        Me.panDipSwitches.Name = "panDipSwitches"
        Me.panDipSwitches.Size = New System.Drawing.Size(104, 26)
        Me.panDipSwitches.TabIndex = 1
        '
        'lblON
        '
        Me.lblON.Font = New System.Drawing.Font("Microsoft Sans Serif", 5.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblON.Location = New System.Drawing.Point(0, 0)
        Me.lblON.Name = "lblON"
        Me.lblON.Size = New System.Drawing.Size(15, 10)
        Me.lblON.TabIndex = 0
        Me.lblON.Text = "ON"
        '
        'picByte7
        '
        Me.picByte7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte7.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte7.Location = New System.Drawing.Point(15, 0)
        Me.picByte7.Name = "picByte7"
        Me.picByte7.Size = New System.Drawing.Size(11, 24)
        Me.picByte7.TabStop = False
        '
        'picByte6
        '
        Me.picByte6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte6.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte6.Location = New System.Drawing.Point(26, 0)
        Me.picByte6.Name = "picByte6"
        Me.picByte6.Size = New System.Drawing.Size(11, 24)
        Me.picByte6.TabStop = False
        '
        'picByte5
        '
        Me.picByte5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte5.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte5.Location = New System.Drawing.Point(37, 0)
        Me.picByte5.Name = "picByte5"
        Me.picByte5.Size = New System.Drawing.Size(11, 24)
        Me.picByte5.TabStop = False
        '
        'picByte4
        '
        Me.picByte4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte4.Location = New System.Drawing.Point(48, 0)
        Me.picByte4.Name = "picByte4"
        Me.picByte4.Size = New System.Drawing.Size(11, 24)
        Me.picByte4.TabStop = False
        '
        'picByte3
        '
        Me.picByte3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte3.Location = New System.Drawing.Point(59, 0)
        Me.picByte3.Name = "picByte3"
        Me.picByte3.Size = New System.Drawing.Size(11, 24)
        Me.picByte3.TabStop = False
        '
        'picByte2
        '
        Me.picByte2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte2.Location = New System.Drawing.Point(70, 0)
        Me.picByte2.Name = "picByte2"
        Me.picByte2.Size = New System.Drawing.Size(11, 24)
        Me.picByte2.TabStop = False
        '
        'picByte1
        '
        Me.picByte1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte1.Location = New System.Drawing.Point(81, 0)
        Me.picByte1.Name = "picByte1"
        Me.picByte1.Size = New System.Drawing.Size(11, 24)
        Me.picByte1.TabStop = False
        '
        'picByte0
        '
        Me.picByte0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picByte0.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picByte0.Location = New System.Drawing.Point(92, 0)
        Me.picByte0.Name = "picByte0"
        Me.picByte0.Size = New System.Drawing.Size(11, 24)
        Me.picByte0.TabStop = False
        '
        'grpVoltage
        '
        Me.grpVoltage.Controls.Add(Me.nudVoltage)
        Me.grpVoltage.Location = New System.Drawing.Point(244, 0)
        Me.grpVoltage.Name = "grpVoltage"
        Me.grpVoltage.Size = New System.Drawing.Size(64, 48)
        Me.grpVoltage.TabIndex = 1
        Me.grpVoltage.TabStop = False
        Me.grpVoltage.Text = "Voltage"
        '
        'nudVoltage
        '
        Me.nudVoltage.Location = New System.Drawing.Point(8, 18)
        Me.nudVoltage.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudVoltage.Name = "nudVoltage"
        Me.nudVoltage.Size = New System.Drawing.Size(48, 20)
        Me.nudVoltage.TabIndex = 0
        Me.nudVoltage.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'grpCodeFile
        '
        Me.grpCodeFile.Controls.Add(Me.lblCodeProduct)
        Me.grpCodeFile.Controls.Add(Me.txtCodeProduct)
        Me.grpCodeFile.Controls.Add(Me.lblCodeFirmWareVersion)
        Me.grpCodeFile.Controls.Add(Me.txtCodeFirmWareVersion)
        Me.grpCodeFile.Controls.Add(Me.lblCodeHardwareVersion)
        Me.grpCodeFile.Controls.Add(Me.txtCodeHardwareVersion)
        Me.grpCodeFile.Location = New System.Drawing.Point(364, 0)
        Me.grpCodeFile.Name = "grpCodeFile"
        Me.grpCodeFile.Size = New System.Drawing.Size(330, 48)
        Me.grpCodeFile.TabIndex = 2
        Me.grpCodeFile.TabStop = False
        Me.grpCodeFile.Text = "Upgrade File"
        '
        'lblCodeProduct
        '
        Me.lblCodeProduct.Location = New System.Drawing.Point(6, 21)
        Me.lblCodeProduct.Name = "lblCodeProduct"
        Me.lblCodeProduct.Size = New System.Drawing.Size(46, 16)
        Me.lblCodeProduct.TabIndex = 0
        Me.lblCodeProduct.Text = "Product"
        '
        'txtCodeProduct
        '
        Me.txtCodeProduct.Location = New System.Drawing.Point(52, 18)
        Me.txtCodeProduct.Name = "txtCodeProduct"
        Me.txtCodeProduct.ReadOnly = True
        Me.txtCodeProduct.Size = New System.Drawing.Size(50, 20)
        Me.txtCodeProduct.TabIndex = 1
        '
        'lblCodeFirmWareVersion
        '
        Me.lblCodeFirmWareVersion.Location = New System.Drawing.Point(108, 21)
        Me.lblCodeFirmWareVersion.Name = "lblCodeFirmWareVersion"
        Me.lblCodeFirmWareVersion.Size = New System.Drawing.Size(52, 16)
        Me.lblCodeFirmWareVersion.TabIndex = 2
        Me.lblCodeFirmWareVersion.Text = "Firmware"
        '
        'txtCodeFirmWareVersion
        '
        Me.txtCodeFirmWareVersion.Location = New System.Drawing.Point(160, 18)
        Me.txtCodeFirmWareVersion.Name = "txtCodeFirmWareVersion"
        Me.txtCodeFirmWareVersion.ReadOnly = True
        Me.txtCodeFirmWareVersion.Size = New System.Drawing.Size(56, 20)
        Me.txtCodeFirmWareVersion.TabIndex = 3
        '
        'lblCodeHardwareVersion
        '
        Me.lblCodeHardwareVersion.Location = New System.Drawing.Point(222, 21)
        Me.lblCodeHardwareVersion.Name = "lblCodeHardwareVersion"
        Me.lblCodeHardwareVersion.Size = New System.Drawing.Size(54, 16)
        Me.lblCodeHardwareVersion.TabIndex = 4
        Me.lblCodeHardwareVersion.Text = "Hardware"
        '
        'txtCodeHardwareVersion
        '
        Me.txtCodeHardwareVersion.Location = New System.Drawing.Point(276, 18)
        Me.txtCodeHardwareVersion.Name = "txtCodeHardwareVersion"
        Me.txtCodeHardwareVersion.ReadOnly = True
        Me.txtCodeHardwareVersion.Size = New System.Drawing.Size(46, 20)
        Me.txtCodeHardwareVersion.TabIndex = 5
        '
        'btnClearSendInfo
        '
        Me.btnClearSendInfo.Location = New System.Drawing.Point(700, 16)
        Me.btnClearSendInfo.Name = "btnClearSendInfo"
        Me.btnClearSendInfo.Size = New System.Drawing.Size(56, 24)
        Me.btnClearSendInfo.TabIndex = 3
        Me.btnClearSendInfo.Text = "Clear Log"
        '
        'rtbSendInfo
        '
        Me.rtbSendInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbSendInfo.Location = New System.Drawing.Point(0, 78)
        Me.rtbSendInfo.Name = "rtbSendInfo"
        Me.rtbSendInfo.ReadOnly = True
        Me.rtbSendInfo.Size = New System.Drawing.Size(760, 426)
        Me.rtbSendInfo.TabIndex = 2
        Me.rtbSendInfo.Text = ""
        '
        'stbStatus
        '
        Me.stbStatus.Location = New System.Drawing.Point(0, 504)
        Me.stbStatus.Name = "stbStatus"
        Me.stbStatus.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.stbpFileName, Me.stbpBootloaderStatus, Me.stbpBootloaderDevice, Me.stbpTargetPower, Me.stbpInfo, Me.stbpProgress})
        Me.stbStatus.ShowPanels = True
        Me.stbStatus.Size = New System.Drawing.Size(760, 22)
        Me.stbStatus.SizingGrip = False
        Me.stbStatus.TabIndex = 3
        '
        'stbpFileName
        '
        Me.stbpFileName.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.stbpFileName.Text = "No file"
        Me.stbpFileName.Width = 160
        '
        'stbpBootloaderStatus
        '
        Me.stbpBootloaderStatus.Text = "Bootloader OFF"
        Me.stbpBootloaderStatus.Width = 100
        '
        'stbpBootloaderDevice
        '
        Me.stbpBootloaderDevice.Text = "BID"
        Me.stbpBootloaderDevice.Width = 140
        '
        'stbpTargetPower
        '
        Me.stbpTargetPower.Text = "Target OFF"
        Me.stbpTargetPower.Width = 80
        '
        'stbpInfo
        '
        Me.stbpInfo.Width = 140
        '
        'stbpProgress
        '
        Me.stbpProgress.Style = System.Windows.Forms.StatusBarPanelStyle.OwnerDraw
        Me.stbpProgress.Width = 140
        '
        'frmBootloaderParent
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(760, 526)
        Me.Controls.Add(Me.rtbSendInfo)
        Me.Controls.Add(Me.panTop)
        Me.Controls.Add(Me.tbBootloader)
        Me.Controls.Add(Me.stbStatus)
        Me.Menu = Me.mnuMain
        Me.Name = "frmBootloaderParent"
        Me.Text = "Bootloader"
        Me.panTop.ResumeLayout(False)
        Me.grpTargetAddress.ResumeLayout(False)
        CType(Me.nudAddress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panDipSwitches.ResumeLayout(False)
        Me.grpVoltage.ResumeLayout(False)
        CType(Me.nudVoltage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCodeFile.ResumeLayout(False)
        CType(Me.stbpFileName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpBootloaderStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpBootloaderDevice, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpTargetPower, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpInfo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.stbpProgress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
