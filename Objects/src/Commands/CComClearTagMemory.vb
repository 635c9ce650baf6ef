' Builds the clear-tag-memory command for one head. The outgoing form carries only the head
' number, and the frame constructor rebuilds the command from bytes that follow the command byte.
Namespace Commands

<System.Serializable()> Public Class CComClearTagMemory
    Inherits CCommandFrame

    Public Sub New(ByVal HeadNumber As Integer)
        PushPayload(HeadNumber)
    End Sub

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        ' All bytes after the command byte become one payload entry, so HeadAddress reads index 0
        ' in both construction paths.
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1))
    End Sub

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
        Get
            Return Objects.CCommandFrame.CommandBytes.cbClearTagMemory
        End Get
    End Property

    Private Enum CommandInformation
        ciHeadNumber
    End Enum
End Class

End Namespace
