' Holds two bootloader commands for the EEPROM version: an update carrying the new version byte,
' and the device's reply. Both parse a received frame by pushing the bytes from frame offset 1 as
' one payload item, and both read the version back from payload item 0.
Namespace Commands

    <Serializable()> Public Class CComBootloaderUpdateEEPROMVersion

        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Here ciEEPROMVersion (1) is a frame offset, not a payload index; the property reads
            ' index 0.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciEEPROMVersion, -1))
        End Sub

        Public Sub New(ByVal EEPROMVersion As Byte)
            MyBase.New()
            PushPayLoad(EEPROMVersion)
        End Sub

        Public ReadOnly Property EEPROMVersion() As Integer
            Get
                Return CType(_Payload(0).FrameValue, Integer)
            End Get
        End Property

#Region " Private Members "

        Private Sub New()
            'non existant
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderUpdateEEPROMVersion
            End Get
        End Property


        Private Enum CommandInformation As Integer
            ciEEPROMVersion = 1
        End Enum

#End Region

    End Class

    <Serializable()> Public Class CComBootloaderReplyEEPROMVersion

        Inherits CComBootloaderParent

        Public Sub New(ByVal Framebytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Same layout as the update: the bytes from offset 1 form item 0.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciEEPROMStart, -1))
        End Sub

        Public ReadOnly Property EEPROMVersion() As System.Version
            Get
                Try
                    ' Reported as major.minor with minor fixed at 0, so a stored value of 3 gives
                    ' version 3.0.
                    Return New System.Version(CType(_Payload(CommandInformation.ciEEPROMVersion).FrameValue, Integer), 0)
                Catch
                    ' Any failure yields 0.0, such as a missing payload item or a negative value
                    ' that System.Version rejects.
                    Return New System.Version(0, 0)
                End Try

            End Get
        End Property

#Region " Private Members "

        Private Sub New()
            'non existant
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplyEEPROMVersion
            End Get
        End Property

        Private Enum CommandInformation As Integer
            ciEEPROMVersion = 0
            ciEEPROMstart = 1
        End Enum

#End Region

    End Class

End Namespace
