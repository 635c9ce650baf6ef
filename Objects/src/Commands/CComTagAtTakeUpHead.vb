' Parses the report of a tag seen at the take-up head. Only a frame constructor exists, so this
' command is only built from received data. The stored serial is passed through EncryptTagSerial
' when it is read.
Namespace Commands

<System.Serializable()> Public Class CComTagAtTakeUpHead
    Inherits CCommandFrame

    Public Sub New(ByVal FrameBytes As CFrame)
        ' False is the same second argument that CComGeneralSynchroniseCommand forwards as
        ' WriteFrameToFile.
        MyBase.New(FrameBytes, False)
        PushPayload(FrameBytes.GetByteArray(CommandStartPosition + 1, -1))
    End Sub

    Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
        Get
            Return CommandBytes.cbTagAtTakeUpHead
        End Get
    End Property

    ''' <summary>
    ''' Returns the frame serial after EncryptTagSerial, not the raw value.
    ''' </summary>
    Public ReadOnly Property TagSerialNumber() As Long
        Get
            Dim Tag As Long = CType(_Payload.Item(CommandInformation.ciTagAtTakeUpHeadSerialNumber).FrameValue, Long)
            Return EncryptTagSerial(Tag)
        End Get
    End Property

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            ' Fixed at 254, because the payload holds only the serial.
            Return 254
        End Get
    End Property

    Private Enum CommandInformation
        ciTagAtTakeUpHeadSerialNumber
    End Enum
End Class

End Namespace
