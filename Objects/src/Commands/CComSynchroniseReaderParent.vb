' Holds the state shared by reader synchronise commands: the head number, the door 1 timings and
' reader flag bytes, and the door 2 timings and controller flag bytes that apply to head zero. The
' frame constructor reads the head number at byte 2 and sets isController before any subclass
' constructor body runs, so a subclass can decide whether to parse the controller bytes.
' Subclasses fill the protected fields. The read-only properties decode them, turning single bits
' into Booleans and two-bit fields into enums with a mask and integer division. Controller-only
' properties return 0, False or Neither whenever isController is False.
Option Strict On
Namespace Commands
<Serializable()> Public MustInherit Class CComSynchroniseReaderParent
    Inherits CComGeneralSynchroniseCommand

#Region "Construction"
    ''' <summary>
    ''' The False argument goes to the base frame constructor, whose optional WriteFrameToFile flag
    ''' it matches in CComBootloaderParent.
    ''' </summary>
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes, False)
        ' Byte 2 holds the head number, the same offset as ciHeadNumber in
        ' CComSynchroniseReaderV1. It is pushed first, so it becomes payload item 0.
        _HeadNumber = FrameBytes.GetByte(2)
        PushPayload(_HeadNumber)
        ' The test must run here, before the subclass constructor body reads the controller
        ' bytes.
        If _HeadNumber = 0 Then
            isController = True
        End If
    End Sub

    ''' <summary>
    ''' Used when a command is built from configuration objects. It leaves isController False and
    ''' _HeadNumber at 0 until the subclass assigns them.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Information"
    ''' <summary>
    ''' Zero means the controller itself. The frame constructor derives isController from this
    ''' value.
    ''' </summary>
    Protected _HeadNumber As Byte
    Protected _Relay1Time As Byte
    Protected _Door1OpenAllowedTime As Byte
    Protected _Door1OpenPreWarnTime As Byte
    Protected _Door1OpenAlarmTime As Byte
    Protected _Door1ForcedAlarmTime As Byte
    ''' <summary>
    ''' Bit 0 is decoded as the buzzer, bits 1-2 as the FRX fire/panic mode and bits 3-6 as single
    ''' flags. Bit 7 is not decoded by any property here.
    ''' </summary>
    Protected _ReaderFlagByte1 As Byte
    ''' <summary>
    ''' Each bit 0-7 maps to one alarm output in this order: door 1 open local/external, door 1
    ''' forced local/external, fire local/external, panic local/external.
    ''' </summary>
    Protected _ReaderFlagByte2 As Byte
    ''' <summary>
    ''' This field and the ones down to _ControllerFlagByte2 are read only through the Controller
    ''' Only properties, which hide them unless isController is True.
    ''' </summary>
    Protected _Relay2Time As Byte
    Protected _Door2OpenAllowedTime As Byte
    Protected _Door2OpenPreWarnTime As Byte
    Protected _Door2OpenAlarmTime As Byte
    Protected _Door2ForcedAlarmTime As Byte
    ''' <summary>
    ''' Bits 0-1 hold the door sense configuration, bits 2-3 the free exit selection and bits 4-5
    ''' the fire door selection, each two bits wide.
    ''' </summary>
    Protected _ControllerFlagByte1 As Byte
    ''' <summary>
    ''' Bits 0-3 hold the door 2 alarm flags, bits 4-5 and 6-7 the relay 1 and relay 2 channel
    ''' links. Bit 4 is not decoded on its own.
    ''' </summary>
    Protected _ControllerFlagByte2 As Byte
    ''' <summary>
    ''' Set True by the frame constructor when the head number is zero. Otherwise it stays
    ''' False.
    ''' </summary>
    Protected isController As Boolean = False

#End Region
#Region "Properties"

    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseReader
        End Get
    End Property
    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            Return _HeadNumber
        End Get
    End Property
    Public ReadOnly Property Relay1Time() As Byte
        Get
            Return _Relay1Time
        End Get
    End Property
    Public ReadOnly Property Door1OpenAllowedTime() As Byte
        Get
            Return _Door1OpenAllowedTime
        End Get
    End Property
    Public ReadOnly Property Door1OpenPreWarnTime() As Byte
        Get
            Return _Door1OpenPreWarnTime
        End Get
    End Property
    Public ReadOnly Property Door1OpenAlarmTime() As Byte
        Get
            Return _Door1OpenAlarmTime
        End Get
    End Property
    Public ReadOnly Property Door1ForcedAlarmTime() As Byte
        Get
            Return _Door1ForcedAlarmTime
        End Get
    End Property
    ''' <summary>
    ''' Only bit 0 is tested, so a flag byte of 0x01 or 0xFF both give True.
    ''' </summary>
    Public ReadOnly Property BuzzerOnTag() As Boolean
        Get
            If CInt(_ReaderFlagByte1 And 1) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property FRXFirePanic() As CReader.FRXFirePanicEnum
        Get
            ' Mask 6 keeps bits 1 and 2, and dividing by 2 shifts them down. Example: a flag byte
            ' of 0x05 gives 5 And 6 = 4, and 4 \ 2 = 2, so the enum value is 2.
            Return CType((_ReaderFlagByte1 And 6) \ 2, CReader.FRXFirePanicEnum)
        End Get
    End Property
    Public ReadOnly Property OnFireAlarmOpenDoor() As Boolean
        Get
            If CInt(_ReaderFlagByte1 And 8) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property SmartSwitchOnCHDEnabled() As Boolean
        Get
            If CInt(_ReaderFlagByte1 And 16) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property SmartSwitchOnAlarmEnabled() As Boolean
        Get
            If CInt(_ReaderFlagByte1 And 32) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property AdminTagClearsDoorForced() As Boolean
        Get
            If CInt(_ReaderFlagByte1 And 64) > 0 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The getters from here to OnPanicAlarmExternalAlarm each test one bit of _ReaderFlagByte2
    ''' with masks 1 to 128 in turn.
    ''' </summary>
    Public ReadOnly Property OnDoor1OpenLocalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 1) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor1OpenExternalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 2) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor1ForcedLocalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 4) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor1ForcedExternalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 8) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnFireAlarmLocalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 16) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnFireAlarmExternalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 32) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnPanicAlarmLocalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 64) > 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property OnPanicAlarmExternalAlarm() As Boolean
        Get
            If CInt(_ReaderFlagByte2 And 128) > 0 Then Return True
            Return False
        End Get
    End Property
