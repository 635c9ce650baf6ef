''' <summary>
''' The bootloader window: opens an upgrade file, picks the target by its address or dip switches
''' and drives it through the device interface (bootloader and target power on/off, send, stop,
''' versions and EEPROM). The device interface's messages go to rtbSendInfo, its progress and
''' states to the status bar. The program's form hands in the application layer it makes
''' (ApplicationLayer); the window makes its device interface on it.
''' </summary>
Public Class frmBootloaderParent

    Protected Delegate Sub InvokerBooleanArgument(ByVal Value As Boolean)

    Private WithEvents myFileParser As WelsaDex.CParseTextFile
    Private WithEvents myDeviceInterface As DeviceInterface.CDeviceInterface
    Private _ApplicationLayer As CommsLayers.CApplicationLayer

    ''' <summary>The upgrade file's data lines (CFrame), as the parser read them.</summary>
    Protected alData As New ArrayList
    ''' <summary>When the transfer running began; the time remaining is counted from it.</summary>
    Protected StartTime As Date = Now

    Private _TargetAddress As Integer
    Private _Voltage As Byte = 50
    Private _CodeEEPROM As New CDisplayVersion(1)
    ''' <summary>Data lines the target has acknowledged in the transfer running.</summary>
    Private _Progress As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ShowTargetAddress()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' The application layer the window works through, made and opened by the program's form.
    ''' Setting it makes the device interface on it for the current target. Handed in before its
    ''' Open, the interface device's status that Open reports reaches the status bar.
    ''' </summary>
    Protected Friend Property ApplicationLayer() As CommsLayers.CApplicationLayer
        Get
            Return _ApplicationLayer
        End Get
        Set(ByVal Value As CommsLayers.CApplicationLayer)
            _ApplicationLayer = Value
            If Value Is Nothing Then
                myDeviceInterface = Nothing
            Else
                myDeviceInterface = New DeviceInterface.CDeviceInterface(Value, _TargetAddress, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The bus address of the device sent to. Every change is shown in nudAddress and on the dip
    ''' switches (bit n on picByte n), handed to the device interface and then to
    ''' TargetAddressChanged. It may be set from any thread.
    ''' </summary>
    Protected Property TargetAddress() As Integer
        Get
            Return _TargetAddress
        End Get
        Set(ByVal Value As Integer)
            _TargetAddress = Value
            If myDeviceInterface IsNot Nothing Then myDeviceInterface.TargetAddress = Value
            ShowTargetAddress()
            TargetAddressChanged()
        End Set
    End Property

    Protected ReadOnly Property DataFileLoaded() As Boolean
        Get
            Return alData IsNot Nothing AndAlso alData.Count > 0
        End Get
    End Property

    ''' <summary>True while the device interface is connected to the target's bootloader.</summary>
    Protected ReadOnly Property BootLoaderStarted() As Boolean
        Get
            Return myDeviceInterface IsNot Nothing AndAlso myDeviceInterface.Connected
        End Get
    End Property

    ''' <summary>The target's power-on value for the interface device (see EnableDisableTarget).</summary>
    Protected Overridable Property Voltage() As Byte
        Get
            Return _Voltage
        End Get
        Set(ByVal Value As Byte)
            nudVoltage.Value = Value
        End Set
    End Property

    ''' <summary>The upgrade file's EEPROM version; with BlankIfZero, none gives "" rather than "0".</summary>
    Protected ReadOnly Property _CodeEEPROMVersion(ByVal BlankIfZero As Boolean) As String
        Get
            Return _CodeEEPROM.VersionString(BlankIfZero)
        End Get
    End Property

    ''' <summary>The name of the bootloader interface device, shown in the status bar.</summary>
    Protected Overridable ReadOnly Property BIDeviceName() As String
        Get
            Return "BID"
        End Get
    End Property

    Protected Overridable ReadOnly Property BIDeviceAddress() As Integer
        Get
            Return 240
        End Get
    End Property

    Protected ReadOnly Property ProgressBar() As Objects.CProgressbarWithLabel
        Get
            Return stbStatus.ProgressBar
        End Get
    End Property

    Private ReadOnly Property DipSwitches() As PictureBox()
        Get
            Return New PictureBox() {picByte0, picByte1, picByte2, picByte3, picByte4, picByte5, picByte6, picByte7}
        End Get
    End Property

