' Defines a bootloader command that erases all program memory; it carries no payload, so the
' command byte from CommandByte is its only distinguishing data.
Namespace Commands

    <Serializable()> Public Class CComBootloaderEraseEntireProgramMemory
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            ' Parses a received frame; no payload items are taken from it.
            MyBase.New(FrameBytes, False)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderEraseEntireProgramMemory
            End Get
        End Property

    End Class

End Namespace
