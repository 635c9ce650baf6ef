' Moves a reader's or controller's configuration between an object model and a byte frame, in two
' layouts: V3 and V2. Each class has three constructors. The CFrame constructor parses received
' bytes at fixed offsets. The CReader constructor builds the same record from a reader's settings.
' The CController constructor runs the CReader path and then appends the second-door and
' controller bytes. Every constructor stores each value in a field and also passes it to
' PushPayload. The order of the PushPayload calls follows the offset order in CommandInformation,
' so a payload built from objects lines up with a parsed frame.
Imports Objects.Bytes
Imports Singletons

Namespace Commands

    ''' <summary>
    ''' V3 layout: V2 plus a third reader flag byte (door sense), and V3 also has ValidateData.
    ''' Serializable means the protected fields declared here are part of the serialized state.
    ''' </summary>
    <System.Serializable()> _
    Public Class CComSynchroniseReaderV3
        Inherits CComSynchroniseReaderParent

        ''' <summary>
        ''' These are byte offsets into the frame passed to GetByte. The reader block ends at 12;
        ''' the controller-only block runs from 13 to 21. Offsets 0 and 1 are not used in this
        ''' class.
        ''' </summary>
        Protected Enum CommandInformation
            ciHeadNumber = 2
            ciRelay1Time = 3
            ciDoor1HoldOffTime = 4
            ciDoor1OpenAllowedTime = 5
            ciDoor1OpenPreWarnTime = 6
            ciDoor1OpenAlarmTime = 7
            ciDoor1ForcedAlarmTime = 8
            ciReaderFlagByte1 = 9
            ciReaderFlagByte2 = 10
            ciReaderFlagByte3 = 11
            ciLowVoltageAlarmLevel = 12
            ciRelay2Time = 13
            ciDoor2HoldOffTime = 14
            ciDoor2OpenAllowedTime = 15
            ciDoor2OpenPreWarnTime = 16
            ciDoor2OpenAlarmTime = 17
            ciDoor2ForcedAlarmTime = 18
            ciControllerFlagByte1 = 19
            ciControllerFlagByte2 = 20
            ciDisplayBrightness = 21
        End Enum

        ''' <summary>
        ''' These fields are declared here. _Relay1Time, the other door times and the first two flag
        ''' bytes are inherited and assigned directly.
        ''' </summary>
        Protected _Door1HoldOffTime As Byte
        Protected _Door2HoldOffTime As Byte
        Protected _DisplayBrightness As Byte
        Protected _LowVoltageAlarmLevel As Byte
        ''' <summary>
        ''' Bit 0 carries EnableDoorSense. ValidateData rejects any other set bit.
        ''' </summary>
        Protected _ReaderFlagByte3 As Byte

        ''' <summary>
        ''' Parses a received frame. The base constructor runs first and is given the same frame.
        ''' Each byte is read by its enum offset and pushed in that order, so the rebuilt payload
        ''' matches the CReader and CController layouts.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes)

            ' ciHeadNumber (offset 2) is never read in this constructor. Relay 1 time at offset 3
            ' is the first byte pushed here.
            _Relay1Time = FrameBytes.GetByte(CommandInformation.ciRelay1Time)
            PushPayload(_Relay1Time)

            '//Load Door Related settings into record
            _Door1HoldOffTime = FrameBytes.GetByte(CommandInformation.ciDoor1HoldOffTime)
            PushPayload(_Door1HoldOffTime)

            _Door1OpenAllowedTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenAllowedTime)
            PushPayload(_Door1OpenAllowedTime)

            _Door1OpenPreWarnTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenPreWarnTime)
            PushPayload(_Door1OpenPreWarnTime)

            _Door1OpenAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenAlarmTime)
            PushPayload(_Door1OpenAlarmTime)

            _Door1ForcedAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor1ForcedAlarmTime)
            PushPayload(_Door1ForcedAlarmTime)

            _ReaderFlagByte1 = FrameBytes.GetByte(CommandInformation.ciReaderFlagByte1)
            PushPayload(_ReaderFlagByte1)

            _ReaderFlagByte2 = FrameBytes.GetByte(CommandInformation.ciReaderFlagByte2)
            PushPayload(_ReaderFlagByte2)

            ' Only V3 frames have this byte at offset 11. In V2 that offset holds the low-voltage
            ' level, so reading a frame with the wrong class shifts every later field by one.
            _ReaderFlagByte3 = FrameBytes.GetByte(CommandInformation.ciReaderFlagByte3)
            PushPayload(_ReaderFlagByte3)

            ' Stored without range checks. Only ValidateData tests the 90 to 115 window.
            _LowVoltageAlarmLevel = FrameBytes.GetByte(CommandInformation.ciLowVoltageAlarmLevel)
            PushPayload(_LowVoltageAlarmLevel)

            '//Load Controller Specific settings into record
            If isController Then
                ' This block runs only when the inherited isController flag is set. For a
                ' reader-only frame these fields keep their default of 0, and offsets 13 to 21 are
                ' never read.
                _Relay2Time = FrameBytes.GetByte(CommandInformation.ciRelay2Time)
                PushPayload(_Relay2Time)

                _Door2HoldOffTime = FrameBytes.GetByte(CommandInformation.ciDoor2HoldOffTime)
                PushPayload(_Door2HoldOffTime)

                _Door2OpenAllowedTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenAllowedTime)
                PushPayload(_Door2OpenAllowedTime)

                _Door2OpenPreWarnTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenPreWarnTime)
                PushPayload(_Door2OpenPreWarnTime)

                _Door2OpenAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenAlarmTime)
                PushPayload(_Door2OpenAlarmTime)

                _Door2ForcedAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor2ForcedAlarmTime)
                PushPayload(_Door2ForcedAlarmTime)

                _ControllerFlagByte1 = FrameBytes.GetByte(CommandInformation.ciControllerFlagByte1)
                PushPayload(_ControllerFlagByte1)

                _ControllerFlagByte2 = FrameBytes.GetByte(CommandInformation.ciControllerFlagByte2)
                PushPayload(_ControllerFlagByte2)

                _DisplayBrightness = FrameBytes.GetByte(CommandInformation.ciDisplayBrightness)
                PushPayload(_DisplayBrightness)
            End If
        End Sub


        ''' <summary>
        ''' Builds the reader part of the payload from a CReader. HeadNumber is pushed first,
        ''' matching offset 2, and the remaining pushes follow the enum order through
        ''' LowVoltageAlarmLevel at offset 12.
        ''' </summary>
        Public Sub New(ByVal myReader As CReader)
            '//Load Common settings into record
            PushPayload(myReader.HeadNumber)
            _HeadNumber = myReader.HeadNumber

            PushPayload(myReader.Relay1Time)
            _Relay1Time = myReader.Relay1Time

            PushPayload(myReader.Door1HoldOffTime)
            _Door1HoldOffTime = myReader.Door1HoldOffTime

            PushPayload(myReader.Door1OpenAllowedTime)
            _Door1OpenAllowedTime = myReader.Door1OpenAllowedTime

            PushPayload(myReader.Door1OpenPreWarnTime)
            _Door1OpenPreWarnTime = myReader.Door1OpenPreWarnTime

            PushPayload(myReader.Door1OpenAlarmTime)
            _Door1OpenAlarmTime = myReader.Door1OpenAlarmTime

            PushPayload(myReader.Door1ForcedAlarmTime)
            _Door1ForcedAlarmTime = myReader.Door1ForcedAlarmTime

            ' Each flag byte is assembled by adding SetBits results, one per setting and bit
            ' position. Addition gives the intended byte only while no two calls touch the same
            ' bit. If a shared bit is set twice, the carry corrupts the next bit up, so any new
            ' position must be checked against the others in the same byte.
            _ReaderFlagByte1 = SetBits(0, myReader.BuzzerOnTag)
            ' FRXFirePanic is converted with CByte and written as a 2-bit field (third argument).
            ' The value is bounded by the width passed to SetBits, not by the enum itself.
            _ReaderFlagByte1 += SetBits(2, CByte(myReader.FRXFirePanic), 2)
            _ReaderFlagByte1 += SetBits(3, myReader.OnFireAlarmOpenDoor)
            _ReaderFlagByte1 += SetBits(4, myReader.SmartSwitchOnCHDLine)
            _ReaderFlagByte1 += SetBits(5, myReader.SmartSwitchOnAlarmLine)
            _ReaderFlagByte1 += SetBits(6, myReader.AdminTagClearsDoorForced)
            _ReaderFlagByte1 += SetBits(7, myReader.LockOnOpen)
            _ReaderFlagByte2 = SetBits(0, myReader.OnDoor1OpenLocalAlarm)
            _ReaderFlagByte2 += SetBits(1, myReader.OnDoor1OpenExternalAlarm)
            _ReaderFlagByte2 += SetBits(2, myReader.OnDoor1ForcedLocalAlarm)
            _ReaderFlagByte2 += SetBits(3, myReader.OnDoor1ForcedExternalAlarm)
            _ReaderFlagByte2 += SetBits(4, myReader.OnFireAlarmLocalAlarm)
            _ReaderFlagByte2 += SetBits(5, myReader.OnFireAlarmExternalAlarm)
            _ReaderFlagByte2 += SetBits(6, myReader.OnPanicLocalAlarm)
            _ReaderFlagByte2 += SetBits(7, myReader.OnPanicExternalAlarm)
            ' The third flag byte carries only door sense at position 0, which keeps it at 0 or 1
            ' as ValidateData expects.
            _ReaderFlagByte3 = SetBits(0, myReader.EnableDoorSense)
            ' The flag bytes are pushed only after all three are composed. Their place in the
            ' sequence, after Door1ForcedAlarmTime and before the voltage level, matches offsets 9
            ' to 11.
            PushPayload(_ReaderFlagByte1)
            PushPayload(_ReaderFlagByte2)
            PushPayload(_ReaderFlagByte3)

            PushPayload(myReader.LowVoltageAlarmLevel)
            _LowVoltageAlarmLevel = myReader.LowVoltageAlarmLevel
        End Sub

        ''' <summary>
        ''' Controller form: the reader bytes come first via the CReader constructor, then the
        ''' controller bytes are appended in offset order 13 to 21.
        ''' </summary>
        Public Sub New(ByVal myController As CController)
            ' The CType upcast makes overload resolution pick the CReader constructor. Passing
            ' myController unchanged would select this same overload and recurse without end.
            ' MyClass ties the call to this class's own constructor.
            MyClass.New(CType(myController, CReader))
            '//Load Controller Specific settings into record
            PushPayload(myController.Relay2Time)
            _Relay2Time = myController.Relay2Time

            PushPayload(myController.Door2HoldOffTime)
            _Door2HoldOffTime = myController.Door2HoldOffTime

            PushPayload(myController.Door2OpenAllowedTime)
            _Door2OpenAllowedTime = myController.Door2OpenAllowedTime

            PushPayload(myController.Door2OpenPreWarnTime)
            _Door2OpenPreWarnTime = myController.Door2OpenPreWarnTime

            PushPayload(myController.Door2OpenAlarmTime)
            _Door2OpenAlarmTime = myController.Door2OpenAlarmTime

            PushPayload(myController.Door2ForcedAlarmTime)
            _Door2ForcedAlarmTime = myController.Door2ForcedAlarmTime

            ' Three 2-bit fields, at positions 1, 3 and 5. Position 0 of this byte is never set
            ' here, so it is always 0 in a payload built from a controller.
            _ControllerFlagByte1 = SetBits(1, CByte(myController.ControllerDoorSenseConfig), 2)
            _ControllerFlagByte1 += SetBits(3, CByte(myController.FRXDoorSelection), 2)
            _ControllerFlagByte1 += SetBits(5, CByte(myController.FireDoorSelection), 2)
            _ControllerFlagByte2 = SetBits(0, myController.OnDoor2OpenLocalAlarm)
            _ControllerFlagByte2 += SetBits(1, myController.OnDoor2OpenExternalAlarm)
            _ControllerFlagByte2 += SetBits(2, myController.OnDoor2ForcedLocalAlarm)
            _ControllerFlagByte2 += SetBits(3, myController.OnDoor2ForcedExternalAlarm)
            ' The V3 channel-to-relay link settings occupy positions 5 and 7 as 2-bit fields. V2
            ' fills the same positions from the relay-to-channel properties.
            _ControllerFlagByte2 += SetBits(5, CByte(myController.Channel1LinksRelays), 2)
            _ControllerFlagByte2 += SetBits(7, CByte(myController.Channel2LinksRelays), 2)
            ' The two controller flag bytes fall between Door2ForcedAlarmTime and
            ' DisplayBrightness, matching offsets 19 and 20.
            PushPayload(_ControllerFlagByte1)
            PushPayload(_ControllerFlagByte2)

            PushPayload(myController.DisplayBrightness)
            _DisplayBrightness = myController.DisplayBrightness
        End Sub

        ''' <summary>
        ''' Checks two rules: the third flag byte may hold nothing but bit 0, and the low-voltage
        ''' level must lie in the inclusive range 90 to 115. Returns False on the first broken rule.
        ''' The door times, the other flag bytes and the controller fields are not checked.
        ''' </summary>
        Public Function ValidateData() As Boolean
            ' A value of 0 or 1 passes. Any value with a bit above bit 0 set, such as 2 or 3, is
            ' greater than 1 and fails.
            If _ReaderFlagByte3 > 1 Then Return False
            ' Worked values: 89 and 116 fail, while 90, 100 and 115 pass. Because the field is a
            ' Byte, values from 0 to 89 and from 116 to 255 are all rejected.
            If _LowVoltageAlarmLevel < 90 Or _LowVoltageAlarmLevel > 115 Then Return False

            Return True
        End Function

        Public ReadOnly Property Door1HoldOffTime() As Byte
            Get
                Return _Door1HoldOffTime
            End Get
        End Property

        Public ReadOnly Property LockOnOpen() As Boolean
            Get
                ' Byte And &H80 yields &H80 or 0. The If converts that to Boolean, so any nonzero
                ' result counts as True. &H80 is bit 7, the position the CReader constructor
                ' passes to SetBits for LockOnOpen.
                If _ReaderFlagByte1 And &H80 Then Return True Else Return False
            End Get
        End Property

        Public ReadOnly Property EnableDoorSense() As Boolean
            Get
                ' Reads bit 0 of the third flag byte, the position the CReader constructor gives
                ' EnableDoorSense.
                If _ReaderFlagByte3 And &H1 Then Return True Else Return False
            End Get
        End Property

        ''' <summary>
        ''' Widens the stored Byte to Integer, so callers see 0 to 255.
        ''' </summary>
        Public ReadOnly Property LowVoltageAlarmLevel() As Integer
            Get
                Return _LowVoltageAlarmLevel
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 whenever isController is False, even if the field holds a value.
        ''' </summary>
        Public ReadOnly Property Door2HoldOffTime() As Byte
            Get
                If isController Then Return _Door2HoldOffTime Else Return 0
            End Get
        End Property

        Public ReadOnly Property DisplayBrightness() As Byte
            Get
                ' Same guard as Door2HoldOffTime: a non-controller record always reports 0.
                If isController Then Return _DisplayBrightness Else Return 0
            End Get
        End Property

    End Class

    ''' <summary>
    ''' V2 layout: it has no third reader flag byte and no ValidateData. Its controller flag byte 2
    ''' is filled from the relay-to-channel link settings.
    ''' </summary>
    <System.Serializable()> _
    Public Class CComSynchroniseReaderV2
        Inherits CComSynchroniseReaderParent

        ''' <summary>
        ''' Matches the V3 offsets up to 10. Without the third flag byte, every later field sits one
        ''' byte lower, with low voltage at 11 and display brightness at 20.
        ''' </summary>
        Protected Enum CommandInformation
            ciHeadNumber = 2
            ciRelay1Time = 3
            ciDoor1HoldOffTime = 4
            ciDoor1OpenAllowedTime = 5
            ciDoor1OpenPreWarnTime = 6
            ciDoor1OpenAlarmTime = 7
            ciDoor1ForcedAlarmTime = 8
            ciReaderFlagByte1 = 9
            ciReaderFlagByte2 = 10
            ciLowVoltageAlarmLevel = 11
            ciRelay2Time = 12
            ciDoor2HoldOffTime = 13
            ciDoor2OpenAllowedTime = 14
            ciDoor2OpenPreWarnTime = 15
            ciDoor2OpenAlarmTime = 16
            ciDoor2ForcedAlarmTime = 17
            ciControllerFlagByte1 = 18
            ciControllerFlagByte2 = 19
            ciDisplayBrightness = 20
        End Enum

        Protected _Door1HoldOffTime As Byte
        Protected _Door2HoldOffTime As Byte
        Protected _DisplayBrightness As Byte
        Protected _LowVoltageAlarmLevel As Byte

        ''' <summary>
        ''' Parses a V2 frame the same way as the V3 constructor: read by enum offset, store, and
        ''' push in offset order. The controller block runs only when isController is set.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes)

            _Relay1Time = FrameBytes.GetByte(CommandInformation.ciRelay1Time)
            PushPayload(_Relay1Time)

            '//Load Door Related settings into record
            _Door1HoldOffTime = FrameBytes.GetByte(CommandInformation.ciDoor1HoldOffTime)
            PushPayload(_Door1HoldOffTime)

            _Door1OpenAllowedTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenAllowedTime)
            PushPayload(_Door1OpenAllowedTime)

            _Door1OpenPreWarnTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenPreWarnTime)
            PushPayload(_Door1OpenPreWarnTime)

            _Door1OpenAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor1OpenAlarmTime)
            PushPayload(_Door1OpenAlarmTime)

            _Door1ForcedAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor1ForcedAlarmTime)
            PushPayload(_Door1ForcedAlarmTime)

            _ReaderFlagByte1 = FrameBytes.GetByte(CommandInformation.ciReaderFlagByte1)
            PushPayload(_ReaderFlagByte1)

            _ReaderFlagByte2 = FrameBytes.GetByte(CommandInformation.ciReaderFlagByte2)
            PushPayload(_ReaderFlagByte2)

            ' Offset 11 here is the voltage level. The same frame parsed as V3 would treat it as
            ' flag byte 3 and read every later field one byte late.
            _LowVoltageAlarmLevel = FrameBytes.GetByte(CommandInformation.ciLowVoltageAlarmLevel)
            PushPayload(_LowVoltageAlarmLevel)

            '//Load Controller Specific settings into record
            If isController Then
                ' The controller-only bytes are read from offsets 12 to 20 only for controller
                ' records. Otherwise the fields stay at 0.
                _Relay2Time = FrameBytes.GetByte(CommandInformation.ciRelay2Time)
                PushPayload(_Relay2Time)

                _Door2HoldOffTime = FrameBytes.GetByte(CommandInformation.ciDoor2HoldOffTime)
                PushPayload(_Door2HoldOffTime)

                _Door2OpenAllowedTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenAllowedTime)
                PushPayload(_Door2OpenAllowedTime)

                _Door2OpenPreWarnTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenPreWarnTime)
                PushPayload(_Door2OpenPreWarnTime)

                _Door2OpenAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor2OpenAlarmTime)
                PushPayload(_Door2OpenAlarmTime)

                _Door2ForcedAlarmTime = FrameBytes.GetByte(CommandInformation.ciDoor2ForcedAlarmTime)
                PushPayload(_Door2ForcedAlarmTime)

                _ControllerFlagByte1 = FrameBytes.GetByte(CommandInformation.ciControllerFlagByte1)
                PushPayload(_ControllerFlagByte1)

                _ControllerFlagByte2 = FrameBytes.GetByte(CommandInformation.ciControllerFlagByte2)
                PushPayload(_ControllerFlagByte2)

                _DisplayBrightness = FrameBytes.GetByte(CommandInformation.ciDisplayBrightness)
                PushPayload(_DisplayBrightness)
            End If
        End Sub


        ''' <summary>
        ''' Builds the V2 reader payload: head number first, then the door-1 times, two flag bytes
        ''' and the voltage level, in offset order 2 to 11.
        ''' </summary>
        Public Sub New(ByVal myReader As CReader)
            '//Load Common settings into record
            PushPayload(myReader.HeadNumber)
            _HeadNumber = myReader.HeadNumber

            PushPayload(myReader.Relay1Time)
            _Relay1Time = myReader.Relay1Time

            PushPayload(myReader.Door1HoldOffTime)
            _Door1HoldOffTime = myReader.Door1HoldOffTime

            PushPayload(myReader.Door1OpenAllowedTime)
            _Door1OpenAllowedTime = myReader.Door1OpenAllowedTime

            PushPayload(myReader.Door1OpenPreWarnTime)
            _Door1OpenPreWarnTime = myReader.Door1OpenPreWarnTime

            PushPayload(myReader.Door1OpenAlarmTime)
            _Door1OpenAlarmTime = myReader.Door1OpenAlarmTime

            PushPayload(myReader.Door1ForcedAlarmTime)
            _Door1ForcedAlarmTime = myReader.Door1ForcedAlarmTime

            _ReaderFlagByte1 = SetBits(0, myReader.BuzzerOnTag)
            _ReaderFlagByte1 += SetBits(2, CByte(myReader.FRXFirePanic), 2)
            _ReaderFlagByte1 += SetBits(3, myReader.OnFireAlarmOpenDoor)
            _ReaderFlagByte1 += SetBits(4, myReader.SmartSwitchOnCHDLine)
            _ReaderFlagByte1 += SetBits(5, myReader.SmartSwitchOnAlarmLine)
            _ReaderFlagByte1 += SetBits(6, myReader.AdminTagClearsDoorForced)
            _ReaderFlagByte1 += SetBits(7, myReader.LockOnOpen)
            _ReaderFlagByte2 = SetBits(0, myReader.OnDoor1OpenLocalAlarm)
            _ReaderFlagByte2 += SetBits(1, myReader.OnDoor1OpenExternalAlarm)
            _ReaderFlagByte2 += SetBits(2, myReader.OnDoor1ForcedLocalAlarm)
            _ReaderFlagByte2 += SetBits(3, myReader.OnDoor1ForcedExternalAlarm)
            _ReaderFlagByte2 += SetBits(4, myReader.OnFireAlarmLocalAlarm)
            _ReaderFlagByte2 += SetBits(5, myReader.OnFireAlarmExternalAlarm)
            _ReaderFlagByte2 += SetBits(6, myReader.OnPanicLocalAlarm)
            _ReaderFlagByte2 += SetBits(7, myReader.OnPanicExternalAlarm)
            ' Only two flag bytes are pushed, so the voltage level follows at position 11, as the
            ' V2 enum expects.
            PushPayload(_ReaderFlagByte1)
            PushPayload(_ReaderFlagByte2)

            PushPayload(myReader.LowVoltageAlarmLevel)
            _LowVoltageAlarmLevel = myReader.LowVoltageAlarmLevel
        End Sub

        ''' <summary>
        ''' Same chaining as in V3. The upcast selects the CReader overload, so the common bytes
        ''' come first and the controller bytes are appended for offsets 12 to 20.
        ''' </summary>
        Public Sub New(ByVal myController As CController)
            MyClass.New(CType(myController, CReader))
            '//Load Controller Specific settings into record
            PushPayload(myController.Relay2Time)
            _Relay2Time = myController.Relay2Time

            PushPayload(myController.Door2HoldOffTime)
            _Door2HoldOffTime = myController.Door2HoldOffTime

            PushPayload(myController.Door2OpenAllowedTime)
            _Door2OpenAllowedTime = myController.Door2OpenAllowedTime

            PushPayload(myController.Door2OpenPreWarnTime)
            _Door2OpenPreWarnTime = myController.Door2OpenPreWarnTime

            PushPayload(myController.Door2OpenAlarmTime)
            _Door2OpenAlarmTime = myController.Door2OpenAlarmTime

            PushPayload(myController.Door2ForcedAlarmTime)
            _Door2ForcedAlarmTime = myController.Door2ForcedAlarmTime

            _ControllerFlagByte1 = SetBits(1, CByte(myController.ControllerDoorSenseConfig), 2)
            _ControllerFlagByte1 += SetBits(3, CByte(myController.FRXDoorSelection), 2)
            _ControllerFlagByte1 += SetBits(5, CByte(myController.FireDoorSelection), 2)
            _ControllerFlagByte2 = SetBits(0, myController.OnDoor2OpenLocalAlarm)
            _ControllerFlagByte2 += SetBits(1, myController.OnDoor2OpenExternalAlarm)
            _ControllerFlagByte2 += SetBits(2, myController.OnDoor2ForcedLocalAlarm)
            _ControllerFlagByte2 += SetBits(3, myController.OnDoor2ForcedExternalAlarm)
            ' Positions 5 and 7 take Relay1LinksChannels and Relay2LinksChannels as 2-bit fields.
            ' The V3 payload puts its channel-to-relay settings at the same positions.
            _ControllerFlagByte2 += SetBits(5, CByte(myController.Relay1LinksChannels), 2)
            _ControllerFlagByte2 += SetBits(7, CByte(myController.Relay2LinksChannels), 2)
            PushPayload(_ControllerFlagByte1)
            PushPayload(_ControllerFlagByte2)

            PushPayload(myController.DisplayBrightness)
            _DisplayBrightness = myController.DisplayBrightness
        End Sub

        Public ReadOnly Property Door1HoldOffTime() As Byte
            Get
                Return _Door1HoldOffTime
            End Get
        End Property

        Public ReadOnly Property LockOnOpen() As Boolean
            Get
                ' Same test as in V3: bit 7 (&H80) of the first flag byte, with a nonzero result
                ' converted to True.
                If _ReaderFlagByte1 And &H80 Then Return True Else Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw Byte widened to Integer. V2 has no range check on this value.
        ''' </summary>
        Public ReadOnly Property LowVoltageAlarmLevel() As Integer
            Get
                Return _LowVoltageAlarmLevel
            End Get
        End Property

        Public ReadOnly Property Door2HoldOffTime() As Byte
            Get
                ' Reports 0 for non-controller records, matching the fields that the CFrame
                ' constructor leaves unread in that case.
                If isController Then Return _Door2HoldOffTime Else Return 0
            End Get
        End Property

        Public ReadOnly Property DisplayBrightness() As Byte
            Get
                If isController Then Return _DisplayBrightness Else Return 0
            End Get
        End Property

    End Class

End Namespace