#End Region

#Region " Methods "

#Region " Thread-safe "

    ''' <summary>Sets or appends to the control's text, from any thread.</summary>
    Protected Sub SetControlText(ByVal Control As Control, ByVal Text As String, ByVal Append As Boolean)
        If Control.InvokeRequired Then
            Control.BeginInvoke(New Action(Of Control, String, Boolean)(AddressOf SetControlText), New Object() {Control, Text, Append})
        ElseIf Not Append Then
            Control.Text = Text
        ElseIf TypeOf Control Is TextBoxBase Then
            CType(Control, TextBoxBase).AppendText(Text)
        Else
            Control.Text &= Text
        End If
    End Sub

    ''' <summary>Shows the data lines sent and the time remaining, from any thread.</summary>
    Protected Sub SetProgressBarValue(ByVal Value As Integer)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of Integer)(AddressOf SetProgressBarValue), New Object() {Value})
        Else
            ProgressBar.Value = Value
            stbpInfo.Text = Objects.VariousFunctions.GetTimeRemainingText(StartTime, ProgressBar.Value / ProgressBar.Maximum)
        End If
    End Sub

    Private Sub SetPanelText(ByVal Panel As StatusBarPanel, ByVal Text As String)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of StatusBarPanel, String)(AddressOf SetPanelText), New Object() {Panel, Text})
        Else
            Panel.Text = Text
        End If
    End Sub

    Private Sub ShowTargetAddress()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf ShowTargetAddress))
        Else
            If _TargetAddress >= nudAddress.Minimum AndAlso _TargetAddress <= nudAddress.Maximum Then
                nudAddress.Value = _TargetAddress
            End If
            Dim Bit As Integer = 0
            For Each Switch As PictureBox In DipSwitches
                Switch.Image = imlDipSwitches.Images((_TargetAddress >> Bit) And 1)
                Bit += 1
            Next
        End If
    End Sub

#End Region

#Region " Overridable "

    ''' <summary>Called after every change of TargetAddress, on the thread that made it.</summary>
    Protected Overridable Sub TargetAddressChanged()
    End Sub

    ''' <summary>Drops the upgrade file's data and versions.</summary>
    Protected Overridable Sub ClearData()
        alData = New ArrayList
        myFileParser = Nothing
        txtCodeProduct.Text = ""
        txtCodeFirmWareVersion.Text = ""
        txtCodeHardwareVersion.Text = ""
        _CodeEEPROM.Version = New System.Version
        stbpFileName.Text = "No file"
        tbbSend.Enabled = False
        tbbUpdateVersions.Enabled = False
    End Sub

    ''' <summary>Sends the upgrade file, with its versions, to the target.</summary>
    Protected Overridable Sub SendData()
        StartTime = Now
        If SendData(alData, CodeVersionInfo()) Then
            tbbStop.Enabled = True
            tbbReadEEPROM.Enabled = False
            tbbVersions.Enabled = False
            tbbUpdateVersions.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Starts a transfer of the data lines to the target, from any thread. Returns False, having
    ''' started nothing, when there are no data lines or no device interface.
    ''' </summary>
    Protected Function SendData(ByVal Data As ArrayList, ByVal VersionInfo As Objects.CDeviceVersionInfo) As Boolean
        If Me.InvokeRequired Then
            Return CBool(Me.Invoke(New Func(Of ArrayList, Objects.CDeviceVersionInfo, Boolean)(AddressOf SendData), New Object() {Data, VersionInfo}))
        End If
        If Data Is Nothing OrElse Data.Count = 0 OrElse myDeviceInterface Is Nothing Then
            SetControlText(rtbSendInfo, "Nothing sent to address " & _TargetAddress & ": " & If(myDeviceInterface Is Nothing, "no port is open.", "no upgrade file is loaded.") & vbNewLine, True)
            Return False
        End If
        _Progress = 0
        ProgressBar.Maximum = Data.Count
        SetProgressBarValue(0)
        myDeviceInterface.SendData(Data, VersionInfo)
        Return True
    End Function

    ''' <summary>Shows the outcome of a transfer; called on the form's thread.</summary>
    Protected Overridable Sub BootloadingComplete(ByVal Message As String, ByVal SendingSuccessful As Boolean)
        SetControlText(rtbSendInfo, Message, True)
        stbpInfo.Text = If(SendingSuccessful, "Sending successful", "Sending failed")
        tbbStop.Enabled = False
        tbbReadEEPROM.Enabled = BootLoaderStarted
        tbbVersions.Enabled = BootLoaderStarted
        tbbUpdateVersions.Enabled = BootLoaderStarted AndAlso DataFileLoaded
    End Sub

