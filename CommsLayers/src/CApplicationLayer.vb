' Sits between callers and a serial or USB data link layer, turning commands into frames, sending
' them, and matching incoming frames to the sends that wait for them. Sequence-numbered sends
' register an entry in AckCommands before sending; the receive handler parses each frame, files it
' under its sequence number, and the sender reads it after its wait ends. Raw sends instead
' collect incoming bytes in RawDataToReturn until a byte count is reached and then signal a shared
' event. Incoming commands are re-raised as events only when no dongle verifier exists or the
' verification allows them, while bus analyser mode skips parsing altogether. The link layer must
' exist and report a device before any send goes out.
Option Strict On

Imports System.Threading
Imports System.Threading.Thread
Imports System.Threading.Timer
Imports System.Threading.Monitor
Imports Singletons ' CErrorManager.WriteToFile
Imports Objects

Public Class CApplicationLayer
    Implements IApplicationLayer

    ''' <summary>
    ''' Receive address of the bootloader status query in _CheckBootloaderStatus.
    ''' </summary>
    Const BroadcastChannelAddress As Byte = &HF1&
    Const WordWidth As Byte = 1

    ''' <summary>
    ''' Timeout in milliseconds, used as the default wait of the command overload of
    ''' SendDataWaitForAck and by the dongle query.
    ''' </summary>
    Public Const ControllerTimeOutDelay As Integer = 1000

#Region "Private Fields"

    ''' <summary>
    ''' WithEvents wires the Handles methods below to the link layer, and Close setting this to
    ''' Nothing detaches them; both constructors choose the serial or USB implementation in
    ''' InstantiateDLLLayer.
    ''' </summary>
    Private WithEvents myDLLLayer As CDataLinkLayerNew

    ''' <summary>
    ''' Pending sequence-numbered sends, keyed by sequence number: an entry is added before sending,
    ''' filled by the receive handler and removed in the sender's Finally.
    ''' </summary>
    Private AckCommands As CAckCommands
    ''' <summary>
    ''' Byte count the raw receive handler must reach before it signals RawDataWaitEvent; set by the
    ''' raw overload of SendDataWaitForAck.
    ''' </summary>
    Private RawDataRequiredLength As New CThreadSafeInteger
    Private RawDataToReturn As New CThreadSafeFrame

    ''' <summary>
    ''' When True, incoming frames are raised as BusAnalyserData without parsing, ack matching or
    ''' dongle checks.
    ''' </summary>
    Private ForBusAnalyser As Boolean
    ''' <summary>
    ''' Only when True does the raw receive handler collect bytes and signal the wait, so the raw
    ''' overload of SendDataWaitForAck relies on it.
    ''' </summary>
    Private _HandleRawData As Boolean

    ''' <summary>
    ''' Stays Nothing when the instance was built with NoDongle, and then incoming commands are
    ''' never held back.
    ''' </summary>
    Private WithEvents myDongleVerifier As CDongle

    Private _GUID As String
    Private _Port As Integer
    Private _BaudRate As CDataLinkLayerCommPort.BaudRates
    Private _NoDongle As Boolean
    Private _WordWidth As Integer

    Private _Address As Long
#End Region

#Region "Events"
#Region "InterfaceEvents"
    Public Event NewDataAvailable(ByVal Command As CCommandFrame) Implements IApplicationLayer.NewDataAvailable
    Public Event BusAnalyserData(ByVal RecipientHeadAddress As Byte, ByVal TransmitterHeadAddress As Byte, ByVal PayLoad() As Byte) Implements IApplicationLayer.BusAnalyserData
#End Region

    Public Event RawDataReceived(ByVal Data As CFrame)
    Public Event RawDataSent(ByVal Data As CFrame)
    Public Event USBDeviceRemoved()
    Public Event USBDeviceAdded()
    Public Event USBDeviceStatus(ByVal DeviceStatus As BootloaderStatusEnum)
    Public Event USBDevicePresent(ByVal DevicePresent As Boolean)
    Public Event DongleVerification(ByVal Succeeded As Boolean)
