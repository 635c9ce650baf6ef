''' <summary>Class interfaces between the GUI and the comms layer to send data from the passed in array. Creates a class that performs all sending management. Can send array data, or used (with restricted functions) to send individual commands with the SendFrame routines.</summary>
Public Class CSendData
#Region "Class level declarations"
    Private _AppLayer As CommsLayers.CApplicationLayer
    Private _alData As ArrayList
    Private _Thread As System.Threading.Thread
    ''' <summary>
    ''' Held by the device interface while it takes a new sender, so the send raises no event
    ''' before the sender's handlers are bound.
    ''' </summary>
    Friend Shared ReadOnly Starting As New Object
    Private __Continue As Boolean = True
    Private __TargetAddress As Integer
#End Region

#Region "Events and Enums"
    Private _ErrorType As String
    Private _BootloaderLocked As Boolean
    Private _ErrorMessage As String
    Private _PerformErase As Boolean

    Private _SenderAddress As Integer
    ''' <summary>
    ''' Starts True so the first pass of the send loop runs EraseDevice before frame 0. Each restart
    ''' sets it again, so the device is erased before resending from the start. This happens whether
    ''' or not _PerformErase is set.
    ''' </summary>
    Private _BootloaderRestarted As Boolean = True

    Public Delegate Sub BooleanEventHandler(ByVal sender As Object, ByVal e As BooleanEventArgs)

    Public Event BootloaderNotLocked As EventHandler
    Public Event Ack(ByVal sender As Object, ByVal e As AckEventArgs)
    ''' <summary>
    ''' Value is True only if locking, any erase, every frame and the unlock all succeeded with no
    ''' cancel.
    ''' </summary>
    Public Event SendingComplete As BooleanEventHandler
    Public Event RestartBootloader(ByVal sender As Object, ByVal e As MessageEventArgs) 'Occurs when the bootloader needs to be restarted
    Public Event ResendData(ByVal sender As Object, ByVal e As ResendDataEventArgs) 'Occurs when the current frame in the array needs to be reloaded (as the last write attempt failed to successfully complete)
    Public Event BusyErasing(ByVal sender As Object, ByVal e As BusyErasingEventArgs)
    Public Event Message(ByVal sender As Object, ByVal e As MessageEventArgs)

    Protected Overridable Sub OnBootloaderNotLocked()
        RaiseEvent BootloaderNotLocked(Me, New EventArgs)
    End Sub

    Protected Overridable Sub OnAck(ByVal e As AckEventArgs)
        RaiseEvent Ack(Me, e)
    End Sub

    Protected Overridable Sub OnSendingComplete(ByVal e As BooleanEventArgs)
        RaiseEvent SendingComplete(Me, e)
    End Sub

    Protected Overridable Sub OnRestartBootloader(ByVal e As MessageEventArgs)
        RaiseEvent RestartBootloader(Me, e)
    End Sub

    Protected Overridable Sub OnResendData(ByVal e As ResendDataEventArgs)
        RaiseEvent ResendData(Me, e)
    End Sub

    Protected Overridable Sub OnBusyErasing(ByVal e As BusyErasingEventArgs)
        RaiseEvent BusyErasing(Me, e)
    End Sub

    Protected Overridable Sub OnMessage(ByVal e As MessageEventArgs)
        RaiseEvent Message(Me, e)
    End Sub

    Public Class AckEventArgs
        Inherits EventArgs
        Private _Ack As CommsLayers.CApplicationLayer.AppLayerMessages
        Private _ReturnCommand As Objects.CCommandFrame 'Request Frame
        Private _SentFrame As Objects.CFrame

        Public Sub New(ByVal Ack As CommsLayers.CApplicationLayer.AppLayerMessages, ByVal ReturnCommand As Objects.CCommandFrame, ByVal SentFrame As Objects.CFrame)
            _Ack = Ack
            _ReturnCommand = ReturnCommand
            _SentFrame = SentFrame
        End Sub

        Public ReadOnly Property Ack() As CommsLayers.CApplicationLayer.AppLayerMessages
            Get
                Return _Ack
            End Get
        End Property
        Public ReadOnly Property ReturnCommand() As Objects.CCommandFrame
            Get
                Return _ReturnCommand
            End Get
        End Property
        Public ReadOnly Property SentFrame() As Objects.CFrame
            Get
                Return _SentFrame
            End Get
        End Property
    End Class
    
    Public Class BooleanEventArgs
        Inherits EventArgs
        Private _Value As Boolean

        Public Sub New(ByVal Value As Boolean)
            _Value = Value
        End Sub

        Public ReadOnly Property Value() As Boolean
            Get
                Return _Value
            End Get
        End Property
    End Class

    Public Class MessageEventArgs
        Inherits EventArgs
        Private _Message As String

        Public Sub New(ByVal Message As String)
            _Message = Message
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ProgressBarValue is the index just before the frame sent next, so it can be -1.
    ''' </summary>
    Public Class ResendDataEventArgs
        Inherits EventArgs
        Private _FailureReason As String
        Private _ProgressBarValue As Integer

        Public Sub New(ByVal FailureReason As String, ByVal ProgressBarValue As Integer)
            _FailureReason = FailureReason
            _ProgressBarValue = ProgressBarValue
        End Sub

        Public ReadOnly Property FailureReason() As String
            Get
                Return _FailureReason
            End Get
        End Property

        Public ReadOnly Property ProgressBarValue() As Integer
            Get
                Return _ProgressBarValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' IterationNumber runs from 1 up to MaxAttempts while erase completion is polled.
    ''' </summary>
    Public Class BusyErasingEventArgs
        Inherits EventArgs
        Private _IterationNumber As Integer
        Private _MaxAttempts As Integer

        Public Sub New(ByVal IterationNumber As Integer, ByVal MaxAttempts As Integer)
            _IterationNumber = IterationNumber
            _MaxAttempts = MaxAttempts
        End Sub
        Public ReadOnly Property IterationNumber() As Integer
            Get
                Return _IterationNumber
            End Get
        End Property

        Public ReadOnly Property MaxAttempts() As Integer
            Get
                Return _MaxAttempts
            End Get
        End Property
    End Class
