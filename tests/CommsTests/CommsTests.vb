Imports System.Threading
Imports Xunit.Abstractions
Imports Result = CommsLayers.CApplicationLayer.AppLayerMessages

''' <summary>
''' Helpers that build host-side frames and upgrade lines for the tests below, and turn lines back
''' into hex for comparison.
''' </summary>
Friend Module Host
    ''' <summary>A frame as the host puts it on the wire: 5A RX B0 LEN SEQ CMD data CS BD.</summary>
    Function Wire(ByVal rx As Byte, ByVal seq As Byte, ByVal ParamArray body() As Byte) As CFrame
        ' Header in order: start byte, receiver, B0 (which replies carry back as their receiver),
        ' length as body length + 1, then the sequence number.
        Dim bytes As New List(Of Byte) From {&H5A, rx, &HB0, CByte(body.Length + 1), seq}
        bytes.AddRange(body)
        ' A 0 placeholder for the checksum and the end byte BD are added before the checksum is
        ' computed.
        bytes.AddRange({0, &HBD})
        Dim checksum As Byte = 0
        For Each b As Byte In bytes
            checksum = checksum Xor b
        Next
        ' The XOR runs over every byte, the placeholder (0, no effect) and BD included, and then
        ' fills the placeholder. Worked: Wire(3, 9, &HCA) gives 5A 03 B0 02 09 CA 95 BD.
        bytes(bytes.Count - 2) = checksum
        Return New CFrame(bytes.ToArray)
    End Function

    ''' <summary>An upgrade file's data lines as CSendData takes them: each line's hex bytes a CFrame.</summary>
    Function UpgradeLines(ByVal ParamArray lines() As String) As ArrayList
        Dim data As New ArrayList
        For Each line As String In lines
            ' Split on single spaces; each piece is one hex byte for the CFrame constructor that
            ' takes strings.
            data.Add(New CFrame(line.Split(" "c)))
        Next
        Return data
    End Function

    Function Hex(ByVal lines As ArrayList) As IEnumerable(Of String)
        ' Back to space-separated hex, the form Target.Lines holds, so Equal can compare the two.
        Return lines.Cast(Of CFrame).Select(Function(f) f.PrintHexBytes(" "))
    End Function
End Module

