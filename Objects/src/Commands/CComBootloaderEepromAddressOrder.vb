' Requests and parses the byte order the device uses for EEPROM addresses. That order selects how
' the read and write commands arrange their address bytes.
Namespace Commands

    <Serializable()> Public Class CComBootloaderEEPROMAddressOrder
        Inherits CComBootloaderParent

        Public Sub New()
            ' A request carries no payload.
            MyBase.New()

        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' The offset is AddressOrder + 1 = 1 with length 1, so a single byte after frame
            ' offset 0 is taken.
            PushPayload(FrameBytes.GetByteArray(CommandInformation.AddressOrder + 1, 1))
        End Sub

        Public ReadOnly Property EEPROMAddressOrder() As AddressOrderEnum
            Get
                ' The cast does not check the value, so a byte above 2 yields an enum value with
                ' no name.
                Return CType(_Payload(CommandInformation.AddressOrder).FrameValue, AddressOrderEnum)
            End Get
        End Property

        Public Enum AddressOrderEnum
            MSBtoLSB = 0
            LSBtoMSB = 1
            NotSpecified = 2
        End Enum

        Private Enum CommandInformation
            AddressOrder = 0
        End Enum

#Region " Abstract Members "

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderEEPROMAddressOrder
            End Get
        End Property

#End Region

    End Class

End Namespace
