' Builds a request to read one EEPROM address. Each public constructor chains to the private
' parameterless one, then pushes the address as a single payload item. The constructors differ
' only in address width and byte order.
Imports Objects.CCommandFrame
Imports Objects.Commands

Namespace Commands

    <Serializable()> Public Class CComBootLoaderReadEEPROM

        Inherits CComBootloaderParent


        Public Sub New(ByVal AddressToRead As Integer, ByVal AddressWidth As Integer)
            MyClass.New() 'payload added below

            Dim tmpPayload As New CFrame
            tmpPayload.AppendWord(AddressToRead, CType(AddressWidth, Byte))
            ' The array is reversed whatever the width.
            PushPayload(tmpPayload.GetReverseByteArray)

        End Sub

        Public Sub New(ByVal AddressToRead As Integer, ByVal EEPROMAddressOrder As CComBootLoaderEEPROMAddressOrder.AddressOrderEnum)
            MyClass.New() 'payload added below

            Dim tmpPayload As New CFrame
            tmpPayload.AppendWord(AddressToRead, 2)

            ' LSBtoMSB pushes the reversed bytes and MSBtoLSB the frame as built; NotSpecified
            ' matches neither case, so no address is pushed.
            Select Case EEPROMAddressOrder
                Case CComBootLoaderEEPROMAddressOrder.AddressOrderEnum.LSBtoMSB
                    PushPayload(tmpPayload.GetReverseByteArray)

                Case CComBootLoaderEEPROMAddressOrder.AddressOrderEnum.MSBtoLSB
                    PushPayload(tmpPayload)
            End Select
        End Sub

        Public Sub New(ByVal AddressToRead As Integer)
            MyClass.New()
            ' The width is fixed at two bytes here, and the byte order is left to PushPayload.
            PushPayload(CLng(AddressToRead), 2)
        End Sub

        ''' <summary>
        ''' Private, so outside callers must supply an address; it runs the base parameterless
        ''' constructor implicitly.
        ''' </summary>
        Private Sub New()
            'Nonexist

        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReadEEPROM
            End Get
        End Property

    End Class

End Namespace