<Collection("Bus")>
Public Class PortTests
    ''' <summary>
    ''' The Bus parameter makes xUnit build the shared fixture, with its ptys and port variables,
    ''' before these tests run; it is not kept.
    ''' </summary>
    Public Sub New(ByVal bus As Bus)
    End Sub

    <Fact>
    Public Sub PortNumbersAndNamesMapBothWays()
        ' Port -1 is None and 0 is USB; any other number is a COM port named with a space.
        Assert.Equal("None", New CPort(-1).Name)
        Assert.Equal("USB", New CPort(0).Name)
        Assert.Equal("COM 3", New CPort(3).Name)
        Assert.Equal(3, New CPort("COM 3").Port)
        ' Parsing takes the name with or without the space.
        Assert.Equal(12, New CPort("COM12").Port)
        Assert.Equal(0, New CPort("USB").Port)
        Assert.Equal(-1, New CPort("None").Port)
    End Sub

    <Fact>
    Public Sub ThePortFormListsTheComPortsAndUsbAndReturnsTheChoice()
        Using form As New frmPort(Bus.DevicePort)
            form.Show()
            Dim ports As ComboBox = TestEnvironment.FindControl(Of ComboBox)(form)
            ' The list holds the COM ports Bus mapped, then USB last; the port passed in is
            ' preselected.
            Assert.Equal({"COM 5", "COM 7", "USB"}, ports.Items.Cast(Of Singletons.CListControlMember).Select(Function(m) m.DisplayName))
            Assert.Equal("COM 7", form.SelectedPortName)
            ports.SelectedIndex = 2
            ' The USB entry gives port 0, the same number CPort uses for USB.
            Assert.Equal(0, form.SelectedPort)
            Assert.Equal("USB", form.SelectedPortName)
        End Using
    End Sub

    <Fact>
    Public Sub AutoDetectFindsThePortWhereTheDeviceAnswers()
        Using form As New frmPort(-1, True)
            form.Show()
            Dim detect As Button = TestEnvironment.FindControl(Of Button)(form, "Auto Detect")
            ' COM5 is tried first and stays silent; the device answers on COM7, which is taken.
            Dim texts As List(Of String) = TestEnvironment.CloseDialogs(Sub() detect.PerformClick(), DialogResult.Yes)
            Assert.Equal(1, texts.Count)
            Assert.Contains("A device appears to be attached to port COM 7.", texts(0))
            Assert.Equal("COM 7", form.SelectedPortName)
        End Using
    End Sub

    <Fact>
    Public Sub AutoDetectLeavesTheOpenLinkWorking()
        ' A link is already open on COM7 before the probes run.
        Dim live As New CApplicationLayer(Bus.DevicePort, &HFF, True)
        Try
            Assert.True(live.Open())
            Dim found As New List(Of Boolean)
            Dim texts As List(Of String) = TestEnvironment.CloseDialogs(Sub()
                                                                            ' Each probe uses a new CTestCommPort. COM7 fails
                                                                            ' because the layer holds it, with the message
                                                                            ' checked below, and COM5 fails because nothing
                                                                            ' answers there.
                                                                            found.Add(New CTestCommPort().TestPort(Bus.DevicePort))
                                                                            found.Add(New CTestCommPort().TestPort(Bus.QuietPort))
                                                                        End Sub)
            ' Both probes return False, the busy port as well as the silent one.
            Assert.Equal({False, False}, found)
            Assert.Contains(texts, Function(t) t.Contains("COM7 is being used by another application."))
            Dim reply As CCommandFrame = Nothing
            ' The open layer still gets a reply after both probes.
            Assert.Equal(Result.Success, live.SendDataWaitForAck(New CComBootloaderRequestProductCode, reply, 3, 1000, 3, &HB0))
        Finally
            live.Close()
        End Try
    End Sub
End Class

