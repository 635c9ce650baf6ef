' Builds or parses an EEPROM write. The address goes in as the first payload item, in the byte
' order the device asks for, and the data byte goes in as the second.
Namespace Commands

    <Serializable()> Public Class CComBootLoaderWriteEEPROM
        Inherits CComBootloaderParent

        Public Sub New(ByVal Address As Long, ByVal Data As Byte, Optional ByVal AddressLength As Integer = 2, Optional ByVal EEPROMAddressOrder As CComBootloaderEEPROMAddressOrder.AddressOrderEnum = CComBootloaderEEPROMAddressOrder.AddressOrderEnum.MSBtoLSB)
            MyBase.New()

            'house keeping
            Dim SendPayload As New CFrame
            ' With the defaults, a two-byte address is pushed unreversed (MSBtoLSB).
            SendPayload.AppendWord(Address, CType(AddressLength, Byte))

            ' NotSpecified matches no case, so only the data byte is pushed.
            Select Case EEPROMAddressOrder
                Case CComBootloaderEEPROMAddressOrder.AddressOrderEnum.LSBtoMSB
                    PushPayload(SendPayload.GetReverseByteArray)

                Case CComBootloaderEEPROMAddressOrder.AddressOrderEnum.MSBtoLSB
                    PushPayload(SendPayload)

            End Select

            PushPayload(Data)

        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(Framebytes, False)
            ' A parsed frame keeps address and data together as one item taken from offset 1.
            PushPayLoad(FrameBytes.GetByteArray(1, -1))

        End Sub

        Private Sub New()
            'nonexist

        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderWriteEEPROM
            End Get
        End Property

    End Class

End Namespace
