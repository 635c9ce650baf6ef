' Builds the turn-alarms-off command. It takes the head number and a two-byte alarm mask built
' from CComTurnAlarmsOn.AlarmsEnum, and it has no alarm time.
Namespace Commands

<System.Serializable()> Public Class CComTurnAlarmsOff
    Inherits CCommandFrame

    Public Sub New(ByVal HeadNumber As Integer, ByVal Alarms As CComTurnAlarmsOn.AlarmsEnum)
        PushPayload(HeadNumber)
        ' The mask spans two bytes because the flags reach &H8000.
        PushPayload(Alarms, 2)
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
            Return Objects.CCommandFrame.CommandBytes.cbTurnAlarmsOff
        End Get
    End Property

    Private Enum CommandInformation
        ciHeadNumber
    End Enum
End Class

End Namespace
