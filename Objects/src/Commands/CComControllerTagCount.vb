' Requests and reads the controller's tag count. The parameterless constructor sends the command
' with an empty payload, and the frame constructor keeps the two reply bytes that follow the
' command byte as the only payload entry.
Namespace Commands

<System.Serializable()> Public Class CComControllerTagCount
    Inherits CCommandFrame

    Public Sub New()
    End Sub

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        Me.PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 1, 2))
    End Sub

    Public ReadOnly Property TagCount() As Integer
        Get
            ' The count is read through ReverseFrameValue, the same accessor DongleNumber uses for
            ' a value the controller holds in reverse order.
            Return Me._Payload(CommandInformationEnum.TagCount).ReverseFrameValue
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
        Get
            Return CommandBytes.cbControllerTagCount
        End Get
    End Property

    Private Enum CommandInformationEnum
        TagCount = 0
    End Enum

End Class

End Namespace
