' Moves data between plain files and GZip files using System.IO.Compression: CompressFile writes
' path + ".gz" beside the source, and UncompressFile opens a file and hands it to UncompressData,
' which decodes a stream into a new file. UncompressData reports failure as False, which
' UncompressFile turns into an InvalidDataException.
Imports System.IO
Imports System.IO.Compression

Public Class CGZip

    Public Shared Function UncompressData(ByVal filename As String, ByVal CompressedStream As Stream) As Boolean
        Try
            Dim UncompressedStream As GZipStream = New GZipStream(CompressedStream, CompressionMode.Decompress)

            ' Rewinding means the whole stream is decoded wherever the caller left its position.
            CompressedStream.Position = 0

            ' FileMode.Create overwrites an existing file; if decoding fails partway, the partly
            ' written file stays and False is returned.
            Using UncompressedImage As FileStream = New FileStream(filename, FileMode.Create)
                UncompressedStream.CopyTo(UncompressedImage)

                UncompressedImage.Close()
            End Using

            ' The caller's stream is closed here too.
            CompressedStream.Close()
            UncompressedStream.Close()
            CompressedStream = Nothing
            UncompressedStream = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
  
    Public Shared Sub CompressFile(ByVal path As String)
        Using sourceFile As FileStream = File.OpenRead(path)
            ' For path "log.txt" the output is "log.txt.gz", replaced if it exists.
            Dim destinationFile As FileStream = File.Create(path + ".gz")

            ' The whole source is read into one buffer sized from its length, so it must fit in an
            ' Integer-sized array.
            Dim buffer(CInt(sourceFile.Length) - 1) As Byte
            sourceFile.Read(buffer, 0, buffer.Length)

            ' Disposing the GZipStream writes the GZip footer before destinationFile is closed
            ' below.
            Using output As GZipStream = New GZipStream(destinationFile, _
                    CompressionMode.Compress)
                output.Write(buffer, 0, buffer.Length)
            End Using

            ' Close the files.
            sourceFile.Close()
            destinationFile.Close()
        End Using
    End Sub 'CompressFile()

    '/// 将GZip压缩文件解压到指定文件
    '/// 源压缩文件全名
    '/// 解压后文件存放全名
    Public Shared Sub UncompressFile(ByVal original As String, ByVal destination As String)
        Using input As FileStream = New FileStream(original, _
                FileMode.Open, FileAccess.Read, FileShare.Read)
            If Not UncompressData(destination, input) Then
                Throw New InvalidDataException("Could not uncompress " & original & " to " & destination & ".")
            End If

            input.Close()
        End Using
    End Sub
End Class
