''' <summary>
''' The program's main window (My.MyApplication opens it): the bootloader window on an application
''' layer opened on the port of the CommPort setting ("COM n" or "USB"), asking with frmPort where
''' none is set or it won't open. The layer keeps the dongle check in force (NoDongle False).
''' </summary>
Public Class frmAppLayerBootloader
    Inherits BootloaderModule.frmRaldaTixBootloaderParent

    ''' <summary>The host's own bus address, as the port test (CTestCommPort) takes it.</summary>
    Private Const HostAddress As Long = &HFF

    ''' <summary>
    ''' Opens the port before the Load handlers run, so the status check on Load has a layer to ask.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim Settings As CSettingsManager = CSettingsManager.GetInstance
        Dim Port As New CPort(CStr(Settings.GetSetting(CSettingsManager.SettingTypes.CommPort, "None")))
        Do Until OpenPort(Port.Port)
            Using PortForm As New frmPort(Port.Port, True)
                ' Cancel leaves the window without a port.
                If PortForm.ShowDialog() <> DialogResult.OK Then
                    Port = New CPort(-1)
                    Exit Do
                End If
                Port = New CPort(PortForm.SelectedPort)
            End Using
            Settings.SaveSetting(CSettingsManager.SettingTypes.CommPort, Port.Name)
        Loop
        Me.Text &= " - " & Port.Name
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Makes the layer on the port (0 is USB), hands it to the window before its Open and keeps it
    ''' if it opens.
    ''' </summary>
    Private Function OpenPort(ByVal Port As Integer) As Boolean
        If Port < 0 Then Return False
        If Port = 0 Then
            ApplicationLayer = New CApplicationLayer(HostAddress, False, "", Me)
        Else
            ApplicationLayer = New CApplicationLayer(Port, HostAddress, False)
        End If
        If ApplicationLayer.Open() Then Return True
        ApplicationLayer.Close()
        ApplicationLayer = Nothing
        Return False
    End Function

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        If ApplicationLayer IsNot Nothing Then ApplicationLayer.Close()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>Asks the bus whether a target is in bootloader mode and shows the answer.</summary>
    Protected Overrides Sub CheckDeviceBootloaderStatus()
        If ApplicationLayer Is Nothing Then
            ShowBIDeviceStatus(CApplicationLayer.BootloaderStatusEnum.No_Device)
        Else
            ShowBIDeviceStatus(ApplicationLayer.IsInBootloaderMode)
        End If
    End Sub

    ''' <summary>
    ''' The slave heads (1-31, the addresses the multiple-devices choice is for) that answer on the
    ''' bus, each named by its product code; Nothing without a port.
    ''' </summary>
    Protected Overrides Function GetReaders(ByVal listtype As Objects.CReadersSingleton.ListType) As ArrayList
        If ApplicationLayer Is Nothing Then Return Nothing
        Dim Readers As New ArrayList
        For Address As Integer = 1 To 31
            Dim Reply As Objects.CCommandFrame = Nothing
            If ApplicationLayer.SendDataWaitForAck(New Objects.Commands.CComBootloaderRequestProductCode, Reply, Address, 100, 1S, 176) = CApplicationLayer.AppLayerMessages.Success _
                AndAlso TypeOf Reply Is Objects.Commands.CComBootloaderReplyProductCode Then
                Dim Reader As Objects.CReader = Objects.CReaderFactory.FromHeadNumber(Address)
                Reader.ReaderName = CType(Reply, Objects.Commands.CComBootloaderReplyProductCode).ProductCode
                Readers.Add(Reader)
            End If
        Next
        Return Readers
    End Function

End Class
