''' <summary>
''' Reads and writes the value attribute of a named element under /Details/mySettings in an XML
''' settings file, loading the whole file on each call and saving it back after a successful write.
''' </summary>
Public Class CXML

    Public Shared Function readXMLValue(ByVal filePath As String, ByVal key As String) As String
        Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim node As System.Xml.XmlNode

        ' With no resolver, external resources that the document references are not fetched while
        ' loading.
        doc.XmlResolver = Nothing
        doc.Load(filePath)
        ' The key is appended to the path, so the key Port selects /Details/mySettings/Port. A
        ' missing element gives "", but load errors propagate to the caller.
        node = doc.DocumentElement.SelectSingleNode("/Details/mySettings/" & key)

        If Not node Is Nothing Then
            Return (node.Attributes.GetNamedItem("value").Value)
        Else
            Return ""
        End If
    End Function

    Public Shared Function writeXMLValue(ByVal filePath As String, ByVal key As String, ByVal NewValue As String) As Boolean
        Try
            Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()

            doc.XmlResolver = Nothing
            doc.Load(filePath)

            Dim node As System.Xml.XmlElement = CType(doc.DocumentElement.SelectSingleNode("/Details/mySettings/" & key), System.Xml.XmlElement)
            If Not node Is Nothing Then
                node.Attributes.GetNamedItem("value").Value = NewValue
                doc.Save(filePath)
                writeXMLValue = True
            Else
                writeXMLValue = False
            End If
        Catch ex As Exception
            ' Any failure, including a load error or a missing value attribute, returns False
            ' without saving.
            Return False
        End Try

    End Function
End Class