#End Region

#Region "Constructors"
    Private Sub New()
        'Reserve default constructor for internal use
    End Sub

    ''' <summary>
    ''' Sets up for the public SendFrame only. _alData stays unset and no thread starts, so array
    ''' sending needs the other constructor.
    ''' </summary>
    Public Sub New(ByVal pAppLayer As CommsLayers.CApplicationLayer, ByVal pTargetAddress As Integer, ByVal PerformErase As Boolean)
        'Use this constructor when ready to send data from bootloader file after Lock attempt, else use the array constructor when directly sending an array of data
        Try
            _AppLayer = pAppLayer
            __TargetAddress = pTargetAddress
            _PerformErase = PerformErase
            _SenderAddress = &HB0 'Host sending
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub New(ByVal Data As ArrayList, ByVal AppLayer As CommsLayers.CApplicationLayer, ByVal TargetAddress As Integer, ByVal PerformErase As Boolean, Optional ByVal SenderAddress As Integer = &HB0) 'B0 is PC-Software return address
        Me.New()
        Try
            _alData = New ArrayList
            ' ArrayList.Clone is a shallow copy. Later adds or removals in the caller's list do
            ' not reach the send, but the frame objects are shared.
            _alData = CType(Data.Clone, ArrayList)
            _PerformErase = PerformErase
            __TargetAddress = TargetAddress
            _AppLayer = AppLayer
            _SenderAddress = SenderAddress
            ' Sending starts on this thread before the constructor returns. Results arrive through
            ' the events, which are raised on this thread once Starting is free.
            _Thread = New Threading.Thread(New Threading.ThreadStart(AddressOf SendArrayData))
            _Thread.Name = "Send Data Thread"
            ' A background thread does not keep the process alive.
            _Thread.IsBackground = True
            _Thread.Priority = Threading.ThreadPriority.Highest
            _Thread.Start()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
#End Region