<Collection("Bus")>
Public Class ApplicationLayerTests
    Public Sub New(ByVal bus As Bus)
    End Sub

    <Fact>
    Public Sub OpensSendsAndWaitsForRepliesOverSerialAndUsb()
        SendAndReceive(New CApplicationLayer(Bus.DevicePort, &HFF, True, HandleRawData:=True), False)
        SendAndReceive(New CApplicationLayer(&HFF, True, Bus.UsbGuid, Nothing, HandleRawData:=True), True)
    End Sub

    Private Sub SendAndReceive(ByVal layer As CApplicationLayer, ByVal usb As Boolean)
        Dim statuses As New List(Of CApplicationLayer.BootloaderStatusEnum)
        Dim unasked As New List(Of CCommandFrame)
        ' NewDataAvailable can arrive on another thread, so the unasked list is locked on every
        ' use.
        AddHandler layer.USBDeviceStatus, Sub(status) statuses.Add(status)
        AddHandler layer.NewDataAvailable, Sub(command)
                                               SyncLock unasked
                                                   unasked.Add(command)
                                               End SyncLock
                                           End Sub
        Dim reply As CCommandFrame = Nothing
        Try
            Assert.True(layer.Open())
            Assert.Equal(usb, layer.UsesUSB)
            ' Open reports the status exactly once, normal mode, and the property agrees with it.
            Assert.Equal(CApplicationLayer.BootloaderStatusEnum.In_Normal_Mode, Assert.Single(statuses))
            Assert.Equal(CApplicationLayer.BootloaderStatusEnum.In_Normal_Mode, layer.IsInBootloaderMode)

            Assert.Equal(Result.Success, layer.SendDataWaitForAck(New CComBootloaderRequestProductCode, reply, 3, 1000, 3, &HB0))
            Assert.Equal("STD", Assert.IsType(Of CComBootloaderReplyProductCode)(reply).ProductCode)
            reply = Nothing
            ' The request can also be passed as the result of PackageFrame; the reply still comes
            ' back decoded as a typed command.
            Assert.Equal(Result.Success, layer.SendDataWaitForAck(New CComBootloaderRequestHardwareVersion().PackageFrame, reply, 3, 1000, 0, &HB0))
            Assert.Equal("1.0", Assert.IsType(Of CComBootloaderReplyHardwareVersion)(reply).Version.ToString)
            Dim raw As CFrame = Nothing
            ' A raw frame from Wire gets a raw frame back: receiver and sender swap (5A 03 B0 out,
            ' 5A B0 03 back) and sequence 9 is echoed.
            Assert.Equal(Result.Success, layer.SendDataWaitForAck(Host.Wire(3, 9, &HCA), raw, 1000, 9))
            Assert.StartsWith("5A B0 03 03 09 CB 01", raw.PrintHexBytes(" "))

            ' Sent without waiting: the reply comes unasked, with sequence number 0.
            Assert.Equal(Result.Success, layer.SendData(New CComBootloaderEnableDisable(CComBootloaderEnableDisable.DeviceStatusEnum.Enable), 3, &HB0))
            Assert.True(TestEnvironment.WaitFor(Function()
                                                    SyncLock unasked
                                                        Return unasked.Any(Function(c) TypeOf c Is CComBootloaderAck AndAlso c.SequenceNumber = 0)
                                                    End SyncLock
                                                End Function))
        Finally
            layer.Close()
        End Try
        ' After Close the device counts as gone, and a send returns Device_Removed.
        Assert.False(layer.IsDevicePresent)
        Assert.Equal(Result.Device_Removed, layer.SendDataWaitForAck(New CComBootloaderRequestProductCode, reply, 3))
    End Sub

    <Fact>
    Public Sub FramesAppendedTogetherAreHandedOnOneAtATimeInOrder()
        Dim returner As New CFrameReturnerThreadedThreadPool
        Dim handed As New List(Of Byte)
        ' Counts handlers running at once; a second entry during the 100 ms sleep would set
        ' overlapped.
        Dim busy As Integer
        Dim overlapped As Boolean
        returner.OnNewFrameData = Sub(frame)
                                      If Interlocked.Increment(busy) > 1 Then overlapped = True
                                      Thread.Sleep(100)
                                      SyncLock handed
                                          ' Each frame holds one byte, expected back from
                                          ' GetByte(1), so handed records the order in which the
                                          ' frames were handed on.
                                          handed.Add(frame.GetByte(1))
                                      End SyncLock
                                      Interlocked.Decrement(busy)
                                  End Sub
        ' Both frames are appended back to back, before the first handler has finished its sleep.
        returner.AppendFrame = New CFrame(New Byte() {1})
        returner.AppendFrame = New CFrame(New Byte() {2})
        Assert.True(TestEnvironment.WaitFor(Function() handed.Count = 2))
        Assert.False(overlapped)
        ' Equal on the list checks order as well as count.
        Assert.Equal(New Byte() {1, 2}, handed)
    End Sub

    <Fact>
    Public Sub ASendThatFailsIsNoSuccess()
        ' COM6 names no device: writing to it fails inside the send.
        Dim layer As New CApplicationLayer(6, &HFF, True)
        Dim reply As CCommandFrame = Nothing
        ' The failed write ends in No_Reply_Received within the short timeout, not in Success.
        Assert.Equal(Result.No_Reply_Received, layer.SendDataWaitForAck(New CComBootloaderRequestProductCode, reply, 3, 100, 1, &HB0))
        layer.Close()
    End Sub
End Class

