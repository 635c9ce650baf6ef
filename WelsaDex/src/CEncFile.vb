''' <summary>
''' Holds product, memory-range, version, erase, voltage and descriptive header values plus a list
''' of text lines, and moves them to and from disk as XML through CXMLSerializer. Gzip is handled by
''' Objects.CGZip. Load reads into a separate instance and then copies each field into this one, so
''' the current object changes only when deserialization produced an object. Load and Save choose
''' gzip handling only by a case-insensitive ".gz" suffix. They then work on an uncompressed file of
''' the same name without that suffix, in the same directory.
''' </summary>
<System.Serializable()> _
Public Class CEncFile

    Private _ProductCode As String
    Private _EEPROM As String
    Private _Processor As String
    Private _FirmwareVersion As String
    Private _HardwareVersion As String
    Private _MinimumAddress As Integer
    Private _MaximumAddress As Integer

    Private _PerformErase As Boolean
    Private _Voltage As Byte
    Private _Description As String
    Private _ChangeLog As String

    ''' <summary>
    ''' Created eagerly so Data never returns Nothing on a new instance; the Data setter and Load
    ''' replace the list reference rather than filling it.
    ''' </summary>
    Private _EncData As New List(Of String)

    Public Property ProductCode() As String
        Get
            Return _ProductCode
        End Get
        Set(ByVal value As String)
            _ProductCode = value
        End Set
    End Property

    Public Property EEPROM() As String
        Get
            Return _EEPROM
        End Get
        Set(ByVal value As String)
            _EEPROM = value
        End Set
    End Property


    Public Property Processor() As String
        Get
            Return _Processor
        End Get
        Set(ByVal value As String)
            _Processor = value
        End Set
    End Property


    Public Property FirmwareVersion() As String
        Get
            Return _FirmwareVersion
        End Get
        Set(ByVal value As String)
            _FirmwareVersion = value
        End Set
    End Property

    Public Property HardwareVersion() As String
        Get
            Return _HardwareVersion
        End Get
        Set(ByVal value As String)
            _HardwareVersion = value
        End Set
    End Property

    Public Property MinimumAddress() As Integer
        Get
            Return _MinimumAddress
        End Get
        Set(ByVal value As Integer)
            _MinimumAddress = value
        End Set
    End Property

    Public Property MaximumAddress() As Integer
        Get
            Return _MaximumAddress
        End Get
        Set(ByVal value As Integer)
            _MaximumAddress = value
        End Set
    End Property

    Public Property PerformErase() As Boolean
        Get
            Return _PerformErase
        End Get
        Set(ByVal value As Boolean)
            _PerformErase = value
        End Set
    End Property

    Public Property Voltage() As Byte
        Get
            Return _Voltage
        End Get
        Set(ByVal value As Byte)
            _Voltage = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property ChangeLog() As String
        Get
            Return _ChangeLog
        End Get
        Set(ByVal value As String)
            _ChangeLog = value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the live list, so a caller that adds to it changes this object's content directly.
    ''' </summary>
    Public Property Data() As List(Of String)
        Get
            Return _EncData
        End Get
        Set(ByVal value As List(Of String))
            _EncData = value
        End Set
    End Property

    ''' <summary>
    ''' Exceptions are swallowed. On any failure the current values stay unchanged and the result
    ''' is False; True once the file was read.
    ''' </summary>
    Public Function Load(ByVal FileName As String) As Boolean

        ' Stays Nothing when decompression or deserialization throws, and the copy block below is
        ' then skipped.
        Dim encFile As CEncFile = Nothing
        Dim outputfilename As String
        Try
            If FileName.EndsWith(".gz", StringComparison.InvariantCultureIgnoreCase) Then

                outputfilename = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), IO.Path.GetFileNameWithoutExtension(FileName))
                Objects.CGZip.UncompressFile(FileName, outputfilename)
                encFile = CType(CXMLSerializer.GetObject(outputfilename, GetType(CEncFile)), CEncFile)
            Else
                encFile = CType(CXMLSerializer.GetObject(FileName, GetType(CEncFile)), CEncFile)
            End If
        Catch ex As Exception
        End Try
        ' Fields are copied one by one, so a property added to the class must also be copied here
        ' or Load keeps the old value for it.
        If encFile IsNot Nothing Then
            _ProductCode = encFile.ProductCode
            _EEPROM = encFile.EEPROM
            _Processor = encFile.Processor
            _FirmwareVersion = encFile.FirmwareVersion
            _HardwareVersion = encFile.HardwareVersion
            _MinimumAddress = encFile.MinimumAddress
            _MaximumAddress = encFile.MaximumAddress
            _PerformErase = encFile.PerformErase
            _Voltage = encFile.Voltage
            _Description = encFile.Description
            _ChangeLog = encFile.ChangeLog
            ' Takes over the deserialized list reference instead of copying its items; the
            ' temporary object is dropped right after.
            _EncData = encFile.Data
            encFile = Nothing
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns what CXMLSerializer.SaveObject reports; for a .gz path the plain XML is written
    ''' first under the name without the suffix, and only then is that path handed to
    ''' CGZip.CompressFile.
    ''' </summary>
    Public Function Save(ByVal FileName As String)

        If FileName.EndsWith(".gz", StringComparison.InvariantCultureIgnoreCase) Then
            Dim outputFileName As String = IO.Path.Combine(IO.Path.GetDirectoryName(FileName), IO.Path.GetFileNameWithoutExtension(FileName))
            ' The serializer result is converted with CInt here, while the plain branch returns it
            ' unconverted.
            Save = CInt(CXMLSerializer.SaveObject(outputFileName, Me))
            Objects.CGZip.CompressFile(outputFileName)

        Else
            Save = CXMLSerializer.SaveObject(FileName, Me)
        End If

    End Function

End Class
