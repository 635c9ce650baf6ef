Imports System.Reflection

''' <summary>
''' The bootloader window as the program shows it (frmRaldaTixBootloaderParent), handed an
''' application layer opened on the bus with the dongle check in force, against the device
''' stand-in. Message boxes are closed and their texts asserted on, so no test can hang on one.
''' </summary>
<Collection("Bus")>
Public Class BootloaderWindowTests
    Implements IDisposable

    ''' <summary>
    ''' Encrypt is given this key for each property line in UpgradeFile; the product, firmware,
    ''' hardware and EEPROM values expected after opening exist only in those encrypted lines, so
    ''' the window has to read them with the same key.
    ''' </summary>
    Private Const Key As String = "HglajdD213"
    ''' <summary>
    ''' Four data lines: the "4 data lines" log text counts them, and Lines(3), the last one, is
    ''' looked for in the log after opening.
    ''' </summary>
    Private Shared ReadOnly Lines As String() = {"D1 00 08 00", "D2 00 08 00", "D3 00 01 02 03 04 05 06 07", "D3 08 09 0A 0B 0C 0D 0E 0F"}

    Private ReadOnly _Bus As Bus
    Private ReadOnly _Layer As CApplicationLayer
    Private _Form As frmRaldaTixBootloaderParent

    Public Sub New(ByVal bus As Bus)
        _Bus = bus
        ' xUnit builds a new instance for each test, so each test gets its own layer. It is made
        ' here but not opened until Show has handed it to the window, and Dispose closes it.
        _Layer = New CApplicationLayer(Bus.DevicePort, &HFF, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Form IsNot Nothing Then _Form.Dispose()
        _Layer.Close()
    End Sub

    ''' <summary>
    ''' As the program does: hands the layer to the window, shows it and opens the layer. A control
    ''' touched off the form's thread throws.
    ''' </summary>
    Private Sub Show(ByVal form As frmRaldaTixBootloaderParent)
        ' Set before the window shows, so a background thread that updates a control directly
        ' throws and fails the test instead of passing unnoticed.
        Control.CheckForIllegalCrossThreadCalls = True
        _Form = form
        form.ApplicationLayer = _Layer
        form.Show()
        Assert.True(_Layer.Open())
    End Sub

    ''' <summary>An upgrade file: its text, the encrypted property lines, then the data lines.</summary>
    Private Shared Function UpgradeFile(ByVal data() As String) As String
        ' A new folder for each call keeps the tests' files apart; the file name is what the
        ' status bar shows once the file is opened.
        Dim file As String = Path.Combine(TestEnvironment.NewFolder("upgrade"), "NEW-3.2.1.txt")
        Dim properties As String() = {"»ProductCode: ""NEW""", "»Firmware: ""3.2.1""", "»Hardware: ""4.5""", "»EEPROM: ""7"""}
        ' Written in order: the plain description line, a »»»» marker, the four encrypted property
        ' lines, another marker, then the data lines as given. The description turns up in the log
        ' after opening.
        IO.File.WriteAllLines(file, {"New firmware", "»»»»"}.Concat(properties.Select(Function(p) EncryptDecrypt.Encrypt(p, Key))).Concat({"»»»»"}).Concat(data).ToArray)
        Return file
    End Function

    ''' <summary>Clicks the toolbar button as the user does; returns the texts of the dialogs it opened.</summary>
    Private Function Click(ByVal button As ToolBarButton, Optional ByVal handler As Func(Of Form, Boolean) = Nothing) As List(Of String)
        ' ToolBar.OnButtonClick is protected, so it is invoked by reflection with the button,
        ' raising ButtonClick as a mouse click would. With no handler given, the one passed
        ' returns False for every dialog and takes none of them over.
        Return TestEnvironment.HandleDialogs(Sub() GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_Form.tbBootloader, New Object() {New ToolBarButtonClickEventArgs(button)}),
                                             If(handler, Function(f) False))
    End Function

    Private Shared Sub ClickSwitch(ByVal switch As PictureBox)
        ' Control.OnClick is protected; invoking it raises the picture box's Click, as a click on
        ' the switch image does.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(switch, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>Waits for the condition; a message box shown meanwhile is closed and fails the test.</summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim met As Boolean
        ' The wait runs inside CloseDialogs, which collects the texts of any dialog closed while
        ' it runs; 30000 ms bounds each wait.
        Dim texts As List(Of String) = TestEnvironment.CloseDialogs(Sub() met = TestEnvironment.WaitFor(condition, 30000))
        Assert.Empty(texts)
        Assert.True(met)
    End Sub

    Private Sub OpenFile(ByVal file As String)
        Dim shown As List(Of String) = Click(_Form.tbbOpen, Function(f)
                                                                ' Only the file dialog is taken over, known by its
                                                                ' form's type name; any other dialog gets False.
                                                                If f.GetType.Name <> "DialogForm" Then Return False
                                                                ' The one editable (DropDown) combo box is the file
                                                                ' name box; the full path goes there before Open is
                                                                ' clicked.
                                                                f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                                                TestEnvironment.FindControl(Of Button)(f, "Open").PerformClick()
                                                                Return True
                                                            End Function)
        Assert.StartsWith("Open Upgrade File", Assert.Single(shown))
        ' The fields can fill after Click returns, so the product code is awaited before anything
        ' else is asserted.
        WaitFor(Function() _Form.txtCodeProduct.Text <> "")
    End Sub

    Private ReadOnly Property Log() As String
        Get
            Return _Form.rtbSendInfo.Text
        End Get
    End Property

    <Fact>
    Public Sub OpensAnUpgradeFileAndClearsIt()
        Show(New frmRaldaTixBootloaderParent)
        OpenFile(UpgradeFile(Lines))
        With _Form
            ' The three values are the decrypted ProductCode, Firmware and Hardware property
            ' lines.
            Assert.Equal({"NEW", "3.2.1", "4.5"}, {.txtCodeProduct.Text, .txtCodeFirmWareVersion.Text, .txtCodeHardwareVersion.Text})
            Assert.Contains("New firmware", Log)
            Assert.Contains(Lines(3), Log)
            ' 4 is the length of Lines and 7 is the EEPROM property.
            Assert.Contains("4 data lines, EEPROM version 7", Log)
            Assert.Equal("NEW-3.2.1.txt", .stbpFileName.Text)
            Assert.True(.tbbSend.Enabled)
            Assert.True(.btnBootloadMultipleDevices.Enabled)
            ' The device type is locked while a file is loaded.
            Assert.False(.cmbDeviceType.Enabled)

            Assert.Empty(Click(.tbbClearData))
            ' Clearing empties the three fields, resets the file name, disables Send and unlocks
            ' the device type, all without a dialog.
            Assert.Equal({"", "", ""}, {.txtCodeProduct.Text, .txtCodeFirmWareVersion.Text, .txtCodeHardwareVersion.Text})
            Assert.Equal("No file", .stbpFileName.Text)
            Assert.False(.tbbSend.Enabled)
            Assert.True(.cmbDeviceType.Enabled)
        End With
    End Sub

    <Fact>
    Public Sub PicksTheTargetByTypeAddressAndDipSwitchesKeptInStep()
        Show(New frmRaldaTixBootloaderParent)
        With _Form
            Assert.Equal(0, .cmbDeviceType.SelectedIndex)
            Assert.Equal(0D, .nudAddress.Value)
            .cmbDeviceType.SelectedIndex = 1
            Assert.Equal(1D, .nudAddress.Value)
            Assert.True(.picByte0.Visible)
            ClickSwitch(.picByte2)
            ' Worked: address 1 has bit 0 set; picByte2 toggles bit 2, worth 4, giving 5.
            Assert.Equal(5D, .nudAddress.Value)
            .nudAddress.Value = 12
            ClickSwitch(.picByte0)
            ' 12 is binary 1100; switch 0 adds bit 0, giving 13, so the switches follow an address
            ' typed into the box.
            Assert.Equal(13D, .nudAddress.Value)
            ' Switch 6 is the line termination here, no address bit.
            ClickSwitch(.picByte5)
            Assert.Equal(13D, .nudAddress.Value)

            .cmbDeviceType.SelectedIndex = 2
            ' Type index 2 sets its fixed address 254 and hides the switches.
            Assert.Equal(254D, .nudAddress.Value)
            Assert.False(.picByte0.Visible)
            ' A slave head's address brings its type back.
            .nudAddress.Value = 3
            Assert.Equal(1, .cmbDeviceType.SelectedIndex)
            Assert.True(.picByte0.Visible)
        End With
    End Sub

    <Fact>
    Public Sub SwitchesTheTargetsBootloaderOnAndOffWithItsStateInTheStatusBar()
        Show(New frmRaldaTixBootloaderParent)
        With _Form
            Assert.Equal("TUH (254) Connected", .stbpBootloaderDevice.Text)
            .nudAddress.Value = 3
            Assert.Empty(Click(.tbbBootloadOn))
            Assert.True(_Bus.Devices.Target(3).BootloaderEnabled)
            Assert.True(_Bus.Devices.Target(240).Powered)
            Assert.Equal({"Bootloader ON", "Target ON"}, {.stbpBootloaderStatus.Text, .stbpTargetPower.Text})
            Assert.True(.tbbBootloadOn.Pushed)
            Assert.True(.tbbVersions.Enabled)
            ' The address can't change while the target is connected.
            Assert.False(.nudAddress.Enabled)

            Assert.Empty(Click(.tbbBootloadOn))
            Assert.False(_Bus.Devices.Target(3).BootloaderEnabled)
            Assert.False(_Bus.Devices.Target(240).Powered)
            Assert.Equal({"Bootloader OFF", "Target OFF"}, {.stbpBootloaderStatus.Text, .stbpTargetPower.Text})
            Assert.False(.tbbBootloadOn.Pushed)
            Assert.True(.nudAddress.Enabled)
        End With
    End Sub

    <Fact>
    Public Sub SendsTheFileToOneTargetWithProgressAndStopsASend()
        Show(New frmRaldaTixBootloaderParent)
        ' 100 data lines: the D1 and D2 lines and 98 D3 lines numbered 00 to 61 hex, so the send
        ' runs over many lines while the status texts are sampled.
        Dim data As String() = {"D1 00 08 00", "D2 00 08 00"}.Concat(Enumerable.Range(0, 98).Select(Function(i) "D3 " & i.ToString("X2") & " 11 22 33")).ToArray
        OpenFile(UpgradeFile(data))
        With _Form
            .nudAddress.Value = 6
            Assert.Empty(Click(.tbbBootloadOn))
            Assert.Empty(Click(.tbbSend))
            Assert.True(.tbbStop.Enabled)
            Dim infos As New HashSet(Of String)
            WaitFor(Function()
                        ' Each poll records the status text, so a passing "Time Remaining: " text
                        ' is caught even though the final text is "Sending successful".
                        infos.Add(.stbpInfo.Text)
                        Return Log.Contains("Sending successful on address 6")
                    End Function)
            Dim target As Target = _Bus.Devices.Target(6)
            Assert.Equal(data, target.Lines)
            Assert.Equal("NEW", target.ProductCode)
            Assert.Equal(100, .stbStatus.ProgressBar.Maximum)
            Assert.Equal(100, .stbStatus.ProgressBar.Value)
            Assert.Contains(infos, Function(i) i.StartsWith("Time Remaining: "))
            Assert.Equal("Sending successful", .stbpInfo.Text)
            Assert.False(.tbbStop.Enabled)

            ' Stopped at once, the send ends as failed rather than successful.
            Assert.Empty(Click(.tbbSend))
            Assert.Empty(Click(.tbbStop))
            WaitFor(Function() Log.Contains("Sending failed on address 6"))
            Assert.Equal("Sending failed", .stbpInfo.Text)
            Assert.False(.tbbStop.Enabled)
        End With
    End Sub

    <Fact>
    Public Sub ReadsTheTargetsVersionsWritesTheFilesAndReadsAnEEPROMLocation()
        Show(New frmRaldaTixBootloaderParent)
        OpenFile(UpgradeFile(Lines))
        Dim target As Target = _Bus.Devices.Target(5)
        target.Firmware = {2, 3, 14}
        target.EEPROM(&H1A2) = 77
        With _Form
            .nudAddress.Value = 5
            Assert.Empty(Click(.tbbBootloadOn))
            Assert.Empty(Click(.tbbVersions))
            Assert.Contains("Address 5: product STD, firmware 2.3.14, hardware 1.0, EEPROM 1, serial number 100005", Log)

            ' Writes the loaded file's versions to the target: firmware 3.2.1 as bytes 3, 2, 1,
            ' hardware 4.5 as 4, 5, and EEPROM version 7.
            Assert.Empty(Click(.tbbUpdateVersions))
            Assert.Contains("Product code updated.", Log)
            Assert.Equal("NEW", target.ProductCode)
            Assert.Equal(New Byte() {3, 2, 1}, target.Firmware)
            Assert.Equal(New Byte() {4, 5}, target.Hardware)
            Assert.Equal(7, CInt(target.EEPROMVersion))

            Dim asked As List(Of String) = Click(.tbbReadEEPROM, Function(f)
                                                                      ' The location is typed as hex digits with no
                                                                      ' prefix; 1A2 is the location set to 77 above.
                                                                      TestEnvironment.FindControl(Of TextBox)(f).Text = "1A2"
                                                                      TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                                                                      Return True
                                                                  End Function)
            Assert.StartsWith("Read EEPROM", Assert.Single(asked))
            ' 77 decimal is 0x4D; the log gives the location and value in hex, and the value also
            ' in decimal.
            Assert.Contains("EEPROM location 0x1A2 of address 5: 0x4D (77)", Log)
        End With
    End Sub
End Class
