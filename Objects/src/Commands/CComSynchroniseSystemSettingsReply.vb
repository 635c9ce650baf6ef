' Parses the reply to a system settings synchronise. It pushes FrameBytes.GetByteArray(1) as its
' payload and reads payload item 0 as an acknowledge or negative-acknowledge.
Option Strict On
Namespace Commands
<Serializable()> Public Class CComSynchroniseSystemSettingsReply
    Inherits CComGeneralSynchroniseCommand


#Region "Construction"
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        PushPayload(FrameBytes.GetByteArray(1))
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property AckNAck() As CCommandFrame.Responses
        Get
            ' The member name ciSyncReaderAckNAck also appears in the reader reply. Here it simply
            ' indexes item 0 of this payload and casts it to Responses without a range check.
            Return CType(_Payload(CommandInformationEnum.ciSyncReaderAckNAck).FrameValue, CCommandFrame.Responses)
        End Get
    End Property
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseSystemSettingsReply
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
