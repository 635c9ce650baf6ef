Namespace Commands

<System.Serializable()> Public Class CComGetVoltageLevel
    Inherits CCommandFrame

    Public Sub New(ByVal HeadNumber As Integer)
        PushPayload(HeadNumber)
    End Sub

    ''' <summary>
    ''' Reply layout is head number, then voltage byte. Push order must match CommandInformation,
    ''' because both properties index the payload by it.
    ''' </summary>
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1, 1))
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 2))
    End Sub

    ''' <summary>
    ''' Acquire the voltage level, AND it with 127 to get the cable length in feet.
    ''' If AND is greater than zero then it is 24V else it is 12V
    ''' </summary>
    Public ReadOnly Property VoltageLevel()
        Get
            ' Returns the raw byte; callers apply the mask above. Example: 150 And 127 gives 22.
            Return _Payload.Item(CommandInformation.ciVoltageLevel).FrameValue
        End Get
    End Property

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
        Get
            Return Objects.CCommandFrame.CommandBytes.cbGetVoltageLevel
        End Get
    End Property

    ''' <summary>
    ''' Member order must match the push order in the frame constructor.
    ''' </summary>
    Private Enum CommandInformation
        ciHeadNumber
        ciVoltageLevel
    End Enum


End Class

End Namespace