#Region "Controller Only"
    ''' <summary>
    ''' Controller-only getters return a neutral value (0, False or Neither) when isController is
    ''' False, whatever the field holds.
    ''' </summary>
    Public ReadOnly Property Relay2Time() As Byte
        Get
            If isController Then Return _Relay2Time
            Return 0
        End Get
    End Property
    Public ReadOnly Property Door2OpenAllowedTime() As Byte
        Get
            If isController Then Return _Door2OpenAllowedTime
            Return 0
        End Get
    End Property
    Public ReadOnly Property Door2OpenPreWarnTime() As Byte
        Get
            If isController Then Return _Door2OpenPreWarnTime
            Return 0
        End Get
    End Property
    Public ReadOnly Property Door2OpenAlarmTime() As Byte
        Get
            If isController Then Return _Door2OpenAlarmTime
            Return 0
        End Get
    End Property
    Public ReadOnly Property Door2ForcedAlarmTime() As Byte
        Get
            If isController Then Return _Door2ForcedAlarmTime
            Return 0
        End Get
    End Property
    Public ReadOnly Property DoorSenseConfiguration() As CReader.DoorSelectionEnum
        Get
            If isController Then
                ' Mask 3 keeps bits 0-1. Example for the next three getters with a flag byte of
                ' 0x2D (binary 101101): And 3 gives 1 here; And 12 gives 12, \4 gives 3 for free
                ' exit; And 48 gives 32, \16 gives 2 for the fire door.
                Return CType(_ControllerFlagByte1 And 3, CReader.DoorSelectionEnum)
            End If
            Return CReader.DoorSelectionEnum.Neither
        End Get
    End Property
    Public ReadOnly Property FreeExitDoorSelection() As CReader.DoorSelectionEnum
        Get
            If isController Then
                Return CType((_ControllerFlagByte1 And 12) \ 4, CReader.DoorSelectionEnum)
            End If
            Return CReader.DoorSelectionEnum.Neither
        End Get
    End Property
    Public ReadOnly Property FireDoorSelection() As CReader.DoorSelectionEnum
        Get
            If isController Then
                Return CType((_ControllerFlagByte1 And 48) \ 16, CReader.DoorSelectionEnum)
            End If
            Return CReader.DoorSelectionEnum.Neither
        End Get
    End Property
    Public ReadOnly Property OnDoor2OpenLocalAlarm() As Boolean
        Get
            If isController Then
                ' Only bits 0-3 of _ControllerFlagByte2 are read as door 2 alarm Booleans, through
                ' masks 1, 2, 4 and 8.
                If (_ControllerFlagByte2 And 1) > 0 Then Return True
                Return False
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor2OpenExternalAlarm() As Boolean
        Get
            If isController Then
                If (_ControllerFlagByte2 And 2) > 0 Then Return True
                Return False
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor2ForcedLocalAlarm() As Boolean
        Get
            If isController Then
                If (_ControllerFlagByte2 And 4) > 0 Then Return True
                Return False
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property OnDoor2ForcedExternalAlarm() As Boolean
        Get
            If isController Then
                If (_ControllerFlagByte2 And 8) > 0 Then Return True
                Return False
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property Relay1LinksChannels() As CReader.DoorSelectionEnum
        Get
            If isController Then
                ' Mask 48 keeps bits 4-5. Example: a flag byte of 0xB0 gives 176 And 48 = 48, \16
                ' = 3 here, and 176 And 192 = 128, \64 = 2 for Relay2LinksChannels.
                Return CType((_ControllerFlagByte2 And 48) \ 16, CReader.DoorSelectionEnum)
            End If
            Return CReader.DoorSelectionEnum.Neither
        End Get
    End Property
    Public ReadOnly Property Relay2LinksChannels() As CReader.DoorSelectionEnum
        Get
            If isController Then
                Return CType((_ControllerFlagByte2 And 192) \ 64, CReader.DoorSelectionEnum)
            End If
            Return CReader.DoorSelectionEnum.Neither
        End Get
    End Property

    ''' <summary>
    ''' Lists bit positions within the four flag bytes. The values restart at 0 for each byte and
    ''' match the bit-index arguments that CComSynchroniseReaderV1 passes to Bytes.SetBits. The
    ''' getters above use literal masks instead of this enum.
    ''' </summary>
    Protected Enum ParametersFlagByteInfoEnum
        ciBuzzer = 0
        ciFRXFirePanic = 2
        ciOnFireAlertOpenDoor = 3
        ciSmartSwitchOnCHDEnabled = 4
        ciSmartSwitchOnAlarmEnabled = 5
        ciAdminTagClearsDoorForced = 6
        ''' <summary>
        ''' Unlike the other members, ciLockOnOpen matches no SetBits call in
        ''' CComSynchroniseReaderV1 and no getter here.
        ''' </summary>
        ciLockOnOpen = 7

        ciDoor1OpenLocalAlarm = 0
        ciDoor1OpenExternalAlarm = 1
        ciDoor1ForcedLocalAlarm = 2
        ciDoor1ForcedExternalAlarm = 3
        ciFireAlarmLocalAlarm = 4
        ciFireAlarmExternalAlarm = 5
        ciPanicAlarmLocalAlarm = 6
        ciPanicAlarmExternalAlarm = 7

        ''' <summary>
        ''' ciEnableDoorSense has no matching SetBits call or getter. Controller flag byte 1 is
        ''' built from positions 1, 3 and 5 only.
        ''' </summary>
        ciEnableDoorSense = 0
        ciDoorSenseConfiguration = 1
        ciFreeExitDoorSelection = 3
        ciFireDoorSelection = 5

        ciDoor2OpenLocalAlarm = 0
        ciDoor2OpenExternalAlarm = 1
        ciDoor2ForcedLocalAlarm = 2
        ciDoor2ForcedExternalAlarm = 3
        ciRelay1LinksChannels = 5
        ciRelay2LinksChannels = 7
    End Enum

#End Region
#End Region

End Class
End Namespace
