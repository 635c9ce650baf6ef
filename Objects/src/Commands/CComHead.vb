' Builds and parses the head-level command frames: opening and closing doors, switching the normal
' and smart auxiliary outputs, and reading or defaulting head parameters. Each class derives from
' CCommandFrame and has two constructors. One pushes outgoing payload entries in wire order. The
' other rebuilds an instance from a received CFrame by pushing that frame's bytes back into the
' payload. Payload entry 0 always holds the head number, which every HeadAddress override reads
' back, so the head number has to be pushed before any other entry, and CommandByte tells the base
' class which command each class stands for.
Namespace Commands
#Region "   Head Commands   "
    <Serializable()> _
    Public Class CComOpenDoor
        Inherits CCommandFrame


#Region " Constructors    "

        ''' <summary>
        ''' Builds a three-entry payload: the head number as one byte, a door byte, then the relay
        ''' time byte, which is 0 when the caller omits it. The CReader door choice is remapped to
        ''' this class's own bit layout, where door 1 is bit 7 (128) and door 2 is bit 6 (64), so
        ''' Both becomes 192. A DoorsToOpen value outside the four cases leaves the byte at its
        ''' default 0, the same as Neither.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer, ByVal DoorsToOpen As CReader.DoorSelectionEnum, Optional ByVal RelayTime As Byte = 0, Optional ByVal ExtendedTime As Boolean = False)
            PushPayload(HeadNumber, 1)
            Dim doorsSelections As DoorSelectionEnum
            Select Case DoorsToOpen
                Case CReader.DoorSelectionEnum.Both : doorsSelections = DoorSelectionEnum.Both
                Case CReader.DoorSelectionEnum.Door_1 : doorsSelections = DoorSelectionEnum.Door_1
                Case CReader.DoorSelectionEnum.Door_2 : doorsSelections = DoorSelectionEnum.Door_2
                Case CReader.DoorSelectionEnum.Neither : doorsSelections = DoorSelectionEnum.Neither
            End Select
            ' Whatever Bytes.SetBits returns for ExtendedTime is added onto the door bits, so it
            ' travels in the same byte as the door selection. Because this is addition rather than
            ' Or, that value must stay clear of bits 7 and 6, or it would carry into the door bits
            ' and change which doors are selected.
            doorsSelections = doorsSelections + Bytes.SetBits(5, ExtendedTime)
            PushPayload(CByte(doorsSelections))
            PushPayload(RelayTime)
        End Sub

        ''' <summary>
        ''' Rebuilds the command from a received frame. Only the head number at frame byte 1 is
        ''' copied back into the payload, which is all HeadAddress needs. The door and relay bytes
        ''' are not read back, so the payload holds a single entry.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbOpenDoor
            End Get
        End Property

#End Region

#Region " Enumerations  "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum

        ''' <summary>
        ''' Wire bit layout of the door byte; with Flags, Door_1 Or Door_2 equals Both (128 Or 64 =
        ''' 192).
        ''' </summary>
        <Flags()> _
        Private Enum DoorSelectionEnum As Byte
            Door_1 = 128
            Door_2 = 64
            Both = 192
            Neither = 0
        End Enum

        Public Enum RelayTimeEnum As Integer
            NormalTime = 0
            SpecifiedTime = 1
            Latch = 255
        End Enum

#End Region


    End Class

    <Serializable()> _
    Public Class CComCloseDoor
        Inherits CCommandFrame

#Region " Constructors    "

        ''' <summary>
        ''' Pushes the head number and then the door byte, each one byte wide. It uses the same
        ''' remapping as CComOpenDoor, with unmatched input falling back to 0 (Neither). No
        ''' extended-time bit and no relay time entry are sent with a close.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer, ByVal DoorsToClose As CReader.DoorSelectionEnum)
            PushPayload(HeadNumber, 1)
            Dim doorsSelections As DoorSelectionEnum
            Select Case DoorsToClose
                Case CReader.DoorSelectionEnum.Both : doorsSelections = DoorSelectionEnum.Both
                Case CReader.DoorSelectionEnum.Door_1 : doorsSelections = DoorSelectionEnum.Door_1
                Case CReader.DoorSelectionEnum.Door_2 : doorsSelections = DoorSelectionEnum.Door_2
                Case CReader.DoorSelectionEnum.Neither : doorsSelections = DoorSelectionEnum.Neither
            End Select
            ' This class's enum is Integer, so it is converted with CInt and pushed with an
            ' explicit width of 1 byte; the largest value, 192, still fits in that byte.
            PushPayload(CInt(doorsSelections), 1)
        End Sub

        ''' <summary>
        ''' As with the other received-frame constructors here, only the head number is restored
        ''' from frame byte 1.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbCloseDoor
            End Get
        End Property

#End Region

#Region " Enumerations    "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum

        ''' <summary>
        ''' Same bit values as the CComOpenDoor layout, but typed as Integer, which is why the close
        ''' constructor pushes it with an explicit width.
        ''' </summary>
        <Flags()> _
        Private Enum DoorSelectionEnum As Integer
            Door_1 = 128
            Door_2 = 64
            Both = 192
            Neither = 0
        End Enum

#End Region

    End Class

    <Serializable()> _
    Public Class CComActivateAuxOutputNormal
        Inherits CCommandFrame

#Region " Constructors    "

        ''' <summary>
        ''' The auxiliary output commands carry nothing but the one-byte head number; only the
        ''' CommandByte value tells normal from smart and activate from deactivate.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        ''' <summary>
        ''' Restores the head number from frame byte 1 so HeadAddress returns the head the frame was
        ''' addressed to.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbActivateAuxiliaryOutputNormal
            End Get
        End Property

#End Region

#Region " Enumerations    "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum

#End Region

    End Class

    <Serializable()> _
    Public Class CComDeactivateAuxOutputNormal
        Inherits CCommandFrame

#Region " Constructors    "

        ''' <summary>
        ''' Same single-byte payload as the activate command; the difference lies only in
        ''' CommandByte.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region "    Enumerators     "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum



