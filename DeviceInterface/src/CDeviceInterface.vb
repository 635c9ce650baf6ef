' Wraps an application-layer link to a bootloader device at one target address. It reads and
' rewrites the device's identity data (product code, hardware, firmware and EEPROM versions,
' serial number, single EEPROM bytes), switches the bootloader and target power, and drives bulk
' transfers. Single queries go straight to SendDataWaitForAck with a timeout and retry count.
' Writes and bulk transfers instead create a fresh CSendData in the WithEvents field _DataSender,
' whose events are caught here and re-raised to listeners. Power, connection and sending state sit
' in backing fields changed through private setters that raise events only on a real change. When
' the sender reports success, stored version info is written back before SendingComplete is
' raised.
Imports Objects
Imports Objects.Commands
Imports System.Threading

Public Class CDeviceInterface

#Region "Data Sending Events"

    ''' <summary>
    ''' The status and progress events reuse CSendData's delegate types, so listeners get the same
    ''' argument classes whether the event began here or was forwarded from the sender.
    ''' </summary>
    Public Event ConnectionStatusChanged As CSendData.BooleanEventHandler
    Public Event PoweredStatusChanged As CSendData.BooleanEventHandler
    Public Event RestartBootloader As EventHandler
    Public Event BusySending As EventHandler
    Public Event Message As CSendData.MessageEventHandler
    Public Event Ack As CSendData.AckEventHandler
    Public Event BusyErasing As CSendData.BusyErasingEventHandler
    Public Event ResendData As CSendData.ResendDataEventHandler
    ''' <summary>
    ''' These three events use argument classes declared inside this class rather than CSendData's.
    ''' </summary>
    Public Event MessageBox(ByVal sender As Object, ByVal e As MessageBoxEventArgs)
    Public Event SendingComplete(ByVal sender As Object, ByVal e As SendingCompleteEventArgs)
    Public Event BIDeviceStatus(ByVal sender As Object, ByVal e As BIDeviceStatusEventArgs)

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive USBDeviceRemoved and USBDeviceStatus from
    ''' the application layer given to the constructor.
    ''' </summary>
    Private WithEvents _AppLayer As CommsLayers.CApplicationLayer
    ''' <summary>
    ''' -1 means no target chosen; the SendData overloads that check the address refuse anything
    ''' below zero.
    ''' </summary>
    Private _TargetAddress As Integer = -1
    ''' <summary>
    ''' Replaced by a new CSendData on every write, version update and bulk transfer. Because it is
    ''' WithEvents, each assignment moves the handlers below from the old instance to the new one,
    ''' so only the latest sender's events are heard.
    ''' </summary>
    Private WithEvents _DataSender As CSendData
    ''' <summary>
    ''' Backing fields for Power, Connected and Sending. Change them through the underscore
    ''' properties so the change events fire; only the USB removal handler writes them directly.
    ''' </summary>
    Private __Powered As Boolean
    Private __Connected As Boolean
    Private __Sending As Boolean = False
    ''' <summary>
    ''' Passed unchanged into every CSendData created here.
    ''' </summary>
    Private _PerformErase As Boolean = True
    ''' <summary>
    ''' Set by SendData and read when the sender reports success, to write version data back to the
    ''' device.
    ''' </summary>
    Private _VersionInfo As CDeviceVersionInfo

    ''' <summary>
    ''' Carries the final text and outcome of a bulk transfer to SendingComplete listeners.
    ''' </summary>
    Public Class SendingCompleteEventArgs
        Inherits EventArgs
        Private _Message As String
        Private _SendingSuccessful As Boolean

        Public Sub New(ByVal Message As String, ByVal SendingSuccessful As Boolean)
            MyBase.New()
            _Message = Message
            _SendingSuccessful = SendingSuccessful
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

        Public ReadOnly Property SendingSuccessful() As Boolean
            Get
                Return _SendingSuccessful
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Asks listeners to show Message under Title; raised for a failed bootloader enable/disable, a
    ''' refused voltage and an unanswered target power command.
    ''' </summary>
    Public Class MessageBoxEventArgs
        Inherits EventArgs
        Private _Message As String
        Private _Title As String

        Public Sub New(ByVal Message As String, ByVal Title As String)
            MyBase.New()
            _Message = Message
            _Title = Title
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps a bootloader status reported by the application layer for BIDeviceStatus listeners.
    ''' </summary>
    Public Class BIDeviceStatusEventArgs
        Inherits EventArgs
        Private _DeviceStatus As CommsLayers.CApplicationLayer.BootloaderStatusEnum

        Public Sub New(ByVal DeviceStatus As CommsLayers.CApplicationLayer.BootloaderStatusEnum)
            MyBase.New()
            _DeviceStatus = DeviceStatus
        End Sub

        Public ReadOnly Property DeviceStatus() As CommsLayers.CApplicationLayer.BootloaderStatusEnum
            Get
                Return _DeviceStatus
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The On methods are the only places these events are raised, and being Protected Overridable
    ''' they let a subclass observe or suppress each one.
    ''' </summary>
    Protected Overridable Sub OnBIDeviceStatus(ByVal e As BIDeviceStatusEventArgs)
        RaiseEvent BIDeviceStatus(Me, e)
    End Sub

    Protected Overridable Sub OnSendingComplete(ByVal e As SendingCompleteEventArgs)
        RaiseEvent SendingComplete(Me, e)
    End Sub

    Protected Overridable Sub OnMessageBox(ByVal e As MessageBoxEventArgs)
        RaiseEvent MessageBox(Me, e)
    End Sub

    Protected Overridable Sub OnResendData(ByVal e As CSendData.ResendDataEventArgs)
        RaiseEvent ResendData(Me, e)
    End Sub

    Protected Overridable Sub OnBusyErasing(ByVal e As CSendData.BusyErasingEventArgs)
        RaiseEvent BusyErasing(Me, e)
    End Sub

    Protected Overridable Sub OnConnectionStatusChanged(ByVal e As CSendData.BooleanEventArgs)
        RaiseEvent ConnectionStatusChanged(Me, e)
    End Sub

    Protected Overridable Sub OnPoweredStatusChanged(ByVal e As CSendData.BooleanEventArgs)
        RaiseEvent PoweredStatusChanged(Me, e)
    End Sub

    ''' <summary>
    ''' RestartBootloader and BusySending carry no data, so a fresh EventArgs is built each time.
    ''' </summary>
    Protected Overridable Sub OnRestartBootloader()
        RaiseEvent RestartBootloader(Me, New EventArgs)
    End Sub

    Protected Overridable Sub OnBusySending()
        RaiseEvent BusySending(Me, New EventArgs)
    End Sub

    Protected Overridable Sub OnMessage(ByVal e As CSendData.MessageEventArgs)
        RaiseEvent Message(Me, e)
    End Sub

    Protected Overridable Sub OnAck(ByVal e As CSendData.AckEventArgs)
        RaiseEvent Ack(Me, e)
    End Sub

#End Region

    ''' <summary>
    ''' Kept private so every instance is built with an application layer, target address and erase
    ''' flag.
    ''' </summary>
    Private Sub New()
    End Sub

    Const BootLoaderDeviceInterface As Integer = 240
    ''' <summary>
    ''' Retry count for single request/reply exchanges; EnableDisableBootloader passes 1 instead.
    ''' </summary>
    Const NumberOfRequestRetries As Integer = 3

    ''' <summary>
    ''' Only stores its arguments; nothing is sent until a method is called.
    ''' </summary>
    Public Sub New(ByVal ApplicationLayer As CommsLayers.CApplicationLayer, ByVal TargetAddress As Integer, ByVal PerformErase As Boolean)
        MyBase.New()
        _AppLayer = ApplicationLayer
        _TargetAddress = TargetAddress
        _PerformErase = PerformErase
    End Sub

    ''' <summary>
    ''' A change affects only CSendData instances created afterwards, since each one is given the
    ''' value when it is built.
    ''' </summary>
    Public Property PerformErase() As Boolean
        Set(ByVal Value As Boolean)
            _PerformErase = Value
        End Set
        Get
            Return _PerformErase
        End Get
    End Property

    ''' <summary>
    ''' Read by the queries at every call; a running transfer was given its address when its sender
    ''' was built.
    ''' </summary>
    Public Property TargetAddress() As Integer
        Set(ByVal Value As Integer)
            _TargetAddress = Value
        End Set
        Get
            Return _TargetAddress
        End Get
    End Property

    Public ReadOnly Property Power() As Boolean
        Get
            Return _Powered
        End Get
    End Property

    ''' <summary>
    ''' Raises PoweredStatusChanged only when the value changes. Switching off first clears
    ''' _Connected, so ConnectionStatusChanged(False) reaches listeners before
    ''' PoweredStatusChanged(False); switching on leaves the connection flag alone.
    ''' </summary>
    Private Property _Powered() As Boolean
        Set(ByVal Value As Boolean)
            If __Powered <> Value Then
                __Powered = Value
                If Not __Powered Then
                    _Connected = False ' if the target is off, we can't be connected to it, despite what the BID might say
                End If
                OnPoweredStatusChanged(New CSendData.BooleanEventArgs(__Powered))
            End If
        End Set
        Get
            Return __Powered
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return _Connected
        End Get
    End Property

    ''' <summary>
    ''' Raises ConnectionStatusChanged only on a real change, so repeated successful enables raise
    ''' it once.
    ''' </summary>
    Private Property _Connected() As Boolean
        Set(ByVal Value As Boolean)
            If __Connected <> Value Then
                __Connected = Value
                OnConnectionStatusChanged(New CSendData.BooleanEventArgs(__Connected))
            End If
        End Set
        Get
            Return __Connected
        End Get
    End Property

    Public ReadOnly Property Sending() As Boolean
        Get
            Return _Sending
        End Get
    End Property

    ''' <summary>
    ''' BusySending fires only on the False-to-True edge; dropping back to False raises nothing.
    ''' </summary>
    Private Property _Sending() As Boolean
        Set(ByVal Value As Boolean)
            If __Sending <> Value Then
                __Sending = Value
                If __Sending = True Then
                    OnBusySending()
                End If
            End If
        End Set
        Get
            Return __Sending
        End Get
    End Property

    ''' <summary>
    ''' Reads one EEPROM byte with a 1000 ms timeout. The result stays 0 when there is no reply, no
    ''' frame or a reply of another type; such a frame goes to Ack_Result so an error ack is
    ''' reported as a message.
    ''' </summary>
    Public Function ReadEEPROMLocation(ByVal EEPROMLocation As Integer, ByVal EEPROMAddressOrder As CComBootloaderEEPROMAddressOrder.AddressOrderEnum) As Byte
        Dim returnFrame As Objects.CCommandFrame
        Dim DataByte As Byte
        Select Case _AppLayer.SendDataWaitForAck(New CComBootLoaderReadEEPROM(EEPROMLocation, EEPROMAddressOrder), returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    If TypeOf (returnFrame) Is CComBootLoaderReplyReadEEPROM Then
                        DataByte = CType(returnFrame, CComBootLoaderReplyReadEEPROM).DataByte
                    Else
                        Ack_Result(CommsLayers.CApplicationLayer.AppLayerMessages.Success, returnFrame)
                    End If
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & vbCrLf))
        End Select
        Return DataByte
    End Function

    ''' <summary>
    ''' Sends one write through a new CSendData and returns True only for an arSuccess ack. Any
    ''' other ack code gives False and keeps the sender; a missing or non-ack reply gives False and
    ''' sets _DataSender to Nothing.
    ''' </summary>
    Public Function WriteEEPROMLocation(ByVal Address As Long, ByVal Data As Byte, ByVal EEPROMAddressOrder As CComBootloaderEEPROMAddressOrder.AddressOrderEnum) As Boolean
        _DataSender = New CSendData(_AppLayer, TargetAddress, _PerformErase)

        Dim SentFrame As CCommandFrame = _DataSender.SendFrame(New CComBootLoaderWriteEEPROM(Address, Data, 2, EEPROMAddressOrder))
        If Not SentFrame Is Nothing AndAlso TypeOf (SentFrame) Is CComBootloaderAck Then
            If CType(SentFrame, CComBootloaderAck).AckResponse = CComBootloaderAck.AckResponses.arSuccess Then
                Return True
            Else
                Return False
            End If
        Else
            _DataSender = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing on no reply, on an empty reply or on a reply of another type; a reply of
    ''' another type is handed to Ack_Result for reporting.
    ''' </summary>
    Public Function RequestProductCode() As String
        Dim returnFrame As Objects.CCommandFrame
        Dim x As String
        Select Case _AppLayer.SendDataWaitForAck(New Commands.CComBootloaderRequestProductCode, returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    If TypeOf (returnFrame) Is CComBootloaderReplyProductCode Then
                        x = CType(returnFrame, CComBootloaderReplyProductCode).ProductCode
                    Else
                        Ack_Result(CommsLayers.CApplicationLayer.AppLayerMessages.Success, returnFrame)
                    End If
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting product code." & vbCrLf))
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Formats as major.minor, e.g. version 2.5 gives "2.5", the form UpdateHardwareVersion
    ''' compares against; "0" means no version was obtained.
    ''' </summary>
    Public Function RequestHardwareString() As String
        Dim Version As System.Version
        Version = RequestHardwareVersion()
        If Version Is Nothing Then
            Return "0"
        Else
            Return Version.ToString(2)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing on no reply, on an empty reply or on any other application-layer result;
    ''' only No_Reply_Received is reported as a message.
    ''' </summary>
    Public Function RequestHardwareVersion() As System.Version
        Dim returnFrame As Objects.CCommandFrame
        Dim x As System.Version
        Select Case _AppLayer.SendDataWaitForAck(New CComBootloaderRequestHardwareVersion, returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    ' A reply of another frame type gives no version.
                    x = TryCast(returnFrame, CComBootloaderReplyHardwareVersion)?.Version
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting hardware version." & vbCrLf))
        End Select
        Return x
    End Function

    Public Function RequestSerialNumber() As String
        'Default unknown Serial Number - for backwards comptability with older devices
        Dim x As String = String.Empty
        Dim returnFrame As Objects.CCommandFrame
        Select Case _AppLayer.SendDataWaitForAck(New CComBootloaderRequestSerialNumber, returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                ' TypeOf on Nothing is False, so no separate null check is needed before the cast.
                If TypeOf returnFrame Is CComBootloaderReplySerialNumber Then
                    x = CType(returnFrame, CComBootloaderReplySerialNumber).SerialNumber
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting serial number." & vbCrLf))
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Uses a 100 ms timeout, a tenth of the other queries. An empty reply or one of another type
    ''' gives NotSpecified.
    ''' </summary>
    Public Function RequestEEPROMAddressOrder() As CComBootloaderEEPROMAddressOrder.AddressOrderEnum
        Dim returnFrame As Objects.CCommandFrame
        Dim x As CComBootloaderEEPROMAddressOrder.AddressOrderEnum
        Select Case _AppLayer.SendDataWaitForAck(New CComBootloaderEEPROMAddressOrder, returnFrame, _TargetAddress, 100, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    If TypeOf (returnFrame) Is CComBootloaderEEPROMAddressOrder Then
                        x = CType(returnFrame, CComBootloaderEEPROMAddressOrder).EEPROMAddressOrder
                    Else
                        x = CComBootloaderEEPROMAddressOrder.AddressOrderEnum.NotSpecified
                    End If
                Else
                    x = CComBootloaderEEPROMAddressOrder.AddressOrderEnum.NotSpecified
                End If
            ' On no reply x keeps the enum's default value and is not set to NotSpecified explicitly.
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting EEPROM address order." & vbCrLf))
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Formats as major.minor.build, e.g. 1.2.3 gives "1.2.3", the form UpdateFirmwareVersion
    ''' compares against. ToString(3) throws ArgumentException if the version has no build
    ''' component.
    ''' </summary>
    Public Function RequestFirmwareString() As String
        Dim Version As System.Version
        Version = RequestFirmwareVersion()
        If Version Is Nothing Then
            Return "0"
        Else
            Return Version.ToString(3)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as RequestHardwareVersion: Nothing unless a CComBootloaderReplyFirmwareVersion
    ''' comes back.
    ''' </summary>
    Public Function RequestFirmwareVersion() As System.Version
        Dim returnFrame As Objects.CCommandFrame
        Dim x As System.Version
        Select Case _AppLayer.SendDataWaitForAck(New CComBootloaderRequestFirmwareVersion, returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    x = TryCast(returnFrame, CComBootloaderReplyFirmwareVersion)?.Version
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting firmware version." & vbCrLf))
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Formats only the major component, e.g. a version 7.0 gives "7", matching Version.ToString of
    ''' the byte passed to UpdateEEPROMVersion.
    ''' </summary>
    Public Function RequestEEPROMString() As String
        Dim Version As System.Version
        Version = RequestEEPROMVersion()
        If Version Is Nothing Then
            Return "0"
        Else
            Return Version.ToString(1)
        End If
    End Function

    ''' <summary>
    ''' Reads EEPROMVersion from the reply, where the other two version queries read Version.
    ''' </summary>
    Public Function RequestEEPROMVersion() As System.Version
        Dim returnFrame As Objects.CCommandFrame
        Dim x As System.Version
        Select Case _AppLayer.SendDataWaitForAck(New CComBootloaderRequestEEPROMVersion, returnFrame, _TargetAddress, 1000, NumberOfRequestRetries, 176)
            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                If Not returnFrame Is Nothing Then
                    x = TryCast(returnFrame, CComBootloaderReplyEEPROMVersion)?.EEPROMVersion
                End If
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & " when requesting EEPROM version." & vbCrLf))
        End Select
        Return x
    End Function


    ''' <summary>
    ''' Sends the new EEPROM version through a fresh CSendData and reports the outcome both as a
    ''' Message event and as the return value.
    ''' </summary>
    Public Function UpdateEEPROMVersion(ByVal Version As Byte) As Boolean

        Dim bResult As Boolean = False
        Dim sentFrame As CCommandFrame

        _DataSender = New CSendData(_AppLayer, TargetAddress, _PerformErase)

        sentFrame = _DataSender.SendFrame(New CComBootloaderUpdateEEPROMVersion(Version))

        If TypeOf sentFrame Is CComBootloaderAck Then
            ' Any reply other than an ack, and any ack code other than arSuccess or
            ' arSuccessButConfirmLater, gives False.
            Select Case CType(sentFrame, CComBootloaderAck).AckResponse
                Case CComBootloaderAck.AckResponses.arSuccess
                    bResult = True
                ' An arSuccessButConfirmLater ack is not taken as failure. After 100 ms the value is read back,
                ' and success is reported if it matches.
                Case CComBootloaderAck.AckResponses.arSuccessButConfirmLater
                    Thread.Sleep(100)
                    ' Byte 7 gives "7" and is compared with the one-component string read back, so
                    ' any stored version with major 7 confirms it.
                    If RequestEEPROMString() = Version.ToString Then
                        bResult = True
                    End If
            End Select
        End If

        If Not bResult Then
            OnMessage(New CSendData.MessageEventArgs("EEPROM version not updated." & vbCrLf))
        Else
            OnMessage(New CSendData.MessageEventArgs("EEPROM version updated." & vbCrLf))
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same flow as UpdateEEPROMVersion, for the hardware major and minor numbers.
    ''' </summary>
    Public Function UpdateHardwareVersion(ByVal MajorVersion As Byte, ByVal MinorVersion As Byte) As Boolean

        Dim bResult As Boolean = False
        Dim sentFrame As CCommandFrame

        _DataSender = New CSendData(_AppLayer, TargetAddress, _PerformErase)

        sentFrame = _DataSender.SendFrame(New CComBootloaderUpdateHardwareVersion(MajorVersion, MinorVersion))

        If TypeOf sentFrame Is CComBootloaderAck Then
            Select Case CType(sentFrame, CComBootloaderAck).AckResponse
                Case CComBootloaderAck.AckResponses.arSuccess
                    bResult = True
                Case CComBootloaderAck.AckResponses.arSuccessButConfirmLater
                    Thread.Sleep(100)
                    ' Major 2 and minor 5 build "2.5", the two-component form
                    ' RequestHardwareString returns.
                    If RequestHardwareString() = MajorVersion & "." & MinorVersion Then
                        bResult = True
                    End If
            End Select
        End If

        If Not bResult Then
            OnMessage(New CSendData.MessageEventArgs("Hardware version not updated." & vbCrLf))
        Else
            OnMessage(New CSendData.MessageEventArgs("Hardware version updated." & vbCrLf))
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Same flow for the product code; confirmation compares the code read back with the sent
    ''' string.
    ''' </summary>
    Public Function UpdateProductCode(ByVal Version As String) As Boolean

        Dim bResult As Boolean = False
        Dim sentFrame As CCommandFrame

        _DataSender = New CSendData(_AppLayer, TargetAddress, _PerformErase)

        sentFrame = _DataSender.SendFrame(New CComBootloaderUpdateProductCode(Version))

        If TypeOf sentFrame Is CComBootloaderAck Then
            Select Case CType(sentFrame, CComBootloaderAck).AckResponse
                Case CComBootloaderAck.AckResponses.arSuccess
                    bResult = True
                Case CComBootloaderAck.AckResponses.arSuccessButConfirmLater
                    Thread.Sleep(100)
                    If RequestProductCode() = Version Then
                        bResult = True
                    End If
            End Select
        End If

        If Not bResult Then
            OnMessage(New CSendData.MessageEventArgs("Product code not updated." & vbCrLf))
        Else
            OnMessage(New CSendData.MessageEventArgs("Product code updated." & vbCrLf))
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same flow for the firmware major, minor and build numbers.
    ''' </summary>
    Public Function UpdateFirmwareVersion(ByVal MajorVersion As Byte, ByVal MinorVersion As Byte, ByVal BuildVersion As Byte) As Boolean

        Dim bResult As Boolean = False
        Dim sentFrame As CCommandFrame

        _DataSender = New CSendData(_AppLayer, TargetAddress, _PerformErase)

        sentFrame = _DataSender.SendFrame(New CComBootloaderUpdateFirmwareVersion(MajorVersion, MinorVersion, BuildVersion))

        If TypeOf sentFrame Is CComBootloaderAck Then
            Select Case CType(sentFrame, CComBootloaderAck).AckResponse
                Case CComBootloaderAck.AckResponses.arSuccess
                    bResult = True
                Case CComBootloaderAck.AckResponses.arSuccessButConfirmLater
                    Thread.Sleep(100)
                    Dim currentVersion As String = RequestFirmwareString()
                    ' Major 1, minor 2, build 3 give "1.2.3", the three-component form
                    ' RequestFirmwareString returns.
                    If currentVersion = MajorVersion & "." & MinorVersion & "." & BuildVersion Then
                        bResult = True
                    End If
            End Select
        End If

        If Not bResult Then
            OnMessage(New CSendData.MessageEventArgs("Firmware version not updated." & vbCrLf))
        Else
            OnMessage(New CSendData.MessageEventArgs("Firmware version updated." & vbCrLf))
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Returns True only when the application layer reports Success; the reply frame itself is not
    ''' inspected. Results other than Success and No_Reply_Received return False with no message and
    ''' no change to the connection flag.
    ''' </summary>
    Public Function EnableDisableBootloader(ByVal Status As CComBootloaderEnableDisable.DeviceStatusEnum) As Boolean

        Dim returnFrame As Objects.CCommandFrame = New CComNullCommand
        Dim SelectResult As CommsLayers.CApplicationLayer.AppLayerMessages
        Dim BootloaderCommand As CComBootloaderEnableDisable

        EnableDisableBootloader = False

        BootloaderCommand = New CComBootloaderEnableDisable(Status)
        ' Sent once with a retry count of 1, unlike the other requests.
        SelectResult = _AppLayer.SendDataWaitForAck(BootloaderCommand, returnFrame, _TargetAddress, 1000, 1, 176)

        Select Case SelectResult
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                ' No reply is taken to mean the link is gone, so the connection flag drops before
                ' the message box is raised.
                _Connected = False
                OnMessageBox(New MessageBoxEventArgs("No reply received from device at address " & _TargetAddress & vbCrLf, "Enable/Disable Bootloader Failed"))

            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                ' an Ack was received but we should assume that if we're getting a connection status change, that it succeeded.
                If Status = CComBootloaderEnableDisable.DeviceStatusEnum.Enable Then
                    _Connected = True
                ElseIf Status = CComBootloaderEnableDisable.DeviceStatusEnum.Disable Then
                    _Connected = False ' if we've just disabled the bootloader, don't expect to be able to talk to it
                End If
                EnableDisableBootloader = True
        End Select

    End Function

    ''' <summary>
    ''' Powers the target on or off through the fixed address 240 (the value of
    ''' BootLoaderDeviceInterface), not _TargetAddress, and returns the application-layer result so
    ''' callers can tell no reply from success. Voltage defaults to 50.
    ''' </summary>
    Public Function EnableDisableTarget(ByVal Status As CComBootloaderTargetBootup.DeviceStatusEnum, ByVal WaitForAck As Boolean, Optional ByVal Voltage As Byte = 50) As CommsLayers.CApplicationLayer.AppLayerMessages
        Dim returnFrame As Objects.CCommandFrame
        Dim SelectResult As CommsLayers.CApplicationLayer.AppLayerMessages

        'Voltage Conversion Details:

        ' BID takes a number x representative of the output from to be applied to the DAC.
        'This number ranges from 128 to 0, and the resulting voltage conforms to the following
        'formula:
        ' Voltage Out = ( 128 - x ) * 2.8 / 128

        ' Using the above formula, we find the following:
        '   - Normal Power on Voltage:
        '       - Compute the above formula to obtain
        '           Vout = (128 - 50) * 2.8 / 128 = 1.7
        '       - So the valid power on value is 50

        '   - Lowest Practically Allowed Power on Voltage:
        '       - Compute the above formula to obtain
        '           Vout = (128 - 64) * 2.8 / 128 = 1.4
        '       - So the lowest practically allowed power on value is 64

        '   - Resulting Valid Power on Range:
        '       24 to 64
        If Voltage = Nothing Or Voltage = 0 Then
            ' Nothing for a Byte is 0, so only zero is refused here, with No_Reply_Received returned
            ' and nothing sent. The 24 to 64 range is not checked. At 24 the formula gives (128 -
            ' 24) * 2.8 / 128 = 2.275 V.
            OnMessageBox(New MessageBoxEventArgs("Target Power On Voltage was not set." & vbCrLf, "Failure"))
            Return CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
        End If


        If WaitForAck Then
            SelectResult = _AppLayer.SendDataWaitForAck(New CComBootloaderTargetBootup(Status, Voltage), returnFrame, 240, 1000, NumberOfRequestRetries, 176)
        Else
            ' Without waiting, a command sent is taken as acknowledged.
            SelectResult = _AppLayer.SendData(New CComBootloaderTargetBootup(Status, Voltage), 240, 176)
            ' The built arSuccess ack sends a successful SendData into the same Success branch as
            ' a real ack, so _Powered is updated; any other SendData result leaves power state
            ' unchanged.
            returnFrame = New CComBootloaderAck(CComBootloaderAck.AckResponses.arSuccess)
        End If
        Select Case SelectResult
            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                OnMessageBox(New MessageBoxEventArgs("No reply received from device at address " & _TargetAddress, "Enable/Disable Target Failed"))

            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                ' _Powered changes only for an arSuccess ack; switching it off also clears the
                ' connection flag through its setter.
                If TypeOf (returnFrame) Is CComBootloaderAck Then
                    If CType(returnFrame, CComBootloaderAck).AckResponse = CComBootloaderAck.AckResponses.arSuccess Then
                        If Status = CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOn Then
                            _Powered = True
                        ElseIf Status = CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOff Then
                            _Powered = False
                        End If
                    ElseIf CType(returnFrame, CComBootloaderAck).AckResponse = &HF8 Then
                        OnMessage(New CSendData.MessageEventArgs("The target device could not be powered up." & vbCrLf))
                    Else
                        OnMessage(New CSendData.MessageEventArgs("An unexpected response was received from the BID or TUH." & vbCrLf))
                    End If
                Else
                    OnMessage(New CSendData.MessageEventArgs("Unexpected reply command received when attempting to power up target." & vbCrLf))
                End If
            ' Other application-layer results raise nothing here and are only returned.
            Case Else

        End Select

        Return SelectResult

    End Function

    ''' <summary>
    ''' Clears the sending flag first, then on success writes stored version data back in the order
    ''' EEPROM, firmware, hardware, product code before raising SendingComplete. Each update assigns
    ''' a new CSendData to _DataSender, replacing the sender that raised this event.
    ''' </summary>
    Private Sub myDataSender_SendingComplete(ByVal sender As Object, ByVal e As CSendData.BooleanEventArgs) Handles _DataSender.SendingComplete
        _Sending = False
        If e.Value = True Then
            If Not _VersionInfo Is Nothing Then
                UpdateEEPROMVersion(_VersionInfo.EEPROMVersion)
                UpdateFirmwareVersion(_VersionInfo.FirmwareMajorVersion, _VersionInfo.FirmwareMinorVersion, _VersionInfo.FirmwareRevisionNumber)
                UpdateHardwareVersion(_VersionInfo.HardwareMajorVersion, _VersionInfo.HardwareMinorVersion)
                UpdateProductCode(_VersionInfo.ProductCode)
            End If
            OnSendingComplete(New SendingCompleteEventArgs("Sending successful on address " & _TargetAddress & vbCrLf, e.Value))
        Else
            ' On failure no versions are written, and the error text comes from the sender still
            ' held in _DataSender, since nothing on this path replaces it.
            OnSendingComplete(New SendingCompleteEventArgs("Sending failed on address " & _TargetAddress & ": " & _DataSender.ErrorMessage, e.Value))
        End If
    End Sub

    ''' <summary>
    ''' This and the other one-line handlers re-raise sender events, so listeners subscribe to this
    ''' class only.
    ''' </summary>
    Private Sub myDataSender_ResendData(ByVal sender As Object, ByVal e As CSendData.ResendDataEventArgs) Handles _DataSender.ResendData
        OnResendData(e)
    End Sub

    Private Sub myDataSender_RestartBootloader(ByVal sender As Object, ByVal e As CSendData.MessageEventArgs) Handles _DataSender.RestartBootloader
        ' An empty message skips the text and only raises RestartBootloader.
        If e.Message <> String.Empty Then
            OnMessage(New CSendData.MessageEventArgs("Error during transmission (" & e.Message & "), bootload restarting" & vbCrLf))
        End If
        OnRestartBootloader()

    End Sub

    ''' <summary>
    ''' Starts a bulk transfer to pTargetAddress with an explicit sender address. _Sending and
    ''' _VersionInfo are set before the address check, so a refused call still raises BusySending
    ''' and then SendingComplete(False).
    ''' </summary>
    Public Sub SendData(ByVal Data As ArrayList, ByVal pTargetAddress As Integer, ByVal SenderAddress As Integer, ByVal VersionInfo As CDeviceVersionInfo)
        _Sending = True
        _VersionInfo = VersionInfo
        If pTargetAddress >= 0 Then
            ' SyncLock on the shared CSendData.Starting object serialises sender construction
            ' across every CDeviceInterface using it.
            SyncLock CSendData.Starting
                _DataSender = New CSendData(Data, _AppLayer, pTargetAddress, _PerformErase, SenderAddress)
            End SyncLock
        Else
            ' With no target nothing is sent, and the transfer ends at once as failed.
            _Sending = False
            OnSendingComplete(New SendingCompleteEventArgs("Sending failed: no target address chosen" & vbCrLf, False))
        End If
    End Sub

    ''' <summary>
    ''' Same as above, but uses the TargetAddress property and sender address 176, the same value
    ''' the queries pass.
    ''' </summary>
    Public Sub SendData(ByVal Data As ArrayList, ByVal VersionInfo As CDeviceVersionInfo)
        _Sending = True
        _VersionInfo = VersionInfo
        If Me.TargetAddress >= 0 Then
            SyncLock CSendData.Starting
                _DataSender = New CSendData(Data, _AppLayer, Me.TargetAddress, _PerformErase, 176)
            End SyncLock
        Else
            _Sending = False
            OnSendingComplete(New SendingCompleteEventArgs("Sending failed: no target address chosen" & vbCrLf, False))
        End If
    End Sub

    ''' <summary>
    ''' This overload does not check the address, so a negative pTargetAddress goes straight to
    ''' CSendData.
    ''' </summary>
    Public Sub SendData(ByVal Data As ArrayList, ByVal pTargetAddress As Integer, ByVal VersionInfo As CDeviceVersionInfo)
        _Sending = True
        _VersionInfo = VersionInfo
        SyncLock CSendData.Starting
            _DataSender = New CSendData(Data, _AppLayer, pTargetAddress, _PerformErase, 176)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Write-only trigger: any assigned value, True or False, cancels a running transfer; when
    ''' nothing is sending it does nothing. No SendingComplete is raised here.
    ''' </summary>
    Public WriteOnly Property CancelSending() As Boolean
        Set(ByVal Value As Boolean)
            If _Sending Then
                ' A failed single write can have dropped the sender.
                If _DataSender IsNot Nothing Then _DataSender.Cancel()
                _Sending = False
            End If
        End Set
    End Property

    Private Sub myDataSender_Ack(ByVal sender As Object, ByVal e As CSendData.AckEventArgs) Handles _DataSender.Ack
        OnAck(e)
    End Sub

    ''' <summary>
    ''' Prints the frame's bytes after a leading space, or just a line break when no frame is given.
    ''' </summary>
    Private Sub PrintBytes(ByVal myFrame As CFrame)
        If Not myFrame Is Nothing Then
            OnMessage(New CSendData.MessageEventArgs(" " & myFrame.PrintBytes & vbCrLf))
        Else
            OnMessage(New CSendData.MessageEventArgs(vbCrLf))
        End If
    End Sub

    ''' <summary>
    ''' Turns an application-layer result and reply into Message events. A Success reply is
    ''' converted to CComBootloaderAck; if that conversion fails, the exception is rethrown to the
    ''' caller.
    ''' </summary>
    Private Sub Ack_Result(ByVal Ack As CommsLayers.CApplicationLayer.AppLayerMessages, ByVal returnFrame As Objects.CCommandFrame, Optional ByVal SentFrame As CFrame = Nothing)
        Try
            Select Case Ack
                Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                    OnMessage(New CSendData.MessageEventArgs("No reply received from device at address " & _TargetAddress & vbCrLf))
                Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                    Dim AckResponse As CComBootloaderAck = returnFrame
                    If Not AckResponse Is Nothing Then
                        Select Case AckResponse.AckResponse
                            Case CComBootloaderAck.AckResponses.arChecksumFailure
                                OnMessage(New CSendData.MessageEventArgs("Checksum failure!"))
                                ' The two callers in this class pass no SentFrame, so PrintBytes
                                ' only adds a line break after these messages.
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arDiscriminatorFailure
                                OnMessage(New CSendData.MessageEventArgs("Discriminator failure!"))
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arIncorrectArgument
                                OnMessage(New CSendData.MessageEventArgs("Incorrect Argument!"))
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arIncorrectCommand
                                OnMessage(New CSendData.MessageEventArgs("Incorrect Command!"))
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arIncorrectMemoryAddress
                                OnMessage(New CSendData.MessageEventArgs("Incorrect Memory Address!"))
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arBootloaderUnlocked
                                OnMessage(New CSendData.MessageEventArgs("Writing to bootloader in unlocked state!"))
                                PrintBytes(SentFrame)
                            Case CComBootloaderAck.AckResponses.arWriteFailure
                                OnMessage(New CSendData.MessageEventArgs("Writing failed!"))
                                PrintBytes(SentFrame)
                            ' arSuccess and codes not listed produce no message.
                            Case CComBootloaderAck.AckResponses.arSuccess
                        End Select
                    End If
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub _DataSender_BusyErasing(ByVal sender As Object, ByVal e As CSendData.BusyErasingEventArgs) Handles _DataSender.BusyErasing
        OnBusyErasing(e)
    End Sub

    ''' <summary>
    ''' Raises a new args object with the same text, so listeners do not share the sender's
    ''' instance.
    ''' </summary>
    Private Sub _DataSender_Message(ByVal sender As Object, ByVal e As CSendData.MessageEventArgs) Handles _DataSender.Message
        OnMessage(New CSendData.MessageEventArgs(e.Message))
    End Sub

    ''' <summary>
    ''' Runs when the USB device goes away. It writes the backing fields directly, bypassing the
    ''' change checks, so both status events fire even if already False, powered first, then
    ''' connected.
    ''' </summary>
    Private Sub _AppLayer_USBDeviceRemoved() Handles _AppLayer.USBDeviceRemoved
        If Sending Then
            ' Assigning the write-only property cancels the sender and clears _Sending.
            CancelSending = True
        End If
        __Powered = False
        __Connected = False
        OnPoweredStatusChanged(New CSendData.BooleanEventArgs(__Powered))
        OnConnectionStatusChanged(New CSendData.BooleanEventArgs(__Connected))
    End Sub

    ''' <summary>
    ''' Forwards the application layer's bootloader status as BIDeviceStatus.
    ''' </summary>
    Private Sub myAppLayer_USBDeviceStatus(ByVal DeviceStatus As CommsLayers.CApplicationLayer.BootloaderStatusEnum) Handles _AppLayer.USBDeviceStatus
        OnBIDeviceStatus(New BIDeviceStatusEventArgs(DeviceStatus))
    End Sub

End Class
