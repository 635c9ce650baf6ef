' Requests one internal EEPROM location from a head and parses the reply. The send constructor
' pushes only the head number. The frame constructor splits the reply into a one-byte head, a
' one-byte address and the remaining bytes as contents, which is the order the CommandInformation
' indices assume.
Namespace Commands

<System.Serializable()> Public Class CComGetEEPROMAddress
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
	''' Returned as Object, while RAMContents converts the same kind of entry to Integer.
	''' </summary>
	Public ReadOnly Property RAMAddress() As Object
		Get
			Return _Payload.Item(CommandInformation.ciEEPROMAddress).FrameValue
		End Get
	End Property

	Public ReadOnly Property RAMContents() As Integer
		Get
			Return _Payload.Item(CommandInformation.ciEEPROMContents).FrameValue
		End Get
	End Property

	Public Overrides ReadOnly Property HeadAddress() As Integer
		Get
			Return _Payload.Item(CommandInformation.ciHeadNumber).FrameValue
		End Get
	End Property

	Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
		Get
			Return Objects.CCommandFrame.CommandBytes.cbGetInteralEEPROMLocation
		End Get
	End Property

	''' <summary>
	''' Values are payload indices, so they must keep the push order of the frame constructor.
	''' </summary>
	Private Enum CommandInformation
		ciHeadNumber
		ciEEPROMAddress
        ciEEPROMContents
    End Enum
End Class

End Namespace
