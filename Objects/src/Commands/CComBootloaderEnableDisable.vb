' Sends or parses a bootloader enable/disable command. Its only payload is one status byte, 0 for
' Disable and 1 for Enable.
Namespace Commands

    <Serializable()> Public Class CComBootloaderEnableDisable
        Inherits CComBootloaderParent

        Private Enum CommandInformation
            EnableDisable = 0
        End Enum

        Public Enum DeviceStatusEnum
            Disable = 0
            Enable = 1
        End Enum

#Region " Constructors "

        Public Sub New(ByVal DeviceStatus As DeviceStatusEnum)
            MyClass.New()
            ' After the private constructor has run the base one, the enum value goes in as a
            ' one-byte item.
            PushPayLoad(DeviceStatus, 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' All bytes after frame offset 0 form payload item 0, which DeviceStatus reads.
            PushPayLoad(FrameBytes.GetByteArray(1, -1))
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property DeviceStatus() As DeviceStatusEnum
            Get
                Return CType(_Payload(CommandInformation.EnableDisable).FrameValue, DeviceStatusEnum)
            End Get
        End Property

#End Region

#Region " Abstract Members "

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderEnableDisable
            End Get
        End Property

#End Region

#Region " Private Members "

        ''' <summary>
        ''' Private, so callers must pick a status or pass a frame.
        ''' </summary>
        Private Sub New()
            'nonexistant
        End Sub

#End Region

    End Class

End Namespace
