Imports System

Namespace Commands
''' <summary>
''' A placeholder command, identified by HeadAddress -2 and cbNullCommand.
''' </summary>
<Serializable()> _
Public Class CComNullCommand
    Inherits CCommandFrame

    ''' <summary>
    ''' Upgrade-file lines that carry no record: NextFlashPage erases the next flash page before
    ''' its records are written.
    ''' </summary>
    Public Enum NullCommands As Byte
        NextFlashPage = CCommandFrame.CommandBytes.cbBootloaderEraseProgramRow
    End Enum

    Public Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal FrameBytes As CFrame)
        MyBase.New()
        ' The frame bytes are only logged and are never stored in this command.
        Singletons.CErrorManager.WriteToFile("Creating CComNullCommand : " & FrameBytes.PrintHexBytes(" "), "c:\ServiceErrors.txt")
    End Sub

#Region " Command Overrides "

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            Return -2
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbNullCommand
        End Get
    End Property

#End Region

End Class
End Namespace
