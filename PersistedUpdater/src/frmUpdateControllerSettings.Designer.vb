<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateControllerSettings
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.btnApply = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtUpdateLocation = New System.Windows.Forms.TextBox()
        Me.chkAutoDetectProxy = New System.Windows.Forms.CheckBox()
        Me.grpProxySettings = New System.Windows.Forms.GroupBox()
        Me.picErrorProxyAddress = New System.Windows.Forms.PictureBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.chkBypassProxyServerForLocalAddresses = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkProxyUsesDefaultCredentials = New System.Windows.Forms.CheckBox()
        Me.grpLogonDetails = New System.Windows.Forms.GroupBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtDomain = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.picErrorUpdateLocation = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudUpdateIntervalDays = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.nudUpdateIntervalHours = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnUpdateLocation = New System.Windows.Forms.Button()
        Me.fbdBrowseForUpdate = New System.Windows.Forms.FolderBrowserDialog()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.grpProxySettings.SuspendLayout()
        CType(Me.picErrorProxyAddress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpLogonDetails.SuspendLayout()
        CType(Me.picErrorUpdateLocation, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudUpdateIntervalDays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudUpdateIntervalHours, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnReset, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnApply, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(69, 308)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(354, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'btnReset
        '
        Me.btnReset.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnReset.Location = New System.Drawing.Point(5, 3)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(77, 23)
        Me.btnReset.TabIndex = 3
        Me.btnReset.Text = "Reset"
        '
        'btnApply
        '
        Me.btnApply.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnApply.Location = New System.Drawing.Point(93, 3)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(77, 23)
        Me.btnApply.TabIndex = 2
        Me.btnApply.Text = "Apply"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(270, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(77, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(181, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(77, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Update Location"
        '
        'txtUpdateLocation
        '
        Me.txtUpdateLocation.AutoCompleteCustomSource.AddRange(New String() {"http://www.updates.example/Updates/Software/"})
        Me.txtUpdateLocation.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtUpdateLocation.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtUpdateLocation.Location = New System.Drawing.Point(12, 25)
        Me.txtUpdateLocation.Name = "txtUpdateLocation"
        Me.txtUpdateLocation.Size = New System.Drawing.Size(383, 20)
        Me.txtUpdateLocation.TabIndex = 2
        '
        'chkAutoDetectProxy
        '
        Me.chkAutoDetectProxy.AutoSize = True
        Me.chkAutoDetectProxy.Location = New System.Drawing.Point(12, 93)
        Me.chkAutoDetectProxy.Name = "chkAutoDetectProxy"
        Me.chkAutoDetectProxy.Size = New System.Drawing.Size(188, 17)
        Me.chkAutoDetectProxy.TabIndex = 5
        Me.chkAutoDetectProxy.Text = "Automatically detect proxy settings"
        Me.chkAutoDetectProxy.UseVisualStyleBackColor = True
        '
        'grpProxySettings
        '
        Me.grpProxySettings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpProxySettings.Controls.Add(Me.picErrorProxyAddress)
        Me.grpProxySettings.Controls.Add(Me.txtPort)
        Me.grpProxySettings.Controls.Add(Me.chkBypassProxyServerForLocalAddresses)
        Me.grpProxySettings.Controls.Add(Me.Label3)
        Me.grpProxySettings.Controls.Add(Me.txtAddress)
        Me.grpProxySettings.Controls.Add(Me.Label2)
        Me.grpProxySettings.Controls.Add(Me.chkProxyUsesDefaultCredentials)
        Me.grpProxySettings.Controls.Add(Me.grpLogonDetails)
        Me.grpProxySettings.Location = New System.Drawing.Point(12, 114)
        Me.grpProxySettings.Name = "grpProxySettings"
        Me.grpProxySettings.Size = New System.Drawing.Size(411, 186)
        Me.grpProxySettings.TabIndex = 6
        Me.grpProxySettings.TabStop = False
        Me.grpProxySettings.Text = "Proxy Settings"
        '
        'picErrorProxyAddress
        '
        Me.picErrorProxyAddress.Location = New System.Drawing.Point(196, 17)
        Me.picErrorProxyAddress.Name = "picErrorProxyAddress"
        Me.picErrorProxyAddress.Size = New System.Drawing.Size(21, 20)
        Me.picErrorProxyAddress.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picErrorProxyAddress.TabIndex = 11
        Me.picErrorProxyAddress.TabStop = False
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(254, 17)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(56, 20)
        Me.txtPort.TabIndex = 10
        '
        'chkBypassProxyServerForLocalAddresses
        '
        Me.chkBypassProxyServerForLocalAddresses.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkBypassProxyServerForLocalAddresses.AutoSize = True
        Me.chkBypassProxyServerForLocalAddresses.Location = New System.Drawing.Point(6, 163)
        Me.chkBypassProxyServerForLocalAddresses.Name = "chkBypassProxyServerForLocalAddresses"
        Me.chkBypassProxyServerForLocalAddresses.Size = New System.Drawing.Size(211, 17)
        Me.chkBypassProxyServerForLocalAddresses.TabIndex = 5
        Me.chkBypassProxyServerForLocalAddresses.Text = "Bypass proxy server for local addresses"
        Me.chkBypassProxyServerForLocalAddresses.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(219, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(29, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Port:"
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(57, 17)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(139, 20)
        Me.txtAddress.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Address:"
        '
        'chkProxyUsesDefaultCredentials
        '
        Me.chkProxyUsesDefaultCredentials.AutoSize = True
        Me.chkProxyUsesDefaultCredentials.Location = New System.Drawing.Point(6, 43)
        Me.chkProxyUsesDefaultCredentials.Name = "chkProxyUsesDefaultCredentials"
        Me.chkProxyUsesDefaultCredentials.Size = New System.Drawing.Size(213, 17)
        Me.chkProxyUsesDefaultCredentials.TabIndex = 6
        Me.chkProxyUsesDefaultCredentials.Text = "Proxy uses default Windows credentials"
        Me.chkProxyUsesDefaultCredentials.UseVisualStyleBackColor = True
        '
        'grpLogonDetails
        '
        Me.grpLogonDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpLogonDetails.Controls.Add(Me.txtPassword)
        Me.grpLogonDetails.Controls.Add(Me.Label6)
        Me.grpLogonDetails.Controls.Add(Me.txtUsername)
        Me.grpLogonDetails.Controls.Add(Me.Label5)
        Me.grpLogonDetails.Controls.Add(Me.txtDomain)
        Me.grpLogonDetails.Controls.Add(Me.Label4)
        Me.grpLogonDetails.Location = New System.Drawing.Point(6, 66)
        Me.grpLogonDetails.Name = "grpLogonDetails"
        Me.grpLogonDetails.Size = New System.Drawing.Size(399, 91)
        Me.grpLogonDetails.TabIndex = 0
        Me.grpLogonDetails.TabStop = False
        Me.grpLogonDetails.Text = "Logon Details"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(68, 65)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(190, 20)
        Me.txtPassword.TabIndex = 14
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 68)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Password:"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(68, 39)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(190, 20)
        Me.txtUsername.TabIndex = 12
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 42)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Username:"
        '
        'txtDomain
        '
        Me.txtDomain.Location = New System.Drawing.Point(68, 13)
        Me.txtDomain.Name = "txtDomain"
        Me.txtDomain.Size = New System.Drawing.Size(190, 20)
        Me.txtDomain.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(46, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Domain:"
        '
        'picErrorUpdateLocation
        '
        Me.picErrorUpdateLocation.Location = New System.Drawing.Point(374, 51)
        Me.picErrorUpdateLocation.Name = "picErrorUpdateLocation"
        Me.picErrorUpdateLocation.Size = New System.Drawing.Size(21, 20)
        Me.picErrorUpdateLocation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picErrorUpdateLocation.TabIndex = 7
        Me.picErrorUpdateLocation.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 51)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(80, 13)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Update Interval"
        '
        'nudUpdateIntervalDays
        '
        Me.nudUpdateIntervalDays.Location = New System.Drawing.Point(12, 67)
        Me.nudUpdateIntervalDays.Name = "nudUpdateIntervalDays"
        Me.nudUpdateIntervalDays.Size = New System.Drawing.Size(39, 20)
        Me.nudUpdateIntervalDays.TabIndex = 10
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(50, 69)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(31, 13)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "Days"
        '
        'nudUpdateIntervalHours
        '
        Me.nudUpdateIntervalHours.Location = New System.Drawing.Point(83, 67)
        Me.nudUpdateIntervalHours.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.nudUpdateIntervalHours.Name = "nudUpdateIntervalHours"
        Me.nudUpdateIntervalHours.Size = New System.Drawing.Size(39, 20)
        Me.nudUpdateIntervalHours.TabIndex = 10
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(122, 69)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(35, 13)
        Me.Label10.TabIndex = 11
        Me.Label10.Text = "Hours"
        '
        'btnUpdateLocation
        '
        Me.btnUpdateLocation.Location = New System.Drawing.Point(398, 23)
        Me.btnUpdateLocation.Name = "btnUpdateLocation"
        Me.btnUpdateLocation.Size = New System.Drawing.Size(25, 23)
        Me.btnUpdateLocation.TabIndex = 12
        Me.btnUpdateLocation.Text = "..."
        Me.btnUpdateLocation.UseVisualStyleBackColor = True
        '
        'fbdBrowseForUpdate
        '
        Me.fbdBrowseForUpdate.Description = "Browse for the directory where the updates are situated."
        Me.fbdBrowseForUpdate.ShowNewFolderButton = False
        '
        'frmUpdateControllerSettings
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(435, 349)
        Me.Controls.Add(Me.btnUpdateLocation)
        Me.Controls.Add(Me.nudUpdateIntervalHours)
        Me.Controls.Add(Me.nudUpdateIntervalDays)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.picErrorUpdateLocation)
        Me.Controls.Add(Me.grpProxySettings)
        Me.Controls.Add(Me.chkAutoDetectProxy)
        Me.Controls.Add(Me.txtUpdateLocation)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdateControllerSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update Settings"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.grpProxySettings.ResumeLayout(False)
        Me.grpProxySettings.PerformLayout()
        CType(Me.picErrorProxyAddress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpLogonDetails.ResumeLayout(False)
        Me.grpLogonDetails.PerformLayout()
        CType(Me.picErrorUpdateLocation, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudUpdateIntervalDays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudUpdateIntervalHours, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtUpdateLocation As System.Windows.Forms.TextBox
    Friend WithEvents chkAutoDetectProxy As System.Windows.Forms.CheckBox
    Friend WithEvents grpProxySettings As System.Windows.Forms.GroupBox
    Friend WithEvents chkProxyUsesDefaultCredentials As System.Windows.Forms.CheckBox
    Friend WithEvents grpLogonDetails As System.Windows.Forms.GroupBox
    Friend WithEvents chkBypassProxyServerForLocalAddresses As System.Windows.Forms.CheckBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtDomain As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents picErrorUpdateLocation As System.Windows.Forms.PictureBox
    Friend WithEvents picErrorProxyAddress As System.Windows.Forms.PictureBox
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudUpdateIntervalDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents nudUpdateIntervalHours As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnUpdateLocation As System.Windows.Forms.Button
    Friend WithEvents fbdBrowseForUpdate As System.Windows.Forms.FolderBrowserDialog

End Class
