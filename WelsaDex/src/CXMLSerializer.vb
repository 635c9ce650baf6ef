Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Reads and writes objects as XML through XmlSerializer. GetObject reads from a file path or
''' from an http or file URL.
''' </summary>
Public Class CXMLSerializer

    ''' <summary>The object of the given type that the XML holds; throws when it cannot be read.</summary>
    Public Shared Function GetObject(ByVal FileName As String, ByVal ObjectType As Type) As Object
        Using reader As XmlReader = XmlReader.Create(FileName)
            Return New XmlSerializer(ObjectType).Deserialize(reader)
        End Using
    End Function

    ''' <summary>Writes the object to the file as XML and returns True; throws when it cannot be written.</summary>
    Public Shared Function SaveObject(ByVal FileName As String, ByVal Value As Object) As Boolean
        Dim serializer As New XmlSerializer(Value.GetType)
        Using writer As New IO.StreamWriter(FileName)
            serializer.Serialize(writer, Value)
        End Using
        Return True
    End Function

End Class