#Region "Class functions"
    Private Sub _Continue(ByVal Value As Boolean, ByVal ErrorMessage As String, ByVal FrameData As String)
        ' The flag is one-way: False from any call sticks, and a later True leaves it as it is.
        ' Only a new instance starts with it set again.
        __Continue = Value And __Continue
        ' This overload always appends "Failing frame: ", so the stored text is never empty, even
        ' when Value is True.
        SetErrorMessage = ErrorMessage & "Failing frame: " & FrameData
    End Sub

    Private Sub _Continue(ByVal Value As Boolean, ByVal ErrorMessage As String, ByVal DataLocation As Integer)
        __Continue = Value And __Continue

        ' Frame text is added only for an index inside the list. With 10 frames that is 0
        ' to 9; -1 gives the message alone.
        If DataLocation >= 0 AndAlso DataLocation < _alData.Count Then
            SetErrorMessage = ErrorMessage & "Failing frame: (" & DataLocation & ") " & CType(_alData(DataLocation), Objects.CFrame).PrintHexBytes(" ")
        Else
            SetErrorMessage = ErrorMessage
        End If
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        Get
            ' An unset message is Nothing, which VB's = treats as equal to String.Empty, so a new
            ' instance also reports "No Error".
            If _ErrorMessage = String.Empty Then
                Return "No Error"
            Else
                Return _ErrorMessage & vbNewLine
            End If
        End Get
    End Property

    Private WriteOnly Property SetErrorMessage() As String
        Set(ByVal ErrorMessage As String)
            ' Static here is per instance. Each call numbers its message, so entries read "(1) a,
            ' (2) b". An empty message resets both the number and the text.
            Static _ErrorCount As Integer = 0

            _ErrorCount += 1

            If ErrorMessage = String.Empty Then
                _ErrorCount = 0
                _ErrorMessage = ErrorMessage
            ElseIf _ErrorMessage = String.Empty Then
                _ErrorMessage = "(" & _ErrorCount & ") " & ErrorMessage
            Else
                _ErrorMessage &= ", (" & _ErrorCount & ") " & ErrorMessage
            End If
        End Set
    End Property

    Public Sub Cancel()
        ' -1 keeps frame text out of the message. The loop stops at its next flag check.
        _Continue(False, "User Cancelled Sending", -1)
    End Sub

    Private Function LockBootloader() As Boolean
        'This function will send the lock bootloader command and wait for the response. This is used when we want to send an array of information, as the bootloader must be locked first.
        Try
            ' When this instance has already locked the bootloader, it returns True without
            ' sending.
            If Not _BootloaderLocked = True Then
                Dim myReturnCommand As Objects.CCommandFrame
                Dim myResponse As Boolean = False
                Dim Response As CommsLayers.CApplicationLayer.AppLayerMessages

                Dim myLockCommand As New Objects.Commands.CComBootloaderLockUnlock(Objects.Commands.CComBootloaderLockUnlock.DeviceLockEnum.Lock)
                Response = _AppLayer.SendDataWaitForAck(myLockCommand, myReturnCommand, __TargetAddress, 1000, 3, _SenderAddress)
                ' A reply that is not an ack is taken as no ack.
                If Response = CommsLayers.CApplicationLayer.AppLayerMessages.Success AndAlso Not TypeOf myReturnCommand Is Objects.Commands.CComBootloaderAck Then Response = CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                'No response
                Select Case Response
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                        Select Case CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse
                            Case Objects.Commands.CComBootloaderAck.AckResponses.arSuccess
                                _BootloaderLocked = True 'Flag to indicate that the bootloader has been locked
                                myResponse = True
                            Case Else 'Some other error code
                                _Continue(False, CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse.ToString, -1)
                        End Select
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                        _Continue(False, "No ACK received from Device during lock attempt", -1)
                End Select
                ' Responses other than Success and No_Reply_Received return False with no message; callers
                ' then add their own.
                Return myResponse
            Else
                Return True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function UnlockBootloader() As Boolean
        'This function will send the unlock bootloader command and wait for the response. This is used when we want to send an array of information, as the bootloader must be locked first.
        'However, if we have just wrote to the device, to send it out of our current session, and back into the bootloader normal program operation, we will need to unlock it.
        Try
            ' Returns True without sending when this instance does not hold the lock.
            If _BootloaderLocked = True Then
                Dim myReturnCommand As Objects.CCommandFrame
                Dim myResponse As Boolean = False
                Dim Response As CommsLayers.CApplicationLayer.AppLayerMessages

                Dim myUnLockCommand As New Objects.Commands.CComBootloaderLockUnlock(Objects.Commands.CComBootloaderLockUnlock.DeviceLockEnum.Unlock)
                Response = _AppLayer.SendDataWaitForAck(myUnLockCommand, myReturnCommand, __TargetAddress, 1000, 3, _SenderAddress)
                ' A reply that is not an ack is taken as no ack.
                If Response = CommsLayers.CApplicationLayer.AppLayerMessages.Success AndAlso Not TypeOf myReturnCommand Is Objects.Commands.CComBootloaderAck Then Response = CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                'No response
                Select Case Response
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                        Select Case CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse
                            Case Objects.Commands.CComBootloaderAck.AckResponses.arSuccess
                                _BootloaderLocked = False 'Flag to indicate that the bootloader is unlocked
                                myResponse = True
                            Case Else 'Some other error code
                                _Continue(False, CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse.ToString, -1)
                        End Select
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                        _Continue(False, "No ACK Received from Device", -1)
                End Select
                Return myResponse
            Else
                Return True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function _RestartBootloader(ByVal FailureReason As String) As Integer
        ' Acts only while sending may go on. It sets the restart flag so the loop erases before
        ' frame 0, and asks handlers to restart the device. -1 is returned either way so the
        ' caller's increment lands on frame 0.
        If __Continue Then
            _BootloaderRestarted = True
            OnRestartBootloader(New MessageEventArgs(FailureReason))
        End If
        Return -1
    End Function

    Private Function _ResendData(ByVal i As Integer, ByVal FailureReason As String) As Integer
        'This function tells the device that the last write has failed, and that we need to re-send it
        'It is only ever called directly from the SendArrayData() function
        'The Resend event handler reacts to this event. This handler is (normally) also triggered
        If __Continue Then
            OnResendData(New ResendDataEventArgs(FailureReason, i - 1))
        End If
        Return i - 1
    End Function

    Private Function _RollBackBootloader(ByVal FailureReason As String, ByVal RollBackLocation As Integer) As Integer
        'This function tells the device that the last command sent was incorrect, and we need to roll-back to the previous correct frame
        'It is only ever called directly from the SendArrayData() function
        'The Resend event handler reacts to this event. This handler is (normally) also triggered
        If __Continue Then
            OnResendData(New ResendDataEventArgs(FailureReason, RollBackLocation))
        End If
        Return RollBackLocation
    End Function

    Private Function CheckForEraseComplete() As Boolean
        'This function should only be called if the bootloader is locked
        Try
            Dim mySendCount As Integer = 30 'approx 30 seconds *much improved erase time
            Dim myBootloaderComplete As Boolean = False
            If _BootloaderLocked Then
                Dim myReturnCommand As Objects.CCommandFrame
                Dim myCommand As New Objects.Commands.CComBootloaderEraseProgramMemoryComplete
                Dim counter As Integer = mySendCount
                Dim response As CommsLayers.CApplicationLayer.AppLayerMessages
                Do
                    ' Polls up to mySendCount times, until a reply says the erase is complete.
                    ' BusyErasing reports attempt 1 of 30 up to 30 of 30.
                    response = _AppLayer.SendDataWaitForAck(New Objects.Commands.CComBootloaderEraseProgramMemoryComplete, myReturnCommand, __TargetAddress, 1000, 1, _SenderAddress)
                    counter -= 1
                    OnBusyErasing(New BusyErasingEventArgs(mySendCount - counter, mySendCount))
                    OnMessage(New MessageEventArgs("."))
                Loop While counter <> 0 AndAlso Not (TypeOf myReturnCommand Is Objects.Commands.CComBootloaderEraseProgramMemoryComplete AndAlso CType(myReturnCommand, Objects.Commands.CComBootloaderEraseProgramMemoryComplete).EraseComplete)
                ' Returns True only for a Success whose reply is an erase-complete frame with
                ' EraseComplete set. A reply of another type, or any other final response, returns
                ' False without a message here.
                Select Case response
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                        If TypeOf (myReturnCommand) Is Objects.Commands.CComBootloaderEraseProgramMemoryComplete Then
                            myBootloaderComplete = CType(myReturnCommand, Objects.Commands.CComBootloaderEraseProgramMemoryComplete).EraseComplete
                            If myBootloaderComplete Then
                                OnMessage(New MessageEventArgs("Erase complete." & vbNewLine))
                            Else
                                OnMessage(New MessageEventArgs("Erase not completed." & vbNewLine))
                            End If
                        End If
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                        _Continue(False, "No ACK received from Device during erase attempt", -1)
                End Select
            Else
                _Continue(False, "Bootloader not locked during erase attempt", -1)
            End If
            Return myBootloaderComplete
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function EraseDevice() As Boolean
        'This function should only be called if the bootloader is locked
        Try
            Dim myBootloaderComplete As Boolean = False
            OnMessage(New MessageEventArgs("Erasing device..."))
            If _BootloaderLocked = True Then
                Dim myReturnCommand As Objects.CCommandFrame
                Dim Response As CommsLayers.CApplicationLayer.AppLayerMessages = _AppLayer.SendDataWaitForAck(New Objects.Commands.CComBootloaderEraseEntireProgramMemory, myReturnCommand, __TargetAddress, 1000, 1, _SenderAddress)
                ' A reply that is not an ack is taken as no ack.
                If Response = CommsLayers.CApplicationLayer.AppLayerMessages.Success AndAlso Not TypeOf myReturnCommand Is Objects.Commands.CComBootloaderAck Then Response = CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                Select Case Response
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                        Select Case CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse
                            Case 0, 1 'Written ok or loopback already exists
                                myBootloaderComplete = True 'Erase command was successful. 
                            Case Else 'Some other error code
                                _Continue(False, CType(myReturnCommand, Objects.Commands.CComBootloaderAck).AckResponse.ToString, -1)
                        End Select
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                        _Continue(False, "No ACK received from Device during erase attempt", -1)
                End Select
                'If the erase entire memory command was successfully sent, then call checkforerasecomplete().
                If myBootloaderComplete Then
                    ' Polling starts only once the erase command itself was accepted, and its
                    ' result becomes the erase result.
                    myBootloaderComplete = CheckForEraseComplete()
                End If
            Else
                _Continue(False, "Bootloader not locked during erase attempt", -1)
            End If
            Return myBootloaderComplete
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Sub SuccessfulAckReceived(ByVal myBootloaderAck As Objects.Commands.CComBootloaderAck, ByRef DataPointer As Integer, ByRef RollBackPoint As Integer, ByRef RollBackOccurred As Boolean)
        ' Static locals here belong to this instance and keep their values across calls for the
        ' whole send. The four counters cleared on a Success ack count consecutive failures.
        ' _AckBusy, _WriteFailureCount and _WrongMemoryLocationCount count totals.
        Static _AckBusy As Integer = 0 'Count occurances of Ack busy returns *new bootloader fixes
        Static _WriteFailureCount As Integer = 0 'Count occurances of write failure retries *fix to bootloader required (needs to return resend code, and not rollback. Device becomes unprogrammable...
        Static _WrongMemoryLocationCount As Integer = 0 'Count occurances of 0xFB wrong memory location
        Static _DiscriminatorFailureCount As Integer = 0 'Count of Ack Discriminator failures
        Static _ChecksumFailureCount As Integer = 0 'Count of Ack Checksum failures
        Static _IncorrectArgumentCount As Integer = 0 'Count of incorrect argument failures
        Static _IncorrectCommandCount As Integer = 0 'Count of badly formed command failures
        Try
            Select Case myBootloaderAck.AckResponse
                Case Objects.Commands.CComBootloaderAck.AckResponses.arIncorrectArgument
                    DataPointer = _ResendData(DataPointer, "Incorrect argument")
                    _IncorrectArgumentCount += 1
                    ' By the time the fifth failure stops the send, _ResendData has already moved
                    ' DataPointer back and raised ResendData.
                    If _IncorrectArgumentCount >= 5 Then
                        _Continue(False, "5 consecutive incorrect arguments were received.", DataPointer)
                        Exit Sub
                    End If

                Case Objects.Commands.CComBootloaderAck.AckResponses.arIncorrectCommand
                    DataPointer = _ResendData(DataPointer, "Incorrect command")
                    _IncorrectCommandCount += 1
                    If _IncorrectCommandCount >= 5 Then
                        _Continue(False, "5 consecutive incorrect commands were received.", DataPointer)
                        Exit Sub
                    End If

                Case Objects.Commands.CComBootloaderAck.AckResponses.arChecksumFailure
                    DataPointer = _ResendData(DataPointer, "Checksum Failure")
                    _ChecksumFailureCount += 1
                    If _ChecksumFailureCount >= 5 Then
                        _Continue(False, "5 consecutive checksum failures were received.", DataPointer)
                        Exit Sub
                    End If

                Case Objects.Commands.CComBootloaderAck.AckResponses.arBootloaderUnlocked
                    _AckBusy += 1
                    ' The count is never reset. The first two BusyDevice replies restart from
                    ' frame 0, and the third stops the send.
                    If Not _AckBusy = 3 Then
                        OnBootloaderNotLocked()
                        DataPointer = _RestartBootloader("Bootloader Unlocked")
                    Else
                        _Continue(False, "Bootloader in unlocked state", DataPointer)
                        Exit Sub
                    End If

                Case Objects.Commands.CComBootloaderAck.AckResponses.arDiscriminatorFailure
                    DataPointer = _ResendData(DataPointer, "Discriminator Failure")
                    _DiscriminatorFailureCount += 1
                    If _DiscriminatorFailureCount >= 5 Then
                        _Continue(False, "5 consecutive discriminator failures were received.", DataPointer)
                        Exit Sub
                    End If

                Case Objects.Commands.CComBootloaderAck.AckResponses.arIncorrectMemoryAddress
                    _WrongMemoryLocationCount += 1
                    ' Every third failure restarts from frame 0 instead of rolling back, and the
                    ' ninth stops the send and clears the count. So 1 and 2 roll back, 3 restarts,
                    ' 4 and 5 roll back, 6 restarts, 7 and 8 roll back, and 9 stops. Success does
                    ' not reset this count, so the three need not come in a row.
                    If _WrongMemoryLocationCount Mod 3 = 0 Then
                        If _WrongMemoryLocationCount >= 9 Then
                            _Continue(False, "Incorrect memory address found 9 times in total", DataPointer)
                            _WrongMemoryLocationCount = 0
                            Exit Sub
                        Else
                            DataPointer = _RestartBootloader("Incorrect memory address found 3 times consecutively")
                            Exit Sub
                        End If
                    End If
                    Dim strFailureMessage As String
                    strFailureMessage = "Incorrect memory address with " & CType(_alData(DataPointer), Objects.CFrame).PrintHexBytes(" ") & _
                        ", rolling back to previous correct frame with " & CType(_alData(RollBackPoint + 1), Objects.CFrame).PrintHexBytes(" ")
                    DataPointer = _RollBackBootloader(strFailureMessage, RollBackPoint)
                    RollBackOccurred = True
                    Exit Sub

                Case Objects.Commands.CComBootloaderAck.AckResponses.arWriteFailure
                    System.Threading.Thread.Sleep(500) 'Don't retry fast, give 500mS for eeprom write to complete (possibly possible that the erase command times out on comms layer)
                    _WriteFailureCount += 1
                    ' Same pattern as the wrong-address case: roll back, restart on every third,
                    ' stop on the ninth. The count is kept across successes.
                    If _WriteFailureCount Mod 3 = 0 Then
                        If _WriteFailureCount >= 9 Then
                            _Continue(False, "Write failed 9 times in total", DataPointer)
                            _WriteFailureCount = 0
                            Exit Sub
                        Else
                            DataPointer = _RestartBootloader("Write failed 3 times consecutively")
                            Exit Sub
                        End If
                    End If
                    Dim strFailureMessage As String
                    strFailureMessage = "Write Failure at " & CType(_alData(DataPointer), Objects.CFrame).PrintHexBytes(" ") & ", rolling back to previous correct frame with " & CType(_alData(RollBackPoint + 1), Objects.CFrame).PrintHexBytes(" ")
                    DataPointer = _RollBackBootloader(strFailureMessage, RollBackPoint)
                    RollBackOccurred = True
                    Exit Sub

                Case Objects.Commands.CComBootloaderAck.AckResponses.arSuccess 'Ack was successful
                    Select Case CType(_alData(DataPointer), Objects.CFrame).GetByte(1)
                        Case (CType(Objects.Commands.CComBootloaderSendHexFileData.SendHexFileCommand.SendNextRecord_Main, Byte)) 'Send a complete record success, so next roll-back point is current datapointer
                            ' The rollback point is kept one below this frame, so a later rollback
                            ' resumes by resending this frame. For example, success on frame 7
                            ' sets 6, and a failure at frame 9 then continues from frame 7.
                            RollBackPoint = DataPointer - 1
                        Case (CType(Objects.Commands.CComBootloaderSendHexFileData.SendHexFileCommand.SendNextRecord_AddressOnly, Byte)) 'Send a complete record success, so next roll-back point is current datapointer
                            ' With erase enabled, an address-only record does not move the
                            ' rollback point, so a later rollback resumes at an earlier record.
                            If Not _PerformErase Then  'If we've just tried to erase before starting the write, then we won't be erasing all the frames in the array again, so don't update the roll-back datapointer yet.
                                RollBackPoint = DataPointer - 1
                            End If
                        Case (CType(Objects.Commands.CComNullCommand.NullCommands.NextFlashPage, Byte)) 'Next flash page, so must erase previous page before sending the next, so next roll-back point is current datapointer
                            RollBackPoint = DataPointer - 1
                    End Select
                    ' Any Success clears these four counters. The busy, write and wrong-address
                    ' counts are kept.
                    _DiscriminatorFailureCount = 0
                    _ChecksumFailureCount = 0 'had a successful comms, so reset any failure counters
                    _IncorrectCommandCount = 0
                    _IncorrectArgumentCount = 0
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub SendArrayData()
        'This function calls the SendData function repeatedly with the data specified in array alData
        Static _IncorrectArgumentCount As Integer
        Static _IncorrectCommandCount As Integer
        Dim i As Integer
        ' While this is -1, which lasts until a record frame succeeds, a rollback resumes at frame
        ' 0. The failure messages print frame RollBackPoint + 1 because that is the frame sending
        ' resumes from.
        Dim _RestartDeviceBootloadAttempt As Integer = -1 'Used to rememeber the last erase frame before we started loading. As after erase(s), loading is complete, we no longer need any;thing before this frame if we need to roll-back.
        Dim RollBackOccurred As Boolean = False 'Used to flag when a roll-back occurs before a load of a page.

        SyncLock Starting
        End SyncLock
        Try
            ' The empty message clears the error text and numbering. The flag itself keeps any
            ' earlier False.
            _Continue(True, "", -1) 'Reset the flag to continue in case we've been through this a resend loop before, and user cancelled before (test flag)
            'First, we need to try and lock the bootloader. If that fails, then we havent got reliable comms.
            If Not LockBootloader() Then
                _Continue(False, "Bootloader could not be locked", -1)
            End If
            'Then we're ready to send the data (and perform the optional erase command).
            If _alData.Count > 0 AndAlso (__Continue) Then
                While (i < _alData.Count)
                    'Check if bootloader has been restarted, then do an erase if required, as the erase code must always be the first command frame after a reset/restart
                    If _BootloaderRestarted Then
                        'If performing erase command during a load, and we're here, then we've rebooted after a failed write, so we don't need to perform the pre-write eraser at all.
                        If Not EraseDevice() Then
                            _Continue(False, "Device could not be erased", -1)
                            OnMessage(New MessageEventArgs(vbNewLine))
                        Else
                            OnMessage(New MessageEventArgs("Writing program memory..." & vbNewLine))
                        End If
                        _BootloaderRestarted = False
                        ' Raised with an empty message once erase handling is done, whether or not
                        ' the erase succeeded.
                        OnRestartBootloader(New MessageEventArgs(""))
                    End If

                    ' A cancel takes effect here or after the current frame's reply. A frame
                    ' already being sent is finished first.
                    If Not __Continue Then Exit While
                    Dim myReturn As CommsLayers.CApplicationLayer.AppLayerMessages

                    Dim myReturnCommand As Objects.CCommandFrame = New Objects.Commands.CComNullCommand
                    ' Every record, main records too, is sent and waits for the device ack.
                    myReturn = SendFrame(_alData(i), myReturnCommand)
                    ' A reply that is not an ack is taken as no ack (it would not cast below).
                    If myReturn = CommsLayers.CApplicationLayer.AppLayerMessages.Success AndAlso Not TypeOf myReturnCommand Is Objects.Commands.CComBootloaderAck Then myReturn = CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                    If RollBackOccurred Then
                        RollBackOccurred = False
                        ' The wait comes after the first frame sent past a rollback and before its
                        ' reply is handled.
                        System.Threading.Thread.Sleep(403) 'Extended wait to allow for change of page on bootloader (allow for erase time of slowest part + change of page time on slowest part (currently PIC18F4550))
                    End If

                    If __Continue Then
                        Select Case myReturn
                            Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                                _IncorrectArgumentCount = 0 '*attempting to fix bug preventing RestartBootloader() losing datapointer when continuing after cancel in resend()
                                _IncorrectCommandCount = 0 '*add this also. Must be preventing _RestartBootloader() from acheiving it's thing!
                                SuccessfulAckReceived(myReturnCommand, i, _RestartDeviceBootloadAttempt, RollBackOccurred)
                            Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                                ' Counts missed acks, and any Success clears it. The first four
                                ' misses roll back. From the fifth on, each further miss restarts
                                ' from frame 0, because the restart does not clear the count.
                                _IncorrectCommandCount += 1
                                'If there is an issue with reliability and no Ack is returned, there is generally a duplicate returned in addition (only disable Acks is more reliable).
                                'This means that we have added a correct frame to the internal buffer and we need to clear it down.
                                Dim sFailureMsg As String = "No Ack received from device with " & CType(_alData(i), Objects.CFrame).PrintHexBytes(" ") & ", rolling back to previous correct frame with " & CType(_alData(_RestartDeviceBootloadAttempt + 1), Objects.CFrame).PrintHexBytes(" ")
                                If _IncorrectCommandCount < 5 Then
                                    i = _RollBackBootloader(sFailureMsg, _RestartDeviceBootloadAttempt)
                                    RollBackOccurred = True
                                Else
                                    i = _RestartBootloader("5 consecutive Acks were missed")
                                End If
                        End Select
                    End If
                    ' Helpers that move i return one less than the next frame to send, because
                    ' this increment always follows. _ResendData gives i - 1 so the same frame
                    ' goes again, and _RestartBootloader gives -1 so sending restarts at frame 0.
                    ' A rollback to point 6 resumes at frame 7.
                    i += 1
                End While

                'Finally, we will want to unlock the bootloader to restart it normally.
                If (__Continue) Then
                    If Not UnlockBootloader() Then
                        _Continue(False, "Bootloader could not be unlocked", -1)
                    End If
                End If
            ElseIf __Continue Then
                If Not UnlockBootloader() Then
                    _Continue(False, "Bootloader could not be unlocked", -1)
                End If
            End If
            OnSendingComplete(New BooleanEventArgs(__Continue))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Function SendFrame(ByVal myFrame As Objects.CFrame, ByRef ReturnFrame As Objects.CCommandFrame, Optional ByVal DummySend As Boolean = False) As CommsLayers.CApplicationLayer.AppLayerMessages
        Try
            Dim myResponse As CommsLayers.CApplicationLayer.AppLayerMessages
            ' With DummySend nothing is sent, myResponse keeps the enum's default value and
            ' ReturnFrame comes back as passed in. Ack is still raised.
            If Not DummySend Then myResponse = _AppLayer.SendDataWaitForAck(myFrame, ReturnFrame, __TargetAddress, 1000, 0, _SenderAddress)
            Select Case myResponse
                Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                    ' True records the error text without stopping the send. The loop's own
                    ' No_Reply_Received handling decides whether to roll back or restart.
                    _Continue(True, "No ACK received from device during send", myFrame.PrintHexBytes(" "))
                Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                    'Nothing to do, ACK received and comes back at the end of this function
            End Select
            OnAck(New AckEventArgs(myResponse, ReturnFrame, myFrame))
            Return myResponse
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function SendFrame(ByVal myCommand As Objects.CCommandFrame) As Objects.CCommandFrame
        Try

            'First, we need to try and lock the bootloader. If that fails, then we havent got reliable comms.
            _Continue(True, "", -1) 'Reset the flag to continue in case we've been through this a resend loop before, and user cancelled before (test flag)
            If Not LockBootloader() Then
                _Continue(False, "Bootloader could not be locked", -1)
            End If
            'Then we're ready to send the data.
            Dim mySendAttemps As Integer = 1
            Dim myReturn As CommsLayers.CApplicationLayer.AppLayerMessages
            Dim ReturnFrame As Objects.CCommandFrame

            ' If the flag is already False from an earlier failure or cancel on this instance,
            ' nothing is sent and Nothing is returned.
            If (__Continue) Then
                Do
                    myReturn = _AppLayer.SendDataWaitForAck(myCommand, ReturnFrame, __TargetAddress, 500, 1, _SenderAddress)
                    mySendAttemps -= 1
                Loop Until mySendAttemps = 0 Or myReturn = CommsLayers.CApplicationLayer.AppLayerMessages.Success
            End If

            If (__Continue) Then 'Carry on to send successful, nothing went wrong with the last attempted send
                Select Case myReturn
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.No_Reply_Received
                        ' The flag goes False here, but the sleep and unlock below still run
                        ' because they sit inside the block already entered.
                        _Continue(False, "No ACK received from device during send", myCommand.PrintHexBytes(True, True))
                    Case CommsLayers.CApplicationLayer.AppLayerMessages.Success
                        'Nothing to do, ACK received and comes back at the end of this function
                End Select

                'Relax and wait for things to complete before we unlock the bootloader
                System.Threading.Thread.Sleep(100)

                'Finally, we will want to unlock the bootloader to restart it normally.
                If Not UnlockBootloader() Then
                    _Continue(False, "Bootloader could not be unlocked", -1)
                End If

            End If
            Return ReturnFrame
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
