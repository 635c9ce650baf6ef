Option Strict On
Option Explicit On
Imports System.Xml.Serialization
Imports System.IO

Public Class CSettings
    Private Const cFILENAME As String = "CSettings.xml"

    Protected Function GetFileStreamForWriting(Optional ByVal aFileName As String = cFILENAME) As Stream
        Return CSettingsShared.GetFileStreamForWriting(aFileName)
    End Function

    Protected Function GetFileStreamForReading(Optional ByVal aFileName As String = cFILENAME) As Stream
        Return CSettingsShared.GetFileStreamForReading(aFileName)
    End Function

    Public Sub Persist(ByVal _Object As Object)
        '' only catch particular exceptions surround specific calls
        Try
            '' get the stream for writing
            Dim outputStream As Stream = GetFileStreamForWriting(cFILENAME)
            Persist(_Object, outputStream)
        Catch anExc As Exception
            Throw New ApplicationException("Could not save Settings", anExc)
        End Try
    End Sub

    Public Sub Persist(ByVal _Object As Object, ByVal FileName As String)
        '' only catch particular exceptions surround specific calls
        Try
            '' get the stream for writing
            Dim outputStream As Stream = GetFileStreamForWriting(FileName)
            Persist(_Object, outputStream)
        Catch anExc As Exception
            Throw New ApplicationException("Could not save Settings", anExc)
        End Try
    End Sub

    Protected Sub Persist(ByVal _Object As Object, ByVal outputStream As Stream)
        Try
            ' Need object so we can serialize
            Dim x As New XmlSerializer(_Object.GetType)

            x.Serialize(outputStream, _Object)
        Finally
            '' close the stream finally
            outputStream.Close()
        End Try
    End Sub


    '' Classes that derive from this overide this method so that they can
    '' persist the settings that are stored in the derived class
    Public Overridable Sub PersistMe()
        ' override this in the derived class
    End Sub

    '' Classes that derive from this overide this method so that they can
    '' load the settings that are stored in the derived class

    ''' <summary>
    ''' Loads the settings from the default settings file
    ''' </summary>
    ''' <param name="type">The object type to load from file (to allow inheritance)</param>
    ''' <returns>The Object (of type type)</returns>
    Public Overridable Function Load(ByVal type As Type) As Object
        ' override this in the derived class to allows us to load the 
        ' settings and store them
        Try
            '' get the stream for reading
            Dim inputStream As Stream = GetFileStreamForReading(cFILENAME)
            If (inputStream IsNot Nothing) Then
                ' pass the stream and the type to our "real" loader.
                Return Load(inputStream, type)
            End If
        Catch anExc As Exception
            Throw New ApplicationException("Could not load Settings", anExc)
        End Try
    End Function

    Public Overridable Function Load(ByVal type As Type, ByVal FileName As String) As Object
        ' override this in the derived class to allows us to load the 
        ' settings and store them
        Try
            '' get the stream for reading
            Dim inputStream As Stream = GetFileStreamForReading(FileName)
            If (inputStream IsNot Nothing) Then
                ' pass the stream and the type to our "real" loader.
                Return Load(inputStream, type)
            End If
        Catch anExc As Exception
            Throw New ApplicationException("Could not load Settings", anExc)
        End Try
    End Function

    ' We don't need virtual (or overrides) because XmlSerializer takes an object type already.
    ' so when someone calles Load (By the settings Framework, it calls the above override because
    ' Load is an inheritance chain call.
    ' but when the above overrides calls this version, it passes the correct type.
    Public Function Load(ByVal inputStream As Stream, ByVal type As Type) As Object
        '' only catch particular exceptions surround specific calls
        Try
            Dim x As New XmlSerializer(type)
            Return x.Deserialize(inputStream)
        Catch anExc As Exception
            Throw anExc
        Finally
            inputStream.Close()
        End Try
    End Function

End Class