<Collection("Bus")>
Public Class DongleTests
    Private ReadOnly _Bus As Bus

    Public Sub New(ByVal bus As Bus)
        _Bus = bus
    End Sub

    <Fact>
    Public Sub WithoutAKeyVerificationFailsAndOnlyRepliesMatchedBySequenceArrive()
        ' False as the third argument puts the dongle check in force, unlike the True the other
        ' layers here get.
        Dim layer As New CApplicationLayer(Bus.DevicePort, &HFF, False)
        Dim verifications As New List(Of Boolean)
        Dim unasked As New List(Of CCommandFrame)
        AddHandler layer.DongleVerification, Sub(succeeded)
                                                 SyncLock verifications
                                                     verifications.Add(succeeded)
                                                 End SyncLock
                                             End Sub
        AddHandler layer.NewDataAvailable, Sub(command)
                                               SyncLock unasked
                                                   unasked.Add(command)
                                               End SyncLock
                                           End Sub
        Try
            Assert.True(layer.Open())
            ' The controller pings unasked: held back.
            _Bus.Devices.Announce(0, &H2, 1, 1)
            Dim reply As CCommandFrame = Nothing
            Assert.Equal(Result.Success, layer.SendDataWaitForAck(New CComBootloaderRequestProductCode, reply, 3, 1000, 3, &HB0))
            Assert.IsType(Of CComBootloaderReplyProductCode)(reply)

            ' The first challenge goes to the take-up head after 20 s; its answer carries no
            ' number the host made.
            Assert.True(TestEnvironment.WaitFor(Function() verifications.Count > 0, 30000))
            Assert.False(verifications(0))
            Assert.Contains(" B0 FF FF FF FF ", _Bus.Printed.ToString)
            _Bus.Devices.Announce(0, &H2, 1, 1)
            ' Gives the second ping time to arrive before the received commands are checked.
            Thread.Sleep(500)
            ' Only the dongle's own answers are let through.
            Assert.All(unasked, Sub(command) Assert.IsType(Of CComDongleInfo)(command))
        Finally
            layer.Close()
        End Try
    End Sub
End Class