#End Region

    ''' <summary>
    ''' This is shared by all instances. Two instances waiting for raw data at once would signal
    ''' each other.
    ''' </summary>
    Private Shared RawDataWaitEvent As ManualResetEvent = New ManualResetEvent(False)

    ''' <summary>
    ''' Both public constructors run this first, so the baud rate default applies even on the
    ''' USB path, and the instance gets its own AckCommands table.
    ''' </summary>
    Private Sub New()
        _BaudRate = CDataLinkLayerCommPort.BaudRates.br057600
        AckCommands = New CAckCommands
    End Sub

    ''' <summary>
    ''' USB constructor: _Port is forced to 0, so InstantiateDLLLayer takes the USB branch with this
    ''' GUID and control, and the word width is 1.
    ''' </summary>
    Public Sub New(ByVal Address As Long,
                   ByVal NoDongle As Boolean,
                   ByVal GUID As String,
                   ByVal control As System.Windows.Forms.Control,
                   Optional ByVal forBusAnalyser As Boolean = False,
                   Optional ByVal HandleRawData As Boolean = False)
        Me.New()
        Try
            _GUID = GUID
            _Address = Address
            _NoDongle = NoDongle
            _Port = 0
            _HandleRawData = HandleRawData
            _WordWidth = 1
            Me.ForBusAnalyser = forBusAnalyser
            ' Called last because it reads _Port, _Address, _BaudRate, _WordWidth and _NoDongle,
            ' which must already be set.
            Call InstantiateDLLLayer(control)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' A commPort above 0 selects the serial link; 0 or less falls through to USB using GUID and
    ''' control, the same as the other constructor.
    ''' </summary>
    Public Sub New(commPort As Integer,
                    ByVal Address As Long,
                    ByVal NoDongle As Boolean,
                    Optional ByVal BaudRate As CDataLinkLayerCommPort.BaudRates = CDataLinkLayerCommPort.BaudRates.br057600,
                   Optional ByVal pWordWidth As Integer = 1,
                   Optional ByVal forBusAnalyser As Boolean = False,
                   Optional ByVal HandleRawData As Boolean = False,
                    Optional ByVal GUID As String = "",
                    Optional ByVal control As Control = Nothing)
        Me.New()
        Try
            _Address = Address
            _GUID = GUID
            _Port = commPort
            _BaudRate = BaudRate
            _NoDongle = NoDongle
            _WordWidth = pWordWidth
            _HandleRawData = HandleRawData
            Me.ForBusAnalyser = forBusAnalyser
            Call InstantiateDLLLayer(control)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without raising any event when there is no link layer, which is the case after
    ''' Close.
    ''' </summary>
    Public Function Open() As Boolean
        Dim bOpen As Boolean = False
        If Not myDLLLayer Is Nothing Then
            bOpen = myDLLLayer.Open
        End If
        If bOpen Then
            ' Status is reported only after a successful open, because the query needs an open
            ' link. The query is sent even when nobody handles the event (RaiseEvent evaluates its
            ' argument only for a handler): a port test waits for the device's answer to it.
            Dim status As BootloaderStatusEnum = _CheckBootloaderStatus()
            RaiseEvent USBDeviceStatus(status)
        End If
        Return bOpen
    End Function

    Private Sub InstantiateDLLLayer(ByVal control As System.Windows.Forms.Control)
        If _Port > 0 Then
            ' Data bits, parity and stop bits are fixed here at eight, none and one; only port,
            ' address, baud rate and word width come from the constructor.
            myDLLLayer = CDataLinkLayerCommPort.GetInstance(_Port, Me._Address, _BaudRate, 4096, _WordWidth, CDataLinkLayerCommPort.DataBits.Eight, CDataLinkLayerCommPort.DataParity.None, CDataLinkLayerCommPort.DataStopBits.One)
        Else
            myDLLLayer = CDataLinkLayerUSB.GetInstance(_Address, _GUID, control)
        End If
        Me.ForBusAnalyser = ForBusAnalyser
        If _NoDongle = False Then
            ' Creating the verifier connects its SendDongleNumber and evDongleVerification events
            ' to the handlers at the end of this class.
            myDongleVerifier = New CDongle
        End If
    End Sub

    ''' <summary>
    ''' Result of _CheckBootloaderStatus, mapped from the send result and the reply's ack response.
    ''' </summary>
    Enum BootloaderStatusEnum
        No_Reply
        Locked_In_Bootloader_Mode
        In_Normal_Mode
        No_Device
    End Enum
    ''' <summary>
    ''' Result of the send methods: Device_Removed is returned before sending when IsDevicePresent
    ''' is False.
    ''' </summary>
    Enum AppLayerMessages
        Success = 0
        No_Reply_Received = 1
        Device_Removed = 2
    End Enum


    ''' <summary>
    ''' Sends the bootloader status query to the broadcast address with a 100 ms wait and up to
    ''' three sends, then maps the outcome: Device_Removed gives No_Device, a CComBootloaderAck of
    ''' Failed gives Locked_In_Bootloader_Mode, Requested_Information_Succeeded gives
    ''' In_Normal_Mode, and every other reply, a missing reply or a timeout gives No_Reply.
    ''' </summary>
    Public Function _CheckBootloaderStatus() As CApplicationLayer.BootloaderStatusEnum
        Dim ApplicationLayerCommand As New Commands.CComBootloaderQueryBootloaderStatus
        Dim returnStatus As CApplicationLayer.AppLayerMessages
        Dim myReplyCommand As CCommandFrame = Nothing
        Dim numberOfResends As Int16 = 3
        ' With no reply at all this takes about three waits of 100 ms, so roughly 300 ms, before
        ' returning; numberOfResends comes back holding the sends left and is not used further.
        returnStatus = SendDataWaitForAck(ApplicationLayerCommand, myReplyCommand, BroadcastChannelAddress, 100, numberOfResends, &HB0L)
        If returnStatus = AppLayerMessages.Success Then
            If myReplyCommand IsNot Nothing Then
                If TypeOf myReplyCommand Is Commands.CComBootloaderAck Then
                    Select Case (CType(myReplyCommand, Commands.CComBootloaderAck)).AckResponse
                        Case Commands.CComBootloaderAck.AckResponses.Failed
                            Return CApplicationLayer.BootloaderStatusEnum.Locked_In_Bootloader_Mode
                        Case Commands.CComBootloaderAck.AckResponses.Requested_Information_Succeeded
                            Return CApplicationLayer.BootloaderStatusEnum.In_Normal_Mode
                        Case Else
                            Return CApplicationLayer.BootloaderStatusEnum.No_Reply
                    End Select
                Else
                    Return CApplicationLayer.BootloaderStatusEnum.No_Reply
                End If
            Else
                Return CApplicationLayer.BootloaderStatusEnum.No_Reply
            End If
        ElseIf returnStatus = AppLayerMessages.Device_Removed Then
            Return CApplicationLayer.BootloaderStatusEnum.No_Device
        ElseIf returnStatus = AppLayerMessages.No_Reply_Received Then
            ' if passed device is not in bootloader mode, then return no reply
            Return CApplicationLayer.BootloaderStatusEnum.No_Reply
        End If
    End Function

    Public Function IsInBootloaderMode() As CApplicationLayer.BootloaderStatusEnum
        Return _CheckBootloaderStatus()
    End Function

    ''' <summary>
    ''' After this IsDevicePresent is False, so every send method returns Device_Removed or False
    ''' until a new instance is made.
    ''' </summary>
    Sub Close()
        If Not myDLLLayer Is Nothing Then
            myDLLLayer.Close()
        End If
        myDLLLayer = Nothing
    End Sub

    ''' <summary>
    ''' With no link layer the getter ends without a Return, so it yields False.
    ''' </summary>
    Public ReadOnly Property UsesUSB() As Boolean
        Get
            If Not myDLLLayer Is Nothing Then
                Return myDLLLayer.UsesUSB
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every send method checks this first; like UsesUSB it yields False when there is no link
    ''' layer.
    ''' </summary>
    Public ReadOnly Property IsDevicePresent() As Boolean
        Get
            If Not myDLLLayer Is Nothing Then
                Return myDLLLayer.IsDevicePresent
            End If
        End Get
    End Property


    Private Sub myDLLLayer_RawDataSent(ByVal Output() As System.Byte) Handles myDLLLayer.RawDataSent
        RaiseEvent RawDataSent(New CFrame(Output))
    End Sub

    ''' <summary>
    ''' Bytes add to the buffer cleared by the raw SendDataWaitForAck; for a minimum of 4 and chunks
    ''' of 3 then 2, the first chunk leaves 3 bytes and no signal, and the second makes 5 and sets
    ''' the event. The RawDataReceived event is also raised only in this mode.
    ''' </summary>
    Private Sub myDLLLayer_RawDataReceived(ByVal Input() As System.Byte) Handles myDLLLayer.RawDataReceived
        If _HandleRawData Then
            RawDataToReturn.AddRange(Input, CThreadSafeMember.ChangeSourceEnum.Neither)
            If RawDataToReturn.GetValue.Count >= RawDataRequiredLength.GetValue Then
                RawDataWaitEvent.Set()
            End If
            RaiseEvent RawDataReceived(New CFrame(Input))
        End If
    End Sub


    ''' <summary>
    ''' Raw request and reply without sequence numbers: clears the buffer, sets the byte threshold,
    ''' resets the shared event, sends, then waits up to TimeOut ms for the receive handler to
    ''' signal.
    ''' </summary>
    Public Function SendDataWaitForAck(ByVal Data As CFrame, ByRef ReplyData As CFrame, Optional ByVal TimeOut As Integer = 1000, Optional ByVal MinimumBytesInReply As Integer = 1) As AppLayerMessages
        If Not IsDevicePresent Then
            Return AppLayerMessages.Device_Removed
        End If

        With RawDataToReturn
            .SetValue(New CFrame, CThreadSafeMember.ChangeSourceEnum.Neither)
        End With

        RawDataRequiredLength.SetValue(MinimumBytesInReply, CThreadSafeMember.ChangeSourceEnum.Neither)

        ' Reset must come before SendData; after it, a quick reply's signal could be cleared and
        ' the wait would time out.
        RawDataWaitEvent.Reset()

        myDLLLayer.SendData(Data)

        Try
            If Not RawDataWaitEvent.WaitOne(TimeOut, False) Then
                Return AppLayerMessages.No_Reply_Received
            End If
            ' The reply is the whole collected buffer, which can hold more bytes than
            ' MinimumBytesInReply when the last chunk overshoots.
            ReplyData = RawDataToReturn.GetValue
            Return AppLayerMessages.Success
        Catch ex As Exception

            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' sends a data frame and waits for a reply
    ''' </summary>
    ''' <param name="Data">command frame to be sent</param>
    ''' <param name="ReplyCommand">when success returned, contains returned frame data</param>
    ''' <param name="mySequenceNumber">seq number to use when sending data and waiting for reply</param>
    Public Function SendDataWaitForAck(ByVal Data As CFrame,
                            ByRef ReplyCommand As CCommandFrame,
                            ByVal RXAddress As Long,
                            Optional ByVal TimeOut As Integer = 1000,
                            Optional ByVal mySequenceNumber As Byte = 0,
                            Optional ByVal TXAddress As Long = &HFFL) As AppLayerMessages
        ' A sequence number of 0 takes the link layer's next number; the command overload passes
        ' its own number so that all its retries share one table entry.
        Dim myReturnValue As AppLayerMessages

        If Not IsDevicePresent Then
            Return AppLayerMessages.Device_Removed
        End If

        'used to assign a sequence number for commands when searching for multiple serial nos using _FindInstrument
        If mySequenceNumber = 0 Then
            mySequenceNumber = myDLLLayer.GetNextSequenceNumber
        End If

        Try
            ' Registered before sending so the receive handler, which checks ContainsKey, finds
            ' the entry even for a very fast reply instead of logging it as unknown.
            AckCommands.Item(mySequenceNumber) = New CAckCommandType(Data)

            myDLLLayer.SendData(Data, RXAddress, TXAddress, mySequenceNumber)

            ' On timeout Exit Try still runs the Finally below, so the entry is removed on every
            ' path.
            If Not AckCommands.Item(mySequenceNumber).AutoResetEvent.WaitOne(TimeOut, False) Then
                myReturnValue = AppLayerMessages.No_Reply_Received
                Exit Try
            End If
            Dim ReceivedReply As CCommandFrame = AckCommands.Item(mySequenceNumber).ReplyCommand
            If ReceivedReply IsNot Nothing Then
                myReturnValue = AppLayerMessages.Success
                ReplyCommand = ReceivedReply
            Else
                myReturnValue = AppLayerMessages.No_Reply_Received
                ' if no reply, then need to reset the sequence number gien to this command to
                ' 0, otherwise the dll will think it has acked
                myDLLLayer.ResetSequenceNumber()
            End If
        Catch ex As Exception
            CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\DebuggingOutput.txt")
            ' A send that failed got no reply.
            myReturnValue = AppLayerMessages.No_Reply_Received
        Finally
            ' Removing the entry frees the sequence number; a reply arriving later finds no key
            ' and is only logged by the receive handler.
            AckCommands.Remove(mySequenceNumber, myReturnValue.ToString())
        End Try

        Return myReturnValue
    End Function

    ''' <summary>
    ''' Packages the command once and sends it with one sequence number until a send succeeds or the
    ''' count runs out; with NumberOfResends 3 and no replies it sends three times (counts 2, 1, 0)
    ''' and hands back 0, while success on the first try hands back 2.
    ''' </summary>
    Public Function SendDataWaitForAck(ByVal CommandToSend As CCommandFrame,
                           ByRef ReplyCommand As CCommandFrame,
                           ByVal RXAddress As Long,
                           Optional ByVal TimeOut As Integer = ControllerTimeOutDelay,
                           Optional ByRef NumberOfResends As Int16 = 3,
                           Optional ByVal TXAddress As Long = &HFFL) As AppLayerMessages
        Try
            If Not IsDevicePresent Then
                Return AppLayerMessages.Device_Removed
            End If

            Dim PassedData As New CFrame

            ' Packaged once outside the loop, so each retry sends the same bytes.
            PassedData = CommandToSend.PackageFrame

            Dim numberOfSends As Integer = NumberOfResends
            Dim myResult As AppLayerMessages
            If myDLLLayer IsNot Nothing Then
                ' Taken once so a late reply to an earlier try still matches the entry of the
                ' current try.
                Dim commandSequenceNumber As Byte = myDLLLayer.GetNextSequenceNumber
                Do
                    myResult = Me.SendDataWaitForAck(PassedData, ReplyCommand, RXAddress, TimeOut, commandSequenceNumber, TXAddress)
                    numberOfSends -= 1
                Loop Until myResult = AppLayerMessages.Success Or numberOfSends <= 0
                ' numberOfSends contains #sends left which will be -1 if no sends left
                NumberOfResends = CShort(numberOfSends)
                Return myResult
            End If
        Catch ex As Exception
            CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\DebuggingOutput.txt")
            ' A send that failed got no reply.
            Return AppLayerMessages.No_Reply_Received
        End Try
    End Function

    ''' <summary>
    ''' Sends bytes with no wait and returns False when no device is present, otherwise what the
    ''' link layer's SendData returns.
    ''' </summary>
    Public Function SendData(ByVal RawData As CFrame) As Boolean
        If Not IsDevicePresent Then
            Return False
        End If
        Return myDLLLayer.SendData(RawData)
    End Function

    ''' <summary>
    ''' Sends with sequence number 0 and no wait; Success means the frame was handed to the link
    ''' layer, not that the device answered.
    ''' </summary>
    Public Function SendData(ByVal command As CCommandFrame,
                             ByVal RXAddress As Long,
                             ByVal TXAddress As Long) As AppLayerMessages
        Dim tempCFrame As New CFrame
        Try
            If Not IsDevicePresent Then
                Return AppLayerMessages.Device_Removed
            End If
            tempCFrame = command.PackageFrame
            myDLLLayer.SendData(tempCFrame, RXAddress, TXAddress, 0)
            Return AppLayerMessages.Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Like the overload above but without a TX address, still with sequence number 0.
    ''' </summary>
    Public Function SendData(ByVal command As CCommandFrame, ByVal RXAddress As Long) As AppLayerMessages
        Dim tempCFrame As New CFrame
        Try
            If command IsNot Nothing Then
                If Not IsDevicePresent Then
                    Return AppLayerMessages.Device_Removed
                End If
                tempCFrame = command.PackageFrame
                myDLLLayer.SendData(tempCFrame, RXAddress, 0)
                Return AppLayerMessages.Success
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the frame from a command byte and payload with the shared PackageFrame, then sends
    ''' with sequence number 0 and no wait.
    ''' </summary>
    Public Function SendData(ByVal commandByte As CCommandFrame.CommandBytes,
                             ByVal myData As PayLoadContainer,
                             ByVal RXAddress As Long,
                             ByVal TXAddress As Long
                             ) As AppLayerMessages
        Dim tempCFrame As New CFrame
        If Not IsDevicePresent Then
            Return AppLayerMessages.Device_Removed
        End If
        Try
            tempCFrame = CCommandFrame.PackageFrame(commandByte, myData)
            myDLLLayer.SendData(tempCFrame, RXAddress, TXAddress, 0)
            Return AppLayerMessages.Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Same as the overload above without a TX address.
    ''' </summary>
    Public Function SendData(ByVal commandByte As CCommandFrame.CommandBytes,
                             ByVal myData As PayLoadContainer,
                             ByVal RXAddress As Long) As AppLayerMessages
        '<.> pass all commands as commands, dll class converts it to a frame. 
        '<.> only dll class knows what are longs and what are shorts. 
        '<.> Application class does not know. 

        Dim tempCFrame As New CFrame
        If Not IsDevicePresent Then
            Return AppLayerMessages.Device_Removed
        End If
        Try
            tempCFrame = CCommandFrame.PackageFrame(commandByte, myData)
            myDLLLayer.SendData(tempCFrame, RXAddress, 0)
            Return AppLayerMessages.Success
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Parses each frame into a command, passes connect commands to the dongle verifier, files
    ''' replies with a nonzero sequence number under their AckCommands entry, and raises
    ''' NewDataAvailable if allowed. Ack matching comes before the dongle gate, so a waiting sender
    ''' still gets its reply when the event is held back.
    ''' </summary>
    Private Sub myDLLLayer_NewDataAvailable(ByVal NewFrame As CFrame) Handles myDLLLayer.NewDLLDataAvailable
        Dim Command As CCommandFrame
        Try
            If Not ForBusAnalyser Then
                Command = Commands.CFactory.CreateCommands(NewFrame)
                If myDongleVerifier IsNot Nothing Then
                    If Command.CommandByte = Objects.CCommandFrame.CommandBytes.cbConnectToController Then
                        myDongleVerifier.CompareConnectCommands(CType(Command, Commands.CComConnectToController))
                    End If
                End If
                If Command.SequenceNumber <> 0 Then
                    ' this is an acknowledge signal
                    If AckCommands.ContainsKey(Command.SequenceNumber) Then
                        If AckCommands.Item(Command.SequenceNumber) IsNot Nothing Then
                            ' The waiting SendDataWaitForAck reads this ReplyCommand after its
                            ' wait on the entry's event ends.
                            AckCommands.Item(Command.SequenceNumber).ReplyCommand = Command
                        Else
                            Singletons.CErrorManager.WriteToFile("AckCommands.Command(Command.SequenceNumber) is nothing. Command=" & Command.FrameBytes.PrintHexBytes(" ") & " Seq No=" & Hex(Command.SequenceNumber).PadLeft(2, CChar("0")), "c:\seqno.txt")
                        End If
                    Else
                        ' Unmatched frames whose hex text starts with this prefix are not logged.
                        If Not Command.FrameBytes.PrintHexBytes(" ").StartsWith("5A B0 FE 03") Then
                            Singletons.CErrorManager.WriteToFile("AckCommands does not contain the key. Command=" & Command.FrameBytes.PrintHexBytes(" ") & " Seq No=" & Hex(Command.SequenceNumber).PadLeft(2, CChar("0")), "c:\seqno.txt")
                        End If
                    End If
                Else
                    ' Commands with sequence number 0 have no pending entry and are handed to the
                    ' table through this call instead.
                    AckCommands.FakeAckedCommandForNonAckedCommands(Command)
                End If

                ' check command is allowed eg we have a valid dongle
                If myDongleVerifier Is Nothing OrElse
                          Command.CommandByte = CCommandFrame.CommandBytes.cbDongleInfo OrElse
                          myDongleVerifier.DongleVerification Then
                    ' Raised when there is no verifier, when the command is dongle info, or when
                    ' verification has passed; otherwise the command is dropped here.
                    RaiseEvent NewDataAvailable(Command)
                End If
            Else
                ' Passes frame bytes 1 and 2 as the recipient and transmitter addresses and the
                ' rest from index 2 as the payload, with no parsing.
                RaiseEvent BusAnalyserData(NewFrame.GetByte(1), NewFrame.GetByte(2), NewFrame.GetByteArray(2, -1))
            End If
        Catch ex As Exception

            ' Command is still Nothing when CreateCommands threw, so only the raw frame bytes can
            ' be logged.
            If Not Command Is Nothing Then
                Singletons.CErrorManager.WriteToFile("Command.SequenceNumber=" & Hex(Command.SequenceNumber).PadLeft(2, CChar("0")) & vbNewLine & ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
                Singletons.CErrorManager.WriteToFile("Command.SequenceNumber=" & Hex(Command.SequenceNumber).PadLeft(2, CChar("0")) & vbNewLine & ex.Message & " » " & ex.StackTrace, "C:\seqno.txt")
            Else
                Singletons.CErrorManager.WriteToFile("NewFrame.PrintBytes=" & NewFrame.PrintHexBytes(" ") & vbNewLine & ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")

            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Sends the number as a CComDongleInfo to address &amp;HFE with the default three sends and
    ''' passes the reply's DongleNumber to the verifier; any result other than Success calls
    ''' DongleFailed, and nothing is sent when no device is present.
    ''' </summary>
    Private Sub myDongleVerifier_SendDongleNumber(ByVal NumberToSend As Long) Handles myDongleVerifier.SendDongleNumber
        Dim returnCommand As CCommandFrame
        If myDLLLayer IsNot Nothing AndAlso myDLLLayer.IsDevicePresent Then
            ' send the command and wait for the player response. try this 
            '<.> Evil number 2, we are assuming a response/no response based on it returning null
            Select Case Me.SendDataWaitForAck(New Commands.CComDongleInfo(NumberToSend), returnCommand, &HFEL, CApplicationLayer.ControllerTimeOutDelay)
                Case AppLayerMessages.Success
                    ' A Success with no reply command calls neither CheckReturnedValue nor
                    ' DongleFailed.
                    If returnCommand IsNot Nothing Then
                        myDongleVerifier.CheckReturnedValue(CType(returnCommand, Commands.CComDongleInfo).DongleNumber)
                    End If
                Case Else
                    myDongleVerifier.DongleFailed()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The status query runs inside this handler, so it blocks here for up to about 300 ms when the
    ''' new device does not answer.
    ''' </summary>
    Private Sub myDLLLayer_USBDeviceAdded() Handles myDLLLayer.USBDeviceAdded
        RaiseEvent USBDeviceAdded()
        RaiseEvent USBDeviceStatus(_CheckBootloaderStatus)
    End Sub

    Private Sub myDLLLayer_USBDeviceRemoved() Handles myDLLLayer.USBDeviceRemoved
        RaiseEvent USBDeviceRemoved()
    End Sub

    Private Sub myDongleVerifier_evDongleVerification(ByVal Succeeded As Boolean) Handles myDongleVerifier.evDongleVerification
        RaiseEvent DongleVerification(Succeeded)
    End Sub

    Private Sub myDLLLayer_USBDevicePresent(ByVal DevicePresent As Boolean) Handles myDLLLayer.USBDevicePresent
        RaiseEvent USBDevicePresent(DevicePresent)
    End Sub
End Class
