' Parses the reply frame to a reader synchronise. It pushes FrameBytes.GetByteArray(1) as its
' payload and exposes payload item 0 as an acknowledge or negative-acknowledge Responses value.
Namespace Commands
<Serializable()> Public Class CComSynchroniseReaderReply
    Inherits CComGeneralSynchroniseCommand

#Region "Construction"
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes, False)
        PushPayload(FrameBytes.GetByteArray(1))
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property AckNAck() As CCommandFrame.Responses
        Get
            ' Item 0 is the first byte pushed by the frame constructor. Its value is cast straight
            ' to Responses, so a byte with no matching member passes through unchanged.
            Return CType(_Payload(CommandInformationEnum.ciSyncReaderAckNAck).FrameValue, CCommandFrame.Responses)
        End Get
    End Property
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseReaderReply
        End Get
    End Property


#End Region
#Region "Command Information"
    Private Enum CommandInformationEnum
        ciSyncReaderAckNAck = 0
    End Enum
#End Region

End Class
End Namespace
