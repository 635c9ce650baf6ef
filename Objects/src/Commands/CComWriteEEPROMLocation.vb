' Writes bytes into a head's internal EEPROM. The payload is the head number, then the start
' address, then one entry for each content byte in array order. A received frame keeps everything
' after the command byte as one entry.
Namespace Commands

<System.Serializable()> Public Class CComWriteEEPROMLocation
	Inherits CCommandFrame

	Public Sub New(ByVal HeadNumber As Integer, ByVal StartAddress As Integer, ByVal EEPROMContents() As Byte)
		PushPayload(HeadNumber)
		PushPayload(StartAddress)
		' Each byte is pushed separately, from the lower bound to the upper bound. For an empty
		' array the loop does not run, so only the head number and address are sent.
		For i As Integer = EEPROMContents.GetLowerBound(0) To EEPROMContents.GetUpperBound(0)
			PushPayload(EEPROMContents(i))
		Next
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
			Return Objects.CCommandFrame.CommandBytes.cbWriteInteralEEPROMLocation
		End Get
	End Property

	Private Enum CommandInformation
		ciHeadNumber
    End Enum
End Class

End Namespace
