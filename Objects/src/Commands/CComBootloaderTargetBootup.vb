' Switches the target device off or on, optionally with a voltage byte, and parses such frames.
' The status byte is always at the start of payload item 0, which DeviceStatus reads. A voltage,
' when present, is item 1.
Namespace Commands

    <Serializable()> Public Class CComBootloaderTargetBootup
        Inherits CComBootloaderParent

        Private Enum CommandInformation
            DeviceOnOff = 0
        End Enum

        Public Enum DeviceStatusEnum
            DeviceOff = 0
            DeviceOn = 1
        End Enum

#Region " Constructors "

        Public Sub New(ByVal DeviceStatus As DeviceStatusEnum)
            MyBase.New()
            PushPayLoad(DeviceStatus, 1)
        End Sub

        Public Sub New(ByVal DeviceStatus As DeviceStatusEnum, ByVal Voltage As Byte)
            MyBase.New()
            PushPayLoad(DeviceStatus, 1)

            ' The voltage is pushed only for DeviceOn; a DeviceOff command carries just the status
            ' byte, whatever voltage is passed.
            If DeviceStatus = DeviceStatusEnum.DeviceOn Then
                PushPayLoad(Voltage)
            End If
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' The on/off byte at frame offset 1 is its own payload item, which DeviceStatus reads.
            ' Any bytes after it, such as the voltage, go into a second payload item.
            Dim Data As Byte() = FrameBytes.GetByteArray(1, -1)
            If Data.Length > 1 Then
                PushPayLoad(FrameBytes.GetByteArray(1, 1))
                PushPayLoad(FrameBytes.GetByteArray(2, -1))
            Else
                ' With one byte or none after offset 0, those bytes go in as a single item.
                PushPayLoad(Data)
            End If
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property DeviceStatus() As DeviceStatusEnum
            Get
                ' The cast is unchecked, so values other than 0 or 1 give an unnamed enum value.
                Return CType(_Payload(CommandInformation.DeviceOnOff).FrameValue, DeviceStatusEnum)
            End Get
        End Property

#End Region

#Region " Abstract Members "

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderTargetPowerUp
            End Get
        End Property

#End Region

#Region " Private Members "

        ''' <summary>
        ''' Private, so callers must give a status or a frame.
        ''' </summary>
        Private Sub New()
            'nonexistant
        End Sub

#End Region

    End Class

End Namespace