<Collection("Bus")>
Public Class DeviceInterfaceTests
    Implements IDisposable

    Private ReadOnly _Bus As Bus
    Private ReadOnly _Output As ITestOutputHelper
    Private ReadOnly _Layer As CApplicationLayer

    Public Sub New(ByVal bus As Bus, ByVal output As ITestOutputHelper)
        _Bus = bus
        _Output = output
        ' Each test gets its own layer, opened here and closed in Dispose, with True as the third
        ' argument.
        _Layer = New CApplicationLayer(Bus.DevicePort, &HFF, True)
        Assert.True(_Layer.Open())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Layer.Close()
    End Sub

    <Fact>
    Public Sub QueriesATargetAndReadsAndWritesItsEEPROM()
        Dim target As Target = _Bus.Devices.Target(4)
        target.Firmware = {2, 3, 14}
        Dim device As New CDeviceInterface(_Layer, 4, True)
        Assert.Equal("STD", device.RequestProductCode)
        Assert.Equal("2.3.14", device.RequestFirmwareString)
        Assert.Equal("1.0", device.RequestHardwareString)
        Assert.Equal("1", device.RequestEEPROMString)
        Assert.Equal("100004", device.RequestSerialNumber)
        ' The address order is read once and passed to both the write and the read of location
        ' 0x1A2.
        Dim order As CComBootloaderEEPROMAddressOrder.AddressOrderEnum = device.RequestEEPROMAddressOrder
        Assert.Equal(CComBootloaderEEPROMAddressOrder.AddressOrderEnum.MSBtoLSB, order)
        Assert.True(device.WriteEEPROMLocation(&H1A2, 77, order))
        Assert.Equal(CByte(77), target.EEPROM(&H1A2))
        Assert.Equal(CByte(77), device.ReadEEPROMLocation(&H1A2, order))
    End Sub

    <Fact>
    Public Sub PowersTheTargetAndSwitchesItsBootloaderWithEvents()
        Dim device As New CDeviceInterface(_Layer, 2, True)
        Dim powered As New List(Of Boolean)
        Dim connected As New List(Of Boolean)
        Dim messages As New List(Of String)
        AddHandler device.PoweredStatusChanged, Sub(s, e) powered.Add(e.Value)
        AddHandler device.ConnectionStatusChanged, Sub(s, e) connected.Add(e.Value)
        AddHandler device.Message, Sub(s, e) messages.Add(e.Message)
        AddHandler device.MessageBox, Sub(s, e) messages.Add(e.Message)

        ' Power on without waiting for the ack: the command sent is taken as done.
        Assert.Equal(Result.Success, device.EnableDisableTarget(CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOn, False))
        Assert.True(TestEnvironment.WaitFor(Function() _Bus.Devices.Target(240).Powered))
        ' Enabling succeeds on the ack and marks the device connected.
        Assert.True(device.EnableDisableBootloader(CComBootloaderEnableDisable.DeviceStatusEnum.Enable))
        ' The target's bootloader is already on when Enable returns.
        Assert.True(_Bus.Devices.Target(2).BootloaderEnabled)
        Assert.True(device.Connected)
        Assert.True(device.EnableDisableBootloader(CComBootloaderEnableDisable.DeviceStatusEnum.Disable))
        Assert.False(_Bus.Devices.Target(2).BootloaderEnabled)
        ' Power off waits for the ack this time, so the target is off right after the call.
        Assert.Equal(Result.Success, device.EnableDisableTarget(CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOff, True))
        Assert.False(_Bus.Devices.Target(240).Powered)

        ' Each change raised its event once, in order, and no message of either kind came.
        Assert.Equal({True, False}, powered)
        Assert.Equal({True, False}, connected)
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub SendsAnUpgradeFileWithProgressAndUpdatesTheVersions()
        ' Next flash page, address, two main records; again for the next page.
        Dim lines As ArrayList = Host.UpgradeLines("D1 00 08 00", "D2 00 08 00",
                                                   "D3 00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F",
                                                   "D3 10 11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F",
                                                   "D1 40 08 00", "D2 40 08 00",
                                                   "D3 20 21 22 23 24 25 26 27 28 29 2A 2B 2C 2D 2E 2F")
        Dim device As New CDeviceInterface(_Layer, 6, True)
        ' Counts only successful acks, with Interlocked because the event can come from another
        ' thread.
        Dim acks As Integer
        Dim erasing As New List(Of Integer)
        Dim messages As New Text.StringBuilder
        Dim complete As CDeviceInterface.SendingCompleteEventArgs = Nothing
        AddHandler device.Ack, Sub(s, e) If e.Ack = Result.Success Then Interlocked.Increment(acks)
        AddHandler device.BusyErasing, Sub(s, e) erasing.Add(e.IterationNumber)
        AddHandler device.Message, Sub(s, e)
                                       SyncLock messages
                                           messages.Append(e.Message)
                                       End SyncLock
                                   End Sub
        AddHandler device.SendingComplete, Sub(s, e) complete = e
        ' Printed is shared by every test, so its length now marks where this send's printout
        ' starts.
        Dim printedBefore As Integer = _Bus.Printed.ToString.Length

        device.SendData(lines, New CDeviceVersionInfo("NEW", "3.2.1", "4.5", "7"))
        Assert.True(TestEnvironment.WaitFor(Function() complete IsNot Nothing, 30000))
        ' Both logs go to the test output, to read when an assert fails.
        _Output.WriteLine("Host:" & vbLf & messages.ToString & complete.Message)
        _Output.WriteLine("Device stand-in:" & vbLf & _Bus.Printed.ToString.Substring(printedBefore))

        Assert.True(complete.SendingSuccessful, messages.ToString & complete.Message)
        Assert.Equal("Sending successful on address 6" & vbCrLf, complete.Message)
        Dim target As Target = _Bus.Devices.Target(6)
        Assert.Equal(Host.Hex(lines), target.Lines)
        ' One successful ack for each of the seven lines.
        Assert.Equal(lines.Count, acks)
        ' Two polls while the erase runs, the third finds it complete.
        Assert.Equal({1, 2, 3}, erasing)
        Assert.Contains("Erase complete.", messages.ToString)
        ' The send left the target unlocked and wrote the versions given in CDeviceVersionInfo:
        ' firmware 3.2.1 as bytes 3, 2, 1, hardware 4.5 as 4, 5, and EEPROM 7.
        Assert.False(target.Locked)
        Assert.Equal("NEW", target.ProductCode)
        Assert.Equal(New Byte() {3, 2, 1}, target.Firmware)
        Assert.Equal(New Byte() {4, 5}, target.Hardware)
        Assert.Equal(7, CInt(target.EEPROMVersion))
    End Sub

    <Fact>
    Public Sub CancellingStopsTheSend()
        ' 100 lines, each "D3 00", a number from 00 to 63 hex, then 11 22.
        Dim lines As ArrayList = Host.UpgradeLines(Enumerable.Range(0, 100).Select(Function(i) "D3 00 " & i.ToString("X2") & " 11 22").ToArray)
        Dim device As New CDeviceInterface(_Layer, 8, True)
        Dim complete As CDeviceInterface.SendingCompleteEventArgs = Nothing
        ' Cancels on the fifth line's ack.
        AddHandler device.Ack, Sub(s, e)
                                   ' A reference comparison: SentFrame is the very CFrame from the
                                   ' list, and lines(4) is the fifth.
                                   If e.SentFrame Is lines(4) Then device.CancelSending = True
                               End Sub
        AddHandler device.SendingComplete, Sub(s, e) complete = e
        device.SendData(lines, Nothing)
        Assert.True(TestEnvironment.WaitFor(Function() complete IsNot Nothing, 30000))
        Assert.False(complete.SendingSuccessful)
        Assert.Contains("User Cancelled Sending", complete.Message)
        Assert.Equal(5, _Bus.Devices.Target(8).Lines.Count)
    End Sub

    <Fact>
    Public Sub SendsToTheAddressGiven()
        Dim lines As ArrayList = Host.UpgradeLines("D1 00 08 00", "D2 00 08 00", "D3 00 01 02 03")
        Dim device As New CDeviceInterface(_Layer, 10, True)
        Dim complete As CDeviceInterface.SendingCompleteEventArgs = Nothing
        AddHandler device.SendingComplete, Sub(s, e) complete = e
        ' This overload sends to address 9, not to the device's own address 10, which gets
        ' nothing.
        device.SendData(lines, 9, &HB0, Nothing)
        Assert.True(TestEnvironment.WaitFor(Function() complete IsNot Nothing, 30000))
        Assert.True(complete.SendingSuccessful)
        Assert.Equal(Host.Hex(lines), _Bus.Devices.Target(9).Lines)
        Assert.Empty(_Bus.Devices.Target(10).Lines)

        ' An empty list locks the bootloader and unlocks it again.
        complete = Nothing
        device.SendData(New ArrayList, Nothing)
        Assert.True(TestEnvironment.WaitFor(Function() complete IsNot Nothing, 30000))
        Assert.True(complete.SendingSuccessful)
        Assert.False(_Bus.Devices.Target(10).Locked)

        ' With no target nothing is sent, and the transfer ends as failed.
        complete = Nothing
        ' -1 leaves the device with no target.
        device.TargetAddress = -1
        device.SendData(lines, Nothing)
        ' Read with no wait: with no target, SendingComplete is raised before SendData returns.
        Assert.False(complete.SendingSuccessful)
        ' Sending is already False when SendData returns.
        Assert.False(device.Sending)
    End Sub
End Class
