' Builds the delete-tag command. Outgoing, the head number is pushed first and the tag serial
' follows in a four-byte field. Incoming, all bytes after the command byte form one payload entry.
Namespace Commands

<System.Serializable()> Public Class CComDeleteTag
    Inherits CCommandFrame

    Public Sub New(ByVal HeadNumber As Integer, ByVal CenturionSerialToDelete As Long)
        PushPayload(HeadNumber)
        ' The serial takes a four-byte width, so it sits after the head number in the order the
        ' controller reads.
        PushPayload(CenturionSerialToDelete, 4)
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
            Return Objects.CCommandFrame.CommandBytes.cbDeleteTag
        End Get
    End Property

    Private Enum CommandInformation
        ciHeadNumber
    End Enum

End Class

End Namespace
