' Queries a head for its product code, firmware, hardware and EEPROM versions, and turns the reply
' into display strings. The send constructor pushes a one-byte head number. The frame constructor
' cuts the reply into five fixed-width entries whose order the CommandInformation indices follow.
' The private byte properties feed both the dotted version strings and their zero-padded sortable
' forms.
Imports Singletons.CSettingsManager

Namespace Commands
	<System.Serializable()> Public Class CComGetOnlineVersions
        Inherits CCommandFrame

		Public Sub New(ByVal HeadNumber As Integer)
			' The Long conversion lets the head number be pushed with an explicit one-byte width.
			PushPayload(CType(HeadNumber, Long), 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes)
            ' Reply layout after the command byte: head at +1, product code at +2 to +4, firmware
            ' at +5 to +7, hardware at +8 and +9, EEPROM major at +10.
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 1, 1)) 'head address on the controller
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 2, 3)) '3 characters long device type
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 5, 3)) '3 bytes contains the firmware version of the device, i.e. Major.Minor.Revision
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 8, 2)) '2 bytes contains the hardware version of the device, i.e. Major.Minor
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 10, 1)) '1 byte containing the EEPROM major version
        End Sub

        Public ReadOnly Property ProductCode() As String
            Get
                ' Each of the three bytes becomes one character through Chr. GetByte is given
                ' positions 1 to 3 within the three-byte entry.
                Return Chr(Me._Payload.Item(CommandInformation.ProductCode).GetByte(1)) + Chr(Me._Payload.Item(CommandInformation.ProductCode).GetByte(2)) + Chr(Me._Payload.Item(CommandInformation.ProductCode).GetByte(3))
            End Get
        End Property

        Private ReadOnly Property FirmwareMajor() As Byte
            Get
                Return Me._Payload.Item(CommandInformation.FirmwareVersion).GetByte(1)
            End Get
        End Property

        Private ReadOnly Property FirmwareMinor() As Byte
            Get
                Return Me._Payload.Item(CommandInformation.FirmwareVersion).GetByte(2)
            End Get
        End Property

        Private ReadOnly Property FirmwareRevision() As Byte
            Get
                Return Me._Payload.Item(CommandInformation.FirmwareVersion).GetByte(3)
            End Get
        End Property

        Public ReadOnly Property FirmwareVersion() As String
            Get
                ' Bytes 2, 10 and 7 give "2.10.7".
                Return FirmwareMajor() & "." & FirmwareMinor() & "." & FirmwareRevision()
            End Get
        End Property

        ''' <summary>
        ''' Padding each part to three digits keeps string order equal to numeric order.
        ''' "002.010.007" sorts after "002.009.000", while the unpadded "2.10.7" would sort before
        ''' "2.9.0".
        ''' </summary>
        Public ReadOnly Property FirmwareVersionSortable() As String
            Get
                'display version with zero front padding
                Return FirmwareMajor.ToString().PadLeft(3, "0") & "." & FirmwareMinor.ToString().PadLeft(3, "0") & "." & FirmwareRevision.ToString().PadLeft(3, "0")
            End Get
        End Property

        Private ReadOnly Property HardwareMajor() As Byte
            Get
                Return Me._Payload.Item(CommandInformation.HardwareVersion).GetByte(1)
            End Get
        End Property

        Private ReadOnly Property HardwareMinor() As Byte
            Get
                Return Me._Payload.Item(CommandInformation.HardwareVersion).GetByte(2)
            End Get
        End Property

        Public ReadOnly Property HardwareVersion() As String
            Get
                ' Bytes 3 and 1 give "3.1".
                Return HardwareMajor() & "." & HardwareMinor()
            End Get
        End Property

        ''' <summary>
        ''' Hardware 3.1 becomes "003.001", following the same ordering rule as
        ''' FirmwareVersionSortable.
        ''' </summary>
        Public ReadOnly Property HardwareVersionSortable() As String
            Get
                'display version with zero front padding
                Return HardwareMajor.ToString().PadLeft(3, "0") & "." & HardwareMinor.ToString().PadLeft(3, "0")
            End Get
        End Property

        Public ReadOnly Property EEPROMVersion() As String
            Get
                ' The single byte is converted to its decimal text, so byte 4 returns "4".
                Return Me._Payload.Item(CommandInformation.EEPROMVersion).GetByte(1)
            End Get
		End Property

		Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
			Get
				Return CommandBytes.cbGetOnlineVersions
			End Get
		End Property

		Public Overrides ReadOnly Property HeadAddress() As Integer
			Get
				Return CType(Me._Payload.Item(CommandInformation.HeadAddress).FrameValue, Integer)
			End Get
		End Property

		''' <summary>
		''' These are payload indices in the frame constructor's push order, so the fields must not
		''' be reordered.
		''' </summary>
		Private Enum CommandInformation
			HeadAddress
			ProductCode
			FirmwareVersion
            HardwareVersion
            EEPROMVersion
        End Enum

    End Class

End Namespace