#End Region

#Region " Target "

    ''' <summary>Powers the target and switches its bootloader on; may run on any thread.</summary>
    Protected Sub BootloaderOn(ByVal Address As Integer)
        TargetAddress = Address
        myDeviceInterface.EnableDisableTarget(Objects.Commands.CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOn, True, Voltage)
        myDeviceInterface.EnableDisableBootloader(Objects.Commands.CComBootloaderEnableDisable.DeviceStatusEnum.Enable)
    End Sub

    ''' <summary>Switches the target's bootloader off and powers it down; may run on any thread.</summary>
    Protected Sub BootloaderOff()
        myDeviceInterface.EnableDisableBootloader(Objects.Commands.CComBootloaderEnableDisable.DeviceStatusEnum.Disable)
        myDeviceInterface.EnableDisableTarget(Objects.Commands.CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOff, True, Voltage)
    End Sub

    Private Function CodeVersionInfo() As Objects.CDeviceVersionInfo
        Return New Objects.CDeviceVersionInfo(txtCodeProduct.Text, txtCodeFirmWareVersion.Text, txtCodeHardwareVersion.Text, _CodeEEPROMVersion(False))
    End Function

    Private Sub OpenFile()
        Dim dlgOpen As New OpenFileDialog
        dlgOpen.Title = "Open Upgrade File"
        dlgOpen.Filter = "Upgrade files (*.txt)|*.txt|All files (*.*)|*.*"
        If dlgOpen.ShowDialog(Me) = DialogResult.OK Then
            ClearData()
            stbpFileName.Text = IO.Path.GetFileName(dlgOpen.FileName)
            myFileParser = New WelsaDex.CParseTextFile(dlgOpen.FileName)
            myFileParser.Start()
        End If
        dlgOpen.Dispose()
    End Sub

    Private Sub ReadEEPROM()
        Dim Location As String = InputBox("EEPROM location to read (hex):", "Read EEPROM", "0")
        If Location = "" Then Exit Sub
        Dim Address As Integer = Convert.ToInt32(Location, 16)
        Dim Value As Byte = myDeviceInterface.ReadEEPROMLocation(Address, myDeviceInterface.RequestEEPROMAddressOrder)
        SetControlText(rtbSendInfo, "EEPROM location 0x" & Hex(Address) & " of address " & _TargetAddress & ": 0x" & Hex(Value).PadLeft(2, "0"c) & " (" & Value & ")" & vbNewLine, True)
    End Sub

    Private Sub ReadVersions()
        With myDeviceInterface
            SetControlText(rtbSendInfo, "Address " & _TargetAddress & ": product " & .RequestProductCode & ", firmware " & .RequestFirmwareString & ", hardware " & .RequestHardwareString & _
                ", EEPROM " & .RequestEEPROMString & ", serial number " & .RequestSerialNumber & vbNewLine, True)
        End With
    End Sub

    Private Sub UpdateVersions()
        Dim Info As Objects.CDeviceVersionInfo = CodeVersionInfo()
        With myDeviceInterface
            .UpdateEEPROMVersion(Info.EEPROMVersion)
            .UpdateFirmwareVersion(Info.FirmwareMajorVersion, Info.FirmwareMinorVersion, Info.FirmwareRevisionNumber)
            .UpdateHardwareVersion(Info.HardwareMajorVersion, Info.HardwareMinorVersion)
            .UpdateProductCode(Info.ProductCode)
        End With
    End Sub

