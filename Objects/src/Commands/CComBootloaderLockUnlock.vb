' Sends or parses a bootloader lock/unlock command. Its payload is one state byte, 0 for Unlock
' and 1 for Lock.
Namespace Commands

    <Serializable()> Public Class CComBootloaderLockUnlock
        Inherits CComBootloaderParent

        Private Enum CommandInformation
            LockUnlock = 0
        End Enum

        Public Enum DeviceLockEnum
            Unlock = 0
            Lock = 1
        End Enum

        Public Sub New(ByVal DeviceLockState As DeviceLockEnum)
            MyClass.New()
            ' Runs the private constructor first, then pushes the enum as a one-byte item.
            PushPayLoad(DeviceLockState, 1)
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Every byte after frame offset 0 becomes payload item 0.
            PushPayLoad(FrameBytes.GetByteArray(1, -1))
        End Sub

        Public ReadOnly Property DeviceStatus() As DeviceLockEnum
            Get
                ' The cast does not check the value, so a byte other than 0 or 1 yields an unnamed
                ' DeviceLockEnum value.
                Return CType(_Payload(CommandInformation.LockUnlock).FrameValue, DeviceLockEnum)
            End Get
        End Property

        Private Sub New()
            'NonExistant
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderLockUnlock
            End Get
        End Property

    End Class

End Namespace
