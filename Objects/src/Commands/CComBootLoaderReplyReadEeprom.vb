' Parses the device's reply to an EEPROM read. Every byte after frame offset 0 becomes one payload
' item, and DataByte returns that item's value.
Namespace Commands

    <Serializable()> Public Class CComBootLoaderReplyReadEEPROM

        Inherits CComBootloaderParent

        ''' <summary>
        ''' Private, so a reply can only be built from a received frame.
        ''' </summary>
        Private Sub New()
            'nonexistant
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayLoad(FrameBytes.GetByteArray(1, -1))
        End Sub

        Public ReadOnly Property DataByte() As Byte
            Get
                ' Index 0 is the only item the constructor pushes.
                Return _Payload(CommandInformation.ciDatabyte).FrameValue
            End Get
        End Property

#Region " Private Members "

        Private Enum CommandInformation
            ciDatabyte = 0
        End Enum

#End Region

#Region " Abstract Members "

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplyReadEEPROM
            End Get
        End Property

#End Region

    End Class

End Namespace
