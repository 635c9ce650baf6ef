Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The bootloader program (001) against the device stand-in: its start as a process, and its main
''' window as My.MyApplication opens it, on the port of the CommPort setting or the one chosen.
''' The window's own jobs (file, target, bootloader on/off, send and stop, versions and EEPROM) are
''' tested in BootloaderModuleTests. Message boxes are closed and their texts asserted on.
''' </summary>
<Collection("Bus")>
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly _Bus As Bus
    ''' <summary>
    ''' Set by Show, so Dispose closes only a window that a test opened.
    ''' </summary>
    Private _Form As frmAppLayerBootloader

    Public Sub New(ByVal bus As Bus)
        _Bus = bus
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the window closes its layer.
        If _Form IsNot Nothing Then _Form.Close()
    End Sub

    Private Shared Sub SetPort(ByVal name As String)
        ' The window reads the CommPort setting as it opens, so each test sets it before Show; the
        ' port chosen in a dialog is saved back to it.
        CSettingsManager.GetInstance.SaveSetting(CSettingsManager.SettingTypes.CommPort, name)
    End Sub

    Private Shared ReadOnly Property Port() As String
        Get
            Return CStr(CSettingsManager.GetInstance.GetSetting(CSettingsManager.SettingTypes.CommPort))
        End Get
    End Property

    ''' <summary>Opens the program's window, the dialogs it opens on the way handled; returns their texts.</summary>
    Private Function Show(ByVal handler As Func(Of Form, Boolean)) As List(Of String)
        Control.CheckForIllegalCrossThreadCalls = True
        ' A new window for each call. Form.Show raises Load, so the dialogs the window opens while
        ' starting reach the handler inside HandleDialogs.
        _Form = New frmAppLayerBootloader
        Return TestEnvironment.HandleDialogs(Sub() _Form.Show(), handler)
    End Function

    Private Function StatusQueries() As Integer
        Return Regex.Matches(_Bus.Printed.ToString, "<- 5A F1 B0 02 .. DA ").Count
    End Function

    <Fact>
    Public Sub StartsOnTheSetPortAndASecondStartFindsTheFirst()
        ' The "COM " plus number name form that CPort maps back to the port.
        SetPort("COM " & Bus.DevicePort)
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(frmAppLayerBootloader).Assembly.Location), "Bootloader.exe")
        ' The program starts as its own process under mono, in a fresh working folder.
        Dim start As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .WorkingDirectory = TestEnvironment.NewFolder("run")}
        Dim before As Integer = StatusQueries()
        Using first As Process = Process.Start(start)
            Try
                ' The layer's Open asks for the status, then the window's Load hook asks again.
                Assert.True(TestEnvironment.WaitFor(Function() StatusQueries() = before + 2, 30000), _Bus.Printed.ToString)
                ' The second start must end by itself with exit code 0, send no status query of
                ' its own (the count stays at before + 2) and leave the first running.
                Using second As Process = Process.Start(start)
                    Dim ended As Boolean = second.WaitForExit(30000)
                    ' Killed on timeout so a hung process doesn't outlive the test; the assert
                    ' then fails.
                    If Not ended Then second.Kill()
                    Assert.True(ended)
                    Assert.Equal(0, second.ExitCode)
                End Using
                Assert.False(first.HasExited)
                Assert.Equal(before + 2, StatusQueries())
            Finally
                ' The first process does not end on its own, so it is killed whether the asserts
                ' passed or not.
                first.Kill()
                first.WaitForExit(5000)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ChoosesThePortWithAutoDetectAndKeepsIt()
        ' "None" is port -1, so the window asks for a port as it opens.
        SetPort("None")
        ' The port form is answered with Auto Detect, then OK. Any other dialog, here the
        ' detection's message, is closed with Yes, which accepts the found port.
        Dim handler As Func(Of Form, Boolean) = Function(f)
                                                     If TypeOf f Is frmPort Then
                                                         TestEnvironment.FindControl(Of Button)(f, "Auto Detect").PerformClick()
                                                         TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                                                     Else
                                                         f.DialogResult = DialogResult.Yes
                                                         f.Close()
                                                     End If
                                                     Return True
                                                 End Function
        Dim shown As List(Of String) = Show(handler)
        ' The port form's text comes before the text of the message it opened.
        Assert.Equal(2, shown.Count)
        Assert.StartsWith("Change Comm Port", shown(0))
        Assert.Contains("A device appears to be attached to port COM 7.", shown(1))
        ' COM 7 shows in the title and is saved as the setting, and the device at 254 is reached
        ' through it.
        Assert.Equal("Bootloader - COM 7", _Form.Text)
        Assert.Equal("COM 7", Port)
        Assert.Equal("TUH (254) Connected", _Form.stbpBootloaderDevice.Text)
    End Sub

    <Fact>
    Public Sub APortThatIsNotThereGivesItsMessageAndThePortIsAskedFor()
        ' Bus maps only COM5 and COM7 to ptys, so opening COM 9 fails and the port is asked for.
        SetPort("COM 9")
        Dim shown As List(Of String) = Show(Function(f)
                                                If Not TypeOf f Is frmPort Then Return False
                                                ' FindPortInComboBox selects the device port in the
                                                ' form's list before OK takes it.
                                                CType(f, frmPort).FindPortInComboBox(Bus.DevicePort)
                                                TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                                                Return True
                                            End Function)
        Assert.Equal(2, shown.Count)
        ' The message names the port COM9, without the space the setting uses.
        Assert.Contains("COM9 not found on this computer.", shown(0))
        Assert.StartsWith("Change Comm Port", shown(1))
        Assert.Equal("Bootloader - COM 7", _Form.Text)
        Assert.Equal("COM 7", Port)
    End Sub

    ''' <summary>Clicks the toolbar button as the user does; returns the texts of the dialogs it opened.</summary>
    Private Function Click(ByVal button As ToolBarButton, Optional ByVal handler As Func(Of Form, Boolean) = Nothing) As List(Of String)
        Return TestEnvironment.HandleDialogs(Sub() GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_Form.tbBootloader, New Object() {New ToolBarButtonClickEventArgs(button)}),
                                             If(handler, Function(f) False))
    End Function

    ''' <summary>Waits for the condition; a message box shown meanwhile is closed and fails the test.</summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim met As Boolean
        Assert.Empty(TestEnvironment.CloseDialogs(Sub() met = TestEnvironment.WaitFor(condition, 30000)))
        Assert.True(met)
    End Sub

    <Fact>
    Public Sub SendsTheFileToThreeOfTheDevicesOnTheBusInTurn()
        SetPort("COM " & Bus.DevicePort)
        ' With a working port set, the window opens with no dialog at all.
        Assert.Empty(Show(Function(f) False))
        Dim lines As String() = {"D1 00 08 00", "D2 00 08 00", "D3 00 01 02 03"}
        Dim file As String = Path.Combine(TestEnvironment.NewFolder("upgrade"), "NEW-3.2.1.txt")
        Dim properties As String() = {"»ProductCode: ""NEW""", "»Firmware: ""3.2.1""", "»Hardware: ""4.5"""}
        ' Same layout as the window tests' upgrade file and the same key, but with no EEPROM
        ' property and three data lines.
        IO.File.WriteAllLines(file, {"New firmware", "»»»»"}.Concat(properties.Select(Function(p) EncryptDecrypt.Encrypt(p, "HglajdD213"))).Concat({"»»»»"}).Concat(lines).ToArray)
        ' A product code other than STD, so the device list shows that it is read for each
        ' address.
        _Bus.Devices.Target(12).ProductCode = "GTE"
        Dim chosen As Integer() = {3, 12, 30}
        With _Form
            Assert.Single(Click(.tbbOpen, Function(f)
                                              If f.GetType.Name <> "DialogForm" Then Return False
                                              f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                              TestEnvironment.FindControl(Of Button)(f, "Open").PerformClick()
                                              Return True
                                          End Function))
            WaitFor(Function() .txtCodeProduct.Text = "NEW")
            ' Type index 1, the type that address 3 brings back in the window tests.
            .cmbDeviceType.SelectedIndex = 1
            Dim items As String() = Nothing
            Assert.Single(TestEnvironment.HandleDialogs(Sub() .btnBootloadMultipleDevices.PerformClick(),
                                                        Function(f)
                                                            Dim list As CheckedListBox = TestEnvironment.FindControl(Of CheckedListBox)(f)
                                                            ' The items are copied first. Each index is the
                                                            ' address it names, as items(12) below shows, so
                                                            ' ticking by address ticks 3, 12 and 30.
                                                            items = list.Items.Cast(Of String).ToArray
                                                            For Each address As Integer In chosen
                                                                list.SetItemChecked(address, True)
                                                            Next
                                                            TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                                                            Return True
                                                        End Function))
            ' The devices that answer on the bus are named by their product code.
            Assert.Equal({"Address 0", "Address 1 - STD", "Address 12 - GTE", "Address 32"}, {items(0), items(1), items(12), items(32)})
            Assert.True(.chkMultipleDevices.Checked)
            ' Single Send is off while the multiple-device choice is on.
            Assert.False(.tbbSend.Enabled)
            ' Opened again, the dialog shows the choice; Cancel keeps it.
            Dim ticked As Integer() = Nothing
            ' The handler reads the ticks and returns False, and the dialog is then closed with
            ' Cancel.
            TestEnvironment.HandleDialogs(Sub() .btnBootloadMultipleDevices.PerformClick(), Function(f)
                                                                                               ticked = TestEnvironment.FindControl(Of CheckedListBox)(f).CheckedIndices.Cast(Of Integer).ToArray
                                                                                               Return False
                                                                                           End Function, DialogResult.Cancel)
            Assert.Equal(chosen, ticked)

            Assert.Empty(Click(.tbbMultipleDevices))
            ' Waiting first for the controls to lock proves the batch started, so the next wait
            ' can't pass on the Open button still enabled from before the run.
            WaitFor(Function() Not .tbbOpen.Enabled AndAlso Not .chkMultipleDevices.Enabled)
            WaitFor(Function() .rtbSendInfo.Text.Contains("Sending successful on address 30") AndAlso .tbbOpen.Enabled)
            ' The count is the place in the chosen list: 12 is second of three.
            Assert.Contains("Now writing to address 12 (2 of 3)", .rtbSendInfo.Text)
            For Each address As Integer In chosen
                Assert.Contains("Sending successful on address " & address, .rtbSendInfo.Text)
                Assert.Equal(lines, _Bus.Devices.Target(address).Lines)
                ' Each target's bootloader is off again after its transfer.
                Assert.False(_Bus.Devices.Target(address).BootloaderEnabled)
            Next

            ' With the file cleared no transfer starts, and the batch goes on without waiting for one.
            Assert.Empty(Click(.tbbClearData))
            Assert.Empty(Click(.tbbMultipleDevices))
            ' Waits for the last chosen address and for Open to unlock; the first address got the
            ' same message.
            WaitFor(Function() .rtbSendInfo.Text.Contains("Nothing sent to address 30: no upgrade file is loaded.") AndAlso .tbbOpen.Enabled)
            Assert.Contains("Nothing sent to address 3", .rtbSendInfo.Text)
        End With
    End Sub
End Class
