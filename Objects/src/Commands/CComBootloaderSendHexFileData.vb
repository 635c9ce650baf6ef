Namespace Commands
''' <summary>
''' The lines of an upgrade file's data section are sent as they stand, each a frame whose first
''' byte is its command. These are the command bytes of the record lines.
''' </summary>
Public Class CComBootloaderSendHexFileData
    Public Enum SendHexFileCommand As Byte
        ''' <summary>A record that only moves the write address.</summary>
        SendNextRecord_AddressOnly = CCommandFrame.CommandBytes.cbBootloaderUpdateBlockAddress
        ''' <summary>A record carrying a block of program data.</summary>
        SendNextRecord_Main = CCommandFrame.CommandBytes.cbBootloaderWriteDataBlock
    End Enum
End Class
End Namespace
