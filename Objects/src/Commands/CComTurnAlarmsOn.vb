' Builds the turn-alarms-on command. It takes a head number, a two-byte mask of alarm flags and a
' one-byte alarm time. A received frame keeps every byte after the command byte as one entry.
Namespace Commands

<System.Serializable()> Public Class CComTurnAlarmsOn
    Inherits CCommandFrame

    ''' <summary>
    ''' Flags combine with Or. For example, FireInternalAlarm Or FireExternalAlarm gives &amp;H3000.
    ''' </summary>
    <Flags()> Public Enum AlarmsEnum
        DoorOpenInternalAlarm = &H100
        DoorOpenExternalAlarm = &H200
        DoorForcedInternalAlarm = &H400
        DoorForcedExternalAlarm = &H800
        FireInternalAlarm = &H1000
        FireExternalAlarm = &H2000
        PanicInternalAlarm = &H4000
        PanicExternalAlarm = &H8000
        PreWarn = &H1
        ''' <summary>
        ''' &amp;HFF01 is every flag from &amp;H100 to &amp;H8000, which together make &amp;HFF00,
        ''' plus PreWarn at &amp;H1.
        ''' </summary>
        AllAlarms = &HFF01
    End Enum

    Public Sub New(ByVal HeadNumber As Integer, ByVal Alarms As AlarmsEnum, ByVal AlarmTime As Byte)
        PushPayload(HeadNumber)
        PushPayload(Alarms, 2)
        ' Byte type limits the alarm time to the range 0 to 255.
        PushPayload(AlarmTime)
    End Sub

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1))
    End Sub

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
        Get
            Return Objects.CCommandFrame.CommandBytes.cbTurnAlarmsOn
        End Get
    End Property

    Private Enum CommandInformation
        ciHeadNumber
    End Enum
End Class

End Namespace