#End Region

#End Region

#Region " Events "

    Private Sub frmBootloaderParent_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set here, once the derived forms have taken the panels they don't show.
        stbStatus.ProgressBarPanel = stbStatus.Panels.IndexOf(stbpProgress)
    End Sub

    Protected Overridable Sub tbBootLoader_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tbBootloader.ButtonClick
        If e.Button Is tbbOpen Then
            OpenFile()
        ElseIf e.Button Is tbbClearData Then
            ClearData()
        ElseIf e.Button Is tbbBootloadOn Then
            If BootLoaderStarted Then
                BootloaderOff()
            Else
                BootloaderOn(TargetAddress)
            End If
            tbbBootloadOn.Pushed = BootLoaderStarted
        ElseIf e.Button Is tbbSend Then
            SendData()
        ElseIf e.Button Is tbbStop Then
            myDeviceInterface.CancelSending = True
        ElseIf e.Button Is tbbReadEEPROM Then
            ReadEEPROM()
        ElseIf e.Button Is tbbVersions Then
            ReadVersions()
        ElseIf e.Button Is tbbUpdateVersions Then
            UpdateVersions()
        End If
    End Sub

    Protected Sub btnClearSendInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearSendInfo.Click
        SetControlText(rtbSendInfo, "", False)
    End Sub

    Protected Sub picByteDipSwitches_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picByte0.Click, picByte1.Click, picByte2.Click, picByte3.Click, picByte4.Click, picByte5.Click, picByte6.Click, picByte7.Click
        TargetAddress = TargetAddress Xor (1 << Array.IndexOf(DipSwitches, sender))
    End Sub

    Private Sub nudAddress_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudAddress.ValueChanged
        If CInt(nudAddress.Value) <> TargetAddress Then TargetAddress = CInt(nudAddress.Value)
    End Sub

    Private Sub chkShowDipswitches_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowDipswitches.CheckedChanged
        panDipSwitches.Visible = chkShowDipswitches.Checked
    End Sub

    Private Sub nudVoltage_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudVoltage.ValueChanged
        _Voltage = CByte(nudVoltage.Value)
    End Sub

    ''' <summary>
    ''' Raised on the parser's thread once the file is read: shows its versions and data lines.
    ''' </summary>
    Protected Overridable Sub myFileParser_ParsingComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles myFileParser.ParsingComplete
        If Me.InvokeRequired Then
            Me.Invoke(New System.EventHandler(AddressOf Me.myFileParser_ParsingComplete), New Object() {sender, e})
        Else
            Dim Parser As WelsaDex.CParseTextFile = CType(sender, WelsaDex.CParseTextFile)
            Dim EEPROMVersion As Integer
            alData = Parser.GetArrayList
            txtCodeProduct.Text = Parser.ProductCode
            txtCodeFirmWareVersion.Text = Parser.FirmwareVersion
            txtCodeHardwareVersion.Text = Parser.HardwareVersion
            Integer.TryParse(Parser.EEPROM, EEPROMVersion)
            _CodeEEPROM.Version = New System.Version(EEPROMVersion, 0)
            Voltage = Parser.Voltage
            SetControlText(rtbSendInfo, Parser.GetUpgradeInfo & vbNewLine & Parser.GetText & alData.Count & " data lines, EEPROM version " & _CodeEEPROMVersion(False) & vbNewLine, True)
            tbbSend.Enabled = DataFileLoaded
            tbbUpdateVersions.Enabled = DataFileLoaded AndAlso BootLoaderStarted
        End If
    End Sub

    Protected Overridable Sub ConnectionStatusChanged(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.BooleanEventArgs) Handles myDeviceInterface.ConnectionStatusChanged
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DeviceInterface.CSendData.BooleanEventHandler(AddressOf Me.ConnectionStatusChanged), New System.Object() {sender, e})
        Else
            stbpBootloaderStatus.Text = If(e.Value, "Bootloader ON", "Bootloader OFF")
            tbbBootloadOn.Pushed = e.Value
            tbbReadEEPROM.Enabled = e.Value
            tbbVersions.Enabled = e.Value
            tbbUpdateVersions.Enabled = e.Value AndAlso DataFileLoaded
        End If
    End Sub

    Private Sub myDeviceInterface_PoweredStatusChanged(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.BooleanEventArgs) Handles myDeviceInterface.PoweredStatusChanged
        SetPanelText(stbpTargetPower, If(e.Value, "Target ON", "Target OFF"))
    End Sub

    Private Sub myDeviceInterface_BIDeviceStatus(ByVal sender As Object, ByVal e As DeviceInterface.CDeviceInterface.BIDeviceStatusEventArgs) Handles myDeviceInterface.BIDeviceStatus
        ShowBIDeviceStatus(e.DeviceStatus)
    End Sub

    ''' <summary>Shows the bootloader interface device's status in the status bar, from any thread.</summary>
    Protected Sub ShowBIDeviceStatus(ByVal DeviceStatus As CommsLayers.CApplicationLayer.BootloaderStatusEnum)
        Dim Status As String
        Select Case DeviceStatus
            Case CommsLayers.CApplicationLayer.BootloaderStatusEnum.In_Normal_Mode
                Status = "Connected"
            Case CommsLayers.CApplicationLayer.BootloaderStatusEnum.Locked_In_Bootloader_Mode
                Status = "Locked In Bootloader Mode"
            Case CommsLayers.CApplicationLayer.BootloaderStatusEnum.No_Device
                Status = "Not Found"
            Case Else
                Status = "Not Responding"
        End Select
        SetPanelText(stbpBootloaderDevice, BIDeviceName & " (" & BIDeviceAddress & ") " & Status)
    End Sub

    Private Sub myDeviceInterface_Message(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.MessageEventArgs) Handles myDeviceInterface.Message
        SetControlText(rtbSendInfo, e.Message, True)
    End Sub

    Private Sub myDeviceInterface_MessageBox(ByVal sender As Object, ByVal e As DeviceInterface.CDeviceInterface.MessageBoxEventArgs) Handles myDeviceInterface.MessageBox
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Object, DeviceInterface.CDeviceInterface.MessageBoxEventArgs)(AddressOf myDeviceInterface_MessageBox), New Object() {sender, e})
        Else
            System.Windows.Forms.MessageBox.Show(Me, e.Message, e.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub myDeviceInterface_Ack(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.AckEventArgs) Handles myDeviceInterface.Ack
        If e.Ack = CommsLayers.CApplicationLayer.AppLayerMessages.Success Then
            _Progress += 1
            SetProgressBarValue(_Progress)
        End If
    End Sub

    Private Sub myDeviceInterface_ResendData(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.ResendDataEventArgs) Handles myDeviceInterface.ResendData
        ' The value is the line before the one sent next.
        _Progress = e.ProgressBarValue + 1
        SetProgressBarValue(_Progress)
        SetControlText(rtbSendInfo, e.FailureReason & vbNewLine, True)
    End Sub

    Private Sub myDeviceInterface_RestartBootloader(ByVal sender As Object, ByVal e As System.EventArgs) Handles myDeviceInterface.RestartBootloader
        _Progress = 0
        SetProgressBarValue(0)
    End Sub

    Private Sub myDeviceInterface_BusyErasing(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.BusyErasingEventArgs) Handles myDeviceInterface.BusyErasing
        SetPanelText(stbpInfo, "Erasing (" & e.IterationNumber & " of " & e.MaxAttempts & ")")
    End Sub

    Private Sub myDeviceInterface_SendingComplete(ByVal sender As Object, ByVal e As DeviceInterface.CDeviceInterface.SendingCompleteEventArgs) Handles myDeviceInterface.SendingComplete
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Object, DeviceInterface.CDeviceInterface.SendingCompleteEventArgs)(AddressOf myDeviceInterface_SendingComplete), New Object() {sender, e})
        Else
            If e.SendingSuccessful Then SetProgressBarValue(ProgressBar.Maximum)
            BootloadingComplete(e.Message, e.SendingSuccessful)
        End If
    End Sub

#End Region

End Class
