' Builds or parses the reader synchronise frame. The frame constructor relies on the parent having
' read the head number and set isController. It then reads door 1 timings and both reader flag
' bytes at fixed offsets 3-9, and reads offsets 10-16 only for head zero. The CReader constructor
' pushes the head number, five timings and two packed flag bytes. The CController constructor
' chains to it and appends the controller bytes, so the payload order always matches the
' CommandInformation offsets.
Option Strict On
Namespace Commands
''' <summary>
''' Sent to a controller to synchronise Each of the Reader Heads (And Controller Only) Parameters
''' </summary>
<Serializable()> Public Class CComSynchroniseReaderV1
    Inherits CComSynchroniseReaderParent

#Region "Construction"

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        ' Each value is stored in its field for the parent's getters and also pushed, so the
        ' payload keeps the frame's byte order.
        _Relay1Time = FrameBytes.GetByte(CommandInformation.ciRelay1Time)
        PushPayload(_Relay1Time)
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
        ' isController was set by the parent from byte 2. For a non-zero head, offsets 10-16 are
        ' never read and the controller fields stay 0.
        If isController Then
            _Relay2Time = FrameBytes.GetByte(CommandInformation.ciRelay2Time)
            PushPayload(_Relay2Time)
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
        End If
    End Sub

    ''' <summary>
    ''' Creates a new sync command for a reader; does NOT push all payload; assumes controller will push the rest
    ''' </summary>
    Public Sub New(ByVal myReader As CReader)
        ' The parameterless base constructor leaves isController False, so the parent's
        ' controller-only getters return neutral values for objects built this way.
        MyBase.New()

        PushPayload(myReader.HeadNumber)
        _HeadNumber = myReader.HeadNumber

        PushPayload(myReader.Relay1Time)
        _Relay1Time = myReader.Relay1Time

        PushPayload(myReader.Door1OpenAllowedTime)
        _Door1OpenAllowedTime = myReader.Door1OpenAllowedTime

        PushPayload(myReader.Door1OpenPreWarnTime)
        _Door1OpenPreWarnTime = myReader.Door1OpenPreWarnTime

        PushPayload(myReader.Door1OpenAlarmTime)
        _Door1OpenAlarmTime = myReader.Door1OpenAlarmTime

        PushPayload(myReader.Door1ForcedAlarmTime)
        _Door1ForcedAlarmTime = myReader.Door1ForcedAlarmTime

        ' Each flag byte is the sum of Bytes.SetBits results. A sum equals a bitwise OR only while
        ' the fields land on distinct bits, so any new flag must use a free position.
        _ReaderFlagByte1 = CByte(Bytes.SetBits(0, myReader.BuzzerOnTag))
        _ReaderFlagByte1 += Bytes.SetBits(2, CType(myReader.FRXFirePanic, Byte), 2)
        _ReaderFlagByte1 += Bytes.SetBits(3, myReader.OnFireAlarmOpenDoor)
        _ReaderFlagByte1 += Bytes.SetBits(4, myReader.SmartSwitchOnCHDLine)
        _ReaderFlagByte1 += Bytes.SetBits(5, myReader.SmartSwitchOnAlarmLine)
        _ReaderFlagByte1 += Bytes.SetBits(6, myReader.AdminTagClearsDoorForced)


        _ReaderFlagByte2 = CByte(Bytes.SetBits(0, myReader.OnDoor1OpenLocalAlarm))
        _ReaderFlagByte2 += Bytes.SetBits(1, myReader.OnDoor1OpenExternalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(2, myReader.OnDoor1ForcedLocalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(3, myReader.OnDoor1ForcedExternalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(4, myReader.OnFireAlarmLocalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(5, myReader.OnFireAlarmExternalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(6, myReader.OnPanicLocalAlarm)
        _ReaderFlagByte2 += Bytes.SetBits(7, myReader.OnPanicExternalAlarm)

        ' The flag bytes are pushed after the head number and five timings, the same order as
        ' offsets 8 and 9 in a parsed frame.
        PushPayload(_ReaderFlagByte1)
        PushPayload(_ReaderFlagByte2)
    End Sub

    Public Sub New(ByVal myController As CController)
        ' Runs the CReader constructor first, so the reader bytes come before the controller
        ' bytes, matching offsets 2-9 then 10-16.
        MyClass.New(CType(myController, CReader))

        PushPayload(myController.Relay2Time)
        _Relay2Time = myController.Relay2Time

        PushPayload(myController.Door2OpenAllowedTime)
        _Door2OpenAllowedTime = myController.Door2OpenAllowedTime

        PushPayload(myController.Door2OpenPreWarnTime)
        _Door2OpenPreWarnTime = myController.Door2OpenPreWarnTime

        PushPayload(myController.Door2OpenAlarmTime)
        _Door2OpenAlarmTime = myController.Door2OpenAlarmTime

        PushPayload(myController.Door2ForcedAlarmTime)
        _Door2ForcedAlarmTime = myController.Door2ForcedAlarmTime

        ' Uses positions 1, 3 and 5, each two bits wide, matching ciDoorSenseConfiguration,
        ' ciFreeExitDoorSelection and ciFireDoorSelection.
        _ControllerFlagByte1 = Bytes.SetBits(1, CByte(myController.ControllerDoorSenseConfig), 2)
        _ControllerFlagByte1 += Bytes.SetBits(3, CByte(myController.FRXDoorSelection), 2)
        _ControllerFlagByte1 += Bytes.SetBits(5, CByte(myController.FireDoorSelection), 2)

        _ControllerFlagByte2 = CByte(Bytes.SetBits(0, myController.OnDoor2OpenLocalAlarm))
        _ControllerFlagByte2 += Bytes.SetBits(1, myController.OnDoor2OpenExternalAlarm)
        _ControllerFlagByte2 += Bytes.SetBits(2, myController.OnDoor2ForcedLocalAlarm)
        _ControllerFlagByte2 += Bytes.SetBits(3, myController.OnDoor2ForcedExternalAlarm)
        ' The relay links use positions 5 and 7 with width 2. Position 4 gets no SetBits call
        ' here.
        _ControllerFlagByte2 += Bytes.SetBits(5, CByte(myController.Relay1LinksChannels), 2)
        _ControllerFlagByte2 += Bytes.SetBits(7, CByte(myController.Relay2LinksChannels), 2)

        ' Pushed last, these fill offsets 15 and 16 as the frame constructor expects.
        PushPayload(_ControllerFlagByte1)
        PushPayload(_ControllerFlagByte2)
    End Sub
#End Region

#Region "Command Information"
    ''' <summary>
    ''' Byte offsets within the raw frame, read by the frame constructor. ciHeadNumber = 2 matches
    ''' the parent's GetByte(2).
    ''' </summary>
    Protected Enum CommandInformation
        ciHeadNumber = 2
        ciRelay1Time = 3
        ciDoor1OpenAllowedTime = 4
        ciDoor1OpenPreWarnTime = 5
        ciDoor1OpenAlarmTime = 6
        ciDoor1ForcedAlarmTime = 7
        ciReaderFlagByte1 = 8
        ciReaderFlagByte2 = 9
        ciRelay2Time = 10               ' Controller Only
        ciDoor2OpenAllowedTime = 11
        ciDoor2OpenPreWarnTime = 12
        ciDoor2OpenAlarmTime = 13
        ciDoor2ForcedAlarmTime = 14
        ciControllerFlagByte1 = 15
        ciControllerFlagByte2 = 16
    End Enum
#End Region

End Class
End Namespace