#End Region

#Region "   Properties  "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbDeactivateAuxiliaryOutputNormal
            End Get
        End Property

#End Region

    End Class

    <Serializable()> _
    Public Class CComActivateAuxOutputSmart
        Inherits CCommandFrame

#Region " Constructors    "

        ''' <summary>
        ''' Same single-byte payload as the normal output commands; CommandByte selects the smart
        ''' variant.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region "    Enumerators     "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum



#End Region

#Region "   Properties  "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbActivateAuxiliaryOutputSmart
            End Get
        End Property

#End Region

    End Class

    <Serializable()> _
    Public Class CComDeactivateAuxOutputSmart
        Inherits CCommandFrame


#Region " Constructors    "

        ''' <summary>
        ''' Head number only, like the other three auxiliary output commands.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region "    Enumerators     "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum



#End Region

#Region "   Properties  "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbDeactivateAuxiliaryOutputSmart
            End Get
        End Property

#End Region

    End Class

    <Serializable()> _
    Public Class CComGetHeadParameters
        Inherits CCommandFrame

#Region "   Constructors  "

        ''' <summary>
        ''' The outgoing request carries only the head number; the parameter fields are filled only
        ''' by the CFrame constructor below, so the parameter properties are meant to be read from
        ''' an instance built from a frame.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        ''' <summary>
        ''' Parses a parameters frame into one payload entry per byte, in frame order. A head-1
        ''' frame has one more byte than the others before the last seven fields: it reads byte 3
        ''' inside the If and carries on from byte 4, while any other head carries on from byte 3.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
            PushPayload(FrameBytes.GetByteArray(2, 1))
            'relay1 time is not attached to commander.
            Dim indexpoint As Integer
            ' HeadAddress reads payload entry 0, so this test works only because the head number
            ' was pushed first.
            If HeadAddress = 1 Then
                PushPayload(FrameBytes.GetByteArray(3, 1))
                indexpoint = 4
                ' Relay1TimeIncluded is an index offset that the getters add to the
                ' CommandInformation value: 0 here, -1 for other heads. For head 1, DoorOpenTime
                ' reads entry 3 (frame byte 4). For head 2 it reads entry 3 + -1 = 2 (frame byte
                ' 3), the same field one byte earlier.
                Relay1TimeIncluded = 0
            Else
                indexpoint = 3
                Relay1TimeIncluded = -1
            End If
            ' Seven more single-byte entries follow, so a head-1 frame is read through byte 10 and
            ' any other head's frame through byte 9.
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
            PushPayload(FrameBytes.GetByteArray(indexpoint, 1))
            indexpoint += 1
        End Sub

#End Region

#Region "    Enumerators     "

        ''' <summary>
        ''' Payload indices before the Relay1TimeIncluded offset is added. The later names repeat
        ''' values already held by the first eleven, so an index is identified by its number, not
        ''' its name.
        ''' </summary>
        Private Enum CommandInformation As Integer
            ciGetHeadParamsHeadNumber = 0
            ciGetHeadParamsRelay1Time = 1
            ciGetHeadParamsRelay2Time = 2
            ciGetHeadParamsDoorOpenTime = 3
            ciGetHeadParamsDoorOpenPreWarnTime = 4
            ciGetHeadParamsFlags = 5
            ciGetHeadParamsFlags2 = 6
            ciGetHeadParamsLowVoltageAlarmLevel = 7
            ciGetHeadParamsRFU1 = 8
            ciGetHeadParamsRFU2 = 9
            ciGetHeadParamsRFU3 = 10
            ciGetHeadParamsBuzzer = 0
            ciGetHeadParamsFRXFirePanic = 6
            ciGetHeadParamsDoorForcedOpenExternalAlarm = 3
            ciGetHeadParamsDoorForcedOpenLocalAlarm = 4
            ciGetHeadParamsDoorOpenAlarmExternalAlarm = 5
            ciGetHeadParamsDoorOpenAlarmLocalAlarm = 6
            ciGetHeadParamsFireAlarmExternalAlarm = 7
            ciGetHeadParamsControllerZone = 3
        End Enum

        ''' <summary>
        ''' Positions within one payload entry, counted from 1 as CFrame.GetByte counts them.
        ''' </summary>
        Private Enum positions As Integer
            pos1 = 1
        End Enum



#End Region

#Region "    Properties     "

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbGetHeadParameters
            End Get
        End Property

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsHeadNumber).FrameValue
            End Get
        End Property

        Public ReadOnly Property Relay1Time() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsRelay1Time).FrameValue
            End Get
        End Property

        Public ReadOnly Property Relay2Time() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsRelay2Time + Relay1TimeIncluded).FrameValue
            End Get
        End Property

        Public ReadOnly Property DoorOpenTime() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsDoorOpenTime + Relay1TimeIncluded).FrameValue
            End Get
        End Property

        Public ReadOnly Property DoorOpenPreWarnTime() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsDoorOpenPreWarnTime + Relay1TimeIncluded).FrameValue
            End Get
        End Property

        ''' <summary>
        ''' Each flag getter takes the single byte of the Flags entry, shifted by
        ''' Relay1TimeIncluded, and masks one bit. CLng(...) &gt;= 1 is true exactly when that bit
        ''' is set, and the comment under each return names the bit.
        ''' </summary>
        Public ReadOnly Property FireAlarmExternalAlarm() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 128) >= 1) Then Return True
                Return False
                'Bit7 the fire alarm triggers the External relay
            End Get
        End Property

        Public ReadOnly Property DoorOpenAlarmLocalAlarm() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 64) >= 1) Then Return True
                Return False
                'Bit6 the door open alarm triggers the on-board sounder
            End Get
        End Property

        Public ReadOnly Property DoorOpenAlarmExternalAlarm() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 32) >= 1) Then Return True
                Return False
                'Bit5 the door open alarm triggers the External relay
            End Get
        End Property

        Public ReadOnly Property DoorForcedOpenLocalAlarm() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 16) >= 1) Then Return True
                Return False
                'Bit4 the door forced open alarm triggers the on-board sounder
            End Get
        End Property

        Public ReadOnly Property DoorForcedOpenExternalAlarm() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 8) >= 1) Then Return True
                Return False
                'Bit3 the door forced open alarm triggers the External relay
            End Get
        End Property

        ''' <summary>
        ''' Masks bits 2 and 1 and divides by 2 to get 0 to 3. For example, a flags byte of 13 (bits
        ''' 3, 2 and 0 set) gives 13 And 6 = 4, and 4 \ 2 = 2, which is FRXFireInputs.Fire.
        ''' </summary>
        Public ReadOnly Property FRXFirePanic() As FRXFireInputs
            Get
                Return CInt((_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 6) \ 2) '1 = FRX, 2 = Fire, 3 = Panic  //controllers set this to 1
                'bit2 bit1 connected to Fire and Panic inputs
            End Get
        End Property

        Public ReadOnly Property BuzzerOnTagActivation() As Boolean
            Get
                If (CLng(_Payload(CommandInformation.ciGetHeadParamsFlags + Relay1TimeIncluded).GetByte(positions.pos1) And 1) >= 1) Then Return True
                Return False
                'Bit0 the buzzer is set on tag activation.
            End Get
        End Property

        ''' <summary>
        ''' Takes the low two bits of the second flags entry, so the result always lies between 0
        ''' and 3.
        ''' </summary>
        Public ReadOnly Property ControllerZone() As Integer
            Get
                Return _Payload(CommandInformation.ciGetHeadParamsFlags2 + Relay1TimeIncluded).GetByte(positions.pos1) And 3
            End Get
        End Property

        ''' <summary>
        ''' The numbers must match the 2-bit field decoded by FRXFirePanic, which converts the
        ''' computed number straight to this enum.
        ''' </summary>
        Public Enum FRXFireInputs As Integer  'do not change these values
            Off = 0
            FRX = 1
            Fire = 2
            Panic = 3
        End Enum

#End Region

        ''' <summary>
        ''' Starts at 0 and is set only by the CFrame constructor; an instance built from a head
        ''' number keeps 0.
        ''' </summary>
        Private Relay1TimeIncluded As Integer = 0
    End Class

    <Serializable()> _
    Public Class CComDefaultHeadParameters
        Inherits CCommandFrame

#Region "   Constructors  "

        ''' <summary>
        ''' Carries only the one-byte head number to be reset to defaults.
        ''' </summary>
        Public Sub New(ByVal HeadNumber As Integer)
            PushPayload(HeadNumber, 1)
        End Sub

        ''' <summary>
        ''' Restores just the head number from frame byte 1 for HeadAddress.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayload(FrameBytes.GetByteArray(1, 1))
        End Sub

#End Region

#Region "    Enumerators     "

        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
        End Enum

#End Region

#Region "    Properties     "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbDefaultHeadParameters
            End Get
        End Property

#End Region

    End Class


#End Region

End Namespace
