' Carries the dongle number. An outgoing command holds a four-byte value, and an incoming frame
' keeps all bytes after the command byte as one entry.
Namespace Commands

<System.Serializable()> Public Class CComDongleInfo
	Inherits CCommandFrame

	Public Sub New(ByVal DongleInfo As Long)
		PushPayload(DongleInfo, 4)
	End Sub

	Public Sub New(ByVal FrameBytes As CFrame)
		MyBase.New(FrameBytes)
		PushPayload(FrameBytes.GetByteArray((CommandStartPosition + 1), -1))
	End Sub

	Public Overrides ReadOnly Property HeadAddress() As Integer
		Get
			' Fixed at 254, because neither constructor stores a head number in the payload.
			Return 254
		End Get
	End Property

	Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
		Get
			Return Objects.CCommandFrame.CommandBytes.cbDongleInfo
		End Get
	End Property

	Private Enum CommandInformation
		ciDongleNumber
	End Enum

	Public ReadOnly Property DongleNumber() As Long
		Get
			' ReverseFrameValue is used instead of FrameValue because of the stored byte order.
			Return _Payload.Item(CommandInformation.ciDongleNumber).ReverseFrameValue 'dongle number in controller is held in reverse order
		End Get
	End Property

End Class

End Namespace
