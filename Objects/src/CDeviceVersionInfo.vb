''' <summary>
''' What an upgrade file says its device should carry once loaded: the product code and the
''' firmware ("1.4.12"), hardware ("2.1") and EEPROM ("3") versions, from the file's text fields.
''' A part that is missing or not a number from 0 to 255 reads 0.
''' </summary>
Public Class CDeviceVersionInfo
    Private _ProductCode As String
    Private _Firmware() As Byte
    Private _Hardware() As Byte
    Private _EEPROM() As Byte

    Public Sub New(ByVal ProductCode As String, ByVal FirmwareVersion As String, ByVal HardwareVersion As String, ByVal EEPROMVersion As String)
        _ProductCode = ProductCode
        _Firmware = VersionBytes(FirmwareVersion, 3)
        _Hardware = VersionBytes(HardwareVersion, 2)
        _EEPROM = VersionBytes(EEPROMVersion, 1)
    End Sub

    Private Shared Function VersionBytes(ByVal Version As String, ByVal Count As Integer) As Byte()
        Dim Values(Count - 1) As Byte
        Dim Parts() As String = If(Version, "").Split("."c)
        For i As Integer = 0 To Math.Min(Count, Parts.Length) - 1
            Byte.TryParse(Parts(i).Trim, Values(i))
        Next
        Return Values
    End Function

    Public ReadOnly Property ProductCode() As String
        Get
            Return _ProductCode
        End Get
    End Property
    Public ReadOnly Property FirmwareMajorVersion() As Byte
        Get
            Return _Firmware(0)
        End Get
    End Property
    Public ReadOnly Property FirmwareMinorVersion() As Byte
        Get
            Return _Firmware(1)
        End Get
    End Property
    Public ReadOnly Property FirmwareRevisionNumber() As Byte
        Get
            Return _Firmware(2)
        End Get
    End Property
    Public ReadOnly Property HardwareMajorVersion() As Byte
        Get
            Return _Hardware(0)
        End Get
    End Property
    Public ReadOnly Property HardwareMinorVersion() As Byte
        Get
            Return _Hardware(1)
        End Get
    End Property
    Public ReadOnly Property EEPROMVersion() As Byte
        Get
            Return _EEPROM(0)
        End Get
    End Property
End Class
