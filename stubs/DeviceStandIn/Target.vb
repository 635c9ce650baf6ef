' Device stand-in: what one device on the bus holds. Plain values, changed by the commands that
' set them.
Public Class Target
    Public ProductCode As String = "STD"
    Public Firmware As Byte() = {1, 0, 0}
    Public Hardware As Byte() = {1, 0}
    Public EEPROMVersion As Byte = 1
    Public SerialNumber As UInteger
    ''' <summary>0: EEPROM addresses come MSB first, 1: LSB first.</summary>
    Public AddressOrder As Byte = 0
    Public ReadOnly EEPROM As New Dictionary(Of Integer, Byte)
    Public Locked As Boolean
    Public BootloaderEnabled As Boolean
    Public Powered As Boolean
    ''' <summary>Polls left before an erase reports itself complete.</summary>
    Public ErasePollsLeft As Integer
    ''' <summary>The data lines written since the last erase, in hex.</summary>
    Public ReadOnly Lines As New List(Of String)

    Public Sub New(ByVal Address As Integer)
        SerialNumber = CUInt(100000 + Address)
    End Sub
End Class
