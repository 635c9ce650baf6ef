' Reads one RAM location from a head. The send constructor pushes only the head number. The reply
' is split into a one-byte head, a one-byte address and the remaining bytes as contents, which is
' the order CommandInformation indexes.
Namespace Commands

<System.Serializable()> Public Class CComGetRAMLocation
	Inherits CCommandFrame

	Public Sub New(ByVal HeadNumber As Integer)
		PushPayload(HeadNumber)
	End Sub

	Public Sub New(ByVal FrameBytes As CFrame)
		MyBase.New(FrameBytes)
		PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1, 1))
		PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 2, 1))
		PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 3))
	End Sub

	''' <summary>
	''' Returned as Object, unlike RAMContents, which converts its entry to Integer.
	''' </summary>
	Public ReadOnly Property RAMAddress() As Object
		Get
			Return _Payload.Item(CommandInformation.ciRAMAddress).FrameValue
		End Get
	End Property

	Public ReadOnly Property RAMContents() As Integer
		Get
			Return _Payload.Item(CommandInformation.ciRAMContents).FrameValue
		End Get
	End Property

	Public Overrides ReadOnly Property HeadAddress() As Integer
		Get
			Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
		End Get
	End Property

	Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
		Get
			Return Objects.CCommandFrame.CommandBytes.cbGetRAMLocation
		End Get
	End Property

	''' <summary>
	''' The order must match the three pushes in the frame constructor.
	''' </summary>
	Private Enum CommandInformation
		ciHeadNumber
		ciRAMAddress
        ciRAMContents
    End Enum
End Class

End Namespace
