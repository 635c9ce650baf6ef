' Defines a bootloader command that pushes no payload of its own and reports
' cbBootloaderRequestFirmwareVersion as its command byte.
Option Strict On
Namespace Commands
<Serializable()> Public Class CComBootloaderRequestFirmwareVersion
    Inherits CComBootloaderParent


    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbBootloaderRequestFirmwareVersion
        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
