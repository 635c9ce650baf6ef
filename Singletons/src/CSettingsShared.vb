Option Strict On
Option Explicit On
Imports System.IO
Imports System.Windows.Forms

Public Class CSettingsShared
    Private Const cFILENAME As String = "settings.xml"

    Public Shared Function GetFileStreamForWriting(ByVal FileName As String) As Stream
        ' static path
        Dim streamPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.CompanyName)
        streamPath = Path.Combine(streamPath, Application.ProductName)
        ' ensure it exists
        Directory.CreateDirectory(streamPath)
        ' add the file name
        streamPath = Path.Combine(streamPath, FileName)
        '' must be a stream
        Dim writeStream As New FileStream(streamPath, FileMode.Create, FileAccess.Write, FileShare.None)
        Return writeStream
    End Function

    Public Shared Function GetFileStreamForReading(ByVal FileName As String) As Stream
        ' if the filename is only a file then use the standard way
        Dim readPath As String
        If Path.GetFileName(FileName) = FileName Then
            readPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.CompanyName)
            readPath = Path.Combine(readPath, Application.ProductName)
            readPath = Path.Combine(readPath, FileName)
        Else
            readPath = FileName
        End If
        ' if it doesn't exist then that's okay there just are no settings
        ' return nothing
        If Not (File.Exists(readPath)) Then
            Return Nothing
        End If
        Dim readStream As New FileStream(readPath, FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read)
        Return readStream
    End Function

    Public Shared Sub Persist(ByVal settings As Object, Optional ByVal FileName As String = cFILENAME)
        '' only catch particular exceptions surround specific calls
        Try
            '' get the stream for writing
            Dim outputStream As Stream = GetFileStreamForWriting(FileName)
            Persist(settings, outputStream)
        Catch anExc As Exception
            Throw New ApplicationException("Could not save Settings", anExc)
        End Try
    End Sub

    Public Shared Sub Persist(ByVal settings As Object, ByVal outputStream As Stream)
        '' close the stream finally
        Dim serializer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Try
            serializer.Serialize(outputStream, settings)
        Finally
            outputStream.Close()
        End Try
    End Sub

    Public Shared Function Load(Optional ByVal FileName As String = cFILENAME) As Object

        'If the file does not exist, return nothing
        Dim inputStream As Stream = Nothing
        Try
            '' get the stream for reading
            inputStream = GetFileStreamForReading(FileName)
            If (inputStream IsNot Nothing) Then
                Dim serializer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                Dim settings As Object = Nothing
                '' if the file is zero in length that will cause this exception
                '' so test for it
                If (inputStream.Length > 0) Then
                    settings = serializer.Deserialize(inputStream)
                End If
                Return settings
            End If
        Catch anExc As Exception
            Throw New ApplicationException("Could not load Settings", anExc)
        Finally
            If (inputStream IsNot Nothing) Then
                inputStream.Close()
            End If
        End Try
    End Function
End Class
