' Asks a head for its firmware version. The outgoing form carries only the head number, and the
' reply is split into the head byte and a version entry.
Namespace Commands

<System.Serializable()> Public Class CComGetFirmwareVersion
	Inherits CCommandFrame

	Public Sub New(ByVal HeadNumber As Integer)
		PushPayload(HeadNumber)
	End Sub

	Public Sub New(ByVal FrameBytes As CFrame)
		MyBase.New(FrameBytes)
		PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1, 1))
        ' Every byte after the head byte becomes the version entry, which FirmwareVersion reads as
        ' one value.
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 2))
    End Sub

	Public Overrides ReadOnly Property HeadAddress() As Integer
		Get
			Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
		End Get
	End Property

	Public ReadOnly Property FirmwareVersion() As Integer
		Get
            Return _Payload.Item(CommandInformation.ciFirmwareVersion).FrameValue
        End Get
    End Property

	Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
		Get
			Return Objects.CCommandFrame.CommandBytes.cbGetFirmwareVersion
		End Get
	End Property

	''' <summary>
	''' The index order matches the two pushes in the frame constructor.
	''' </summary>
	Private Enum CommandInformation
		ciHeadNumber
		ciFirmwareVersion
	End Enum

End Class

End Namespace
