' Reads a three-part text file on a background thread: plain upgrade notes, then encrypted
' key/value header lines, then data lines that each become a CFrame. Start launches the worker,
' which calls ReadProperties and then builds the frames, raising ReadLine per line and
' ParsingComplete per pass, all on the worker thread. If any frame reports a missing byte, every
' collected result is cleared and the file is read again, up to three passes. The typed properties
' read and write the _Properties table filled from the header section.
Imports Objects

Public Class CParseTextFile
    Private _FileName As String
    Private _Thread As Threading.Thread
    Private _alData As ArrayList
    Private _rtbText As String
    Private _UpgradeInfo As String
    ''' <summary>
    ''' Header values keyed by upper-cased name; holds strings after ReadProperties, but the setters
    ''' store Integer, Boolean or Byte values as given.
    ''' </summary>
    Private _Properties As New Hashtable

#Region " Parsing file Events "

    Public Event ParsingComplete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ReadLine(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SetFileLength(ByVal intFileLength As Integer)

#End Region


#Region "Constructor"

    Private Sub New()
    End Sub

    Public Sub New(ByVal FileName As String)
        Me.New()
        _FileName = FileName
        _alData = New ArrayList
        _Thread = New Threading.Thread(AddressOf TryParseFile)
        ' A background thread does not keep the process alive, so closing the application ends a
        ' parse still in progress.
        _Thread.IsBackground = True
    End Sub

#End Region

#Region "Parse file"

    ''' <summary>
    ''' A Thread object cannot be restarted, so Start works once per instance; results are complete
    ''' only after the last ParsingComplete.
    ''' </summary>
    Public Sub Start()
        _Thread.Start()
    End Sub

    ''' <summary>
    ''' Repeats while a pass found a missing byte and attempts remain; three bad passes count
    ''' maxAttempts 3, 2, 1, 0 and stop with the state cleared.
    ''' </summary>
    Private Sub TryParseFile()
        Dim maxAttempts As Integer = 3
        Dim ok As Boolean
        Do
            ok = False
            ParseEncFile()
            For Each cf As CFrame In _alData
                ' Frame bytes are read 1-based from 1 to Count; the first Nothing marks the whole
                ' pass as bad.
                For c As Integer = 1 To cf.Count
                    Dim b As Object = cf.GetByte(c)
                    If b Is Nothing Then
                        ok = True
                        Exit For
                    End If
                Next
                If ok Then
                    'File was read but some of the data was incorrectly read
                    _alData.Clear()
                    ' ReadProperties uses Hashtable.Add, which would throw on the repeated keys of
                    ' a second pass; clearing the raw lines stops them being appended twice.
                    _Properties.Clear()
                    _UnparsedData.Clear()
                    _rtbText = Nothing
                    _UpgradeInfo = Nothing
                    maxAttempts -= 1
                    Exit For
                End If
            Next

        Loop While Not (maxAttempts = 0 Or Not ok)
    End Sub

#End Region


    Private _UnparsedData As New System.Collections.Specialized.StringCollection

    Public Sub ReadProperties()
        Dim s As New IO.StreamReader(_FileName)
        Try

            Dim line As String = s.ReadLine
            Dim key As String = "HglajdD213"

            'Upgrade information
            While line IsNot Nothing AndAlso line <> "»»»»"
                If line <> String.Empty Then
                    _UpgradeInfo += line
                End If
                line = s.ReadLine
            End While

            line = s.ReadLine
            While line IsNot Nothing AndAlso line <> "»»»»"
                If line <> String.Empty Then
                    ' Only decrypted lines starting with » are kept; key and value are trimmed of
                    ' spaces, » and double quotes, so »ProductCode: "X1" gives key PRODUCTCODE and
                    ' value X1.
                    line = EncryptDecrypt.Decrypt(line, key)
                    If line.StartsWith("»") Then
                        ' Only text between the first and second colon becomes the value; a line
                        ' with no colon throws on parts(1), a repeated key throws from
                        ' Hashtable.Add, and both leave through the Finally.
                        Dim parts() As String = line.Split(CType(":", Char()))
                        _Properties.Add(parts(0).Trim(" "c, "»"c, """"c).ToUpper, parts(1).Trim(" "c, "»"c, """"c))
                    End If
                End If
                line = s.ReadLine
            End While

            line = s.ReadLine
            ' Third section: every remaining line, empty ones included, is kept with all
            ' semicolons removed.
            While line IsNot Nothing
                _UnparsedData.Add(line.Replace(";", ""))

                line = s.ReadLine
            End While

            ' Fires only when there is at least one data line, passing the number of lines that
            ' ParseEncFile will turn into frames.
            If _UnparsedData.Count > 0 Then
                RaiseEvent SetFileLength(_UnparsedData.Count)
            End If

        Finally
            s.Close()
            s = Nothing
        End Try

    End Sub

    Public ReadOnly Property GetUnparsedData() As System.Collections.Specialized.StringCollection
        Get
            Return _UnparsedData
        End Get
    End Property

    ''' <summary>
    ''' Calls ReadProperties itself, so each retry rereads the file from the start; frames, text and
    ''' ReadLine notifications follow the order of _UnparsedData.
    ''' </summary>
    Private Sub ParseEncFile()
        ReadProperties()
        Dim cf As CFrame
        Try
            For Each line As String In _UnparsedData

                ' Split on single spaces, so two adjacent spaces yield an empty field in the array
                ' passed to CFrame.
                cf = New CFrame(line.Split(CType(" ", Char())))
                _alData.Add(cf)
                _rtbText += line & vbNewLine
                RaiseEvent ReadLine(Me, New EventArgs)
            Next
        Catch ex As Exception
            Throw ex
        End Try
        RaiseEvent ParsingComplete(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Drops every character whose code is 0, e.g. "AB", a NUL, then "C" gives "ABC"; applied to
    ''' each header value read through the properties.
    ''' </summary>
    Private Function FormatString(ByVal InputString As String) As String
        Dim strOutput As String = String.Empty

        Dim chTemp As Char

        For Each chTemp In InputString
            If Not Asc(chTemp) = 0 Then
                strOutput = strOutput + chTemp
            End If
        Next

        'return our well formed string
        Return strOutput
    End Function

#Region "Properties"

    Public Property ProductCode() As String
        Get
            ' A missing key gives Nothing from the Hashtable, and VB compares Nothing equal to
            ' String.Empty, so absent and empty values both fall to the message.
            If _Properties("PRODUCTCODE") <> String.Empty Then
                Return FormatString(_Properties("PRODUCTCODE"))
            Else
                Return "No Product information found in file."
            End If
        End Get
        Set(ByVal value As String)
            ' Inserts the key when absent and overwrites it otherwise, so setting a property never
            ' fails on a duplicate.
            If Not _Properties.ContainsKey("PRODUCTCODE") Then
                _Properties.Add("PRODUCTCODE", value)
            Else
                _Properties("PRODUCTCODE") = value
            End If
        End Set
    End Property

    Public Property EEPROM() As String
        Get
            If _Properties("EEPROM") <> String.Empty Then
                Return FormatString(_Properties("EEPROM"))
            Else
                Return "No EEPROM information found in file."
            End If
        End Get
        Set(ByVal value As String)
            If Not _Properties.ContainsKey("EEPROM") Then
                _Properties.Add("EEPROM", value)
            Else
                _Properties("EEPROM") = value
            End If
        End Set
    End Property


    Public Property Processor() As String
        Get
            If _Properties("PROCESSOR") <> String.Empty Then
                Return FormatString(_Properties("PROCESSOR"))
            Else
                Return "No Processor information found in file."
            End If
        End Get
        Set(ByVal value As String)
            If Not _Properties.ContainsKey("PROCESSOR") Then
                _Properties.Add("PROCESSOR", value)
            Else
                _Properties("PROCESSOR") = value
            End If
        End Set
    End Property


    Public Property FirmwareVersion() As String
        Get
            If _Properties("FIRMWARE") <> String.Empty Then
                Return FormatString(_Properties("FIRMWARE"))
            Else
                Return "No firmware version found in file."
            End If
        End Get
        Set(ByVal value As String)
            If Not _Properties.ContainsKey("FIRMWARE") Then
                _Properties.Add("FIRMWARE", value)
            Else
                _Properties("FIRMWARE") = value
            End If
        End Set
    End Property

    Public Property HardwareVersion() As String
        Get
            If _Properties("HARDWARE") <> String.Empty Then
                Return FormatString(_Properties("HARDWARE"))
            Else
                Return "No hardware version found in file."
            End If
        End Get
        Set(ByVal value As String)
            If Not _Properties.ContainsKey("HARDWARE") Then
                _Properties.Add("HARDWARE", value)
            Else
                _Properties("HARDWARE") = value
            End If
        End Set
    End Property

    Public Property MinimumAddress() As Integer
        Get
            If CStr(_Properties("ADDRESSMIN")) <> String.Empty Then
                ' The cleaned string is converted to Integer implicitly, so non-numeric text
                ' throws InvalidCastException; the Nothing branch yields 0.
                Return FormatString(_Properties("ADDRESSMIN"))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If Not _Properties.ContainsKey("ADDRESSMIN") Then
                _Properties.Add("ADDRESSMIN", value)
            Else
                _Properties("ADDRESSMIN") = value
            End If
        End Set
    End Property

    Public Property MaximumAddress() As Integer
        Get
            If CStr(_Properties("ADDRESSMAX")) <> String.Empty Then
                Return FormatString(_Properties("ADDRESSMAX"))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Integer)
            If Not _Properties.ContainsKey("ADDRESSMAX") Then
                _Properties.Add("ADDRESSMAX", value)
            Else
                _Properties("ADDRESSMAX") = value
            End If
        End Set
    End Property

    Public Property PerformErase() As Boolean
        Get
            ' Stored text such as "True" or "False" is converted implicitly; with no key present
            ' the erase flag defaults to True.
            If CStr(_Properties("PERFORMERASE")) <> String.Empty Then
                Return FormatString(_Properties("PERFORMERASE"))
            Else
                Return True
            End If
        End Get
        Set(ByVal value As Boolean)
            If Not _Properties.ContainsKey("PERFORMERASE") Then
                _Properties.Add("PERFORMERASE", value)
            Else
                _Properties("PERFORMERASE") = value
            End If
        End Set
    End Property

    Public Property Voltage() As Byte
        Get
            If CStr(_Properties("VOLTAGE")) <> String.Empty Then
                Return FormatString(_Properties("VOLTAGE"))
            Else
                Return 50 'Return default voltage 5V
            End If
        End Get
        Set(ByVal value As Byte)
            If Not _Properties.ContainsKey("VOLTAGE") Then
                _Properties.Add("VOLTAGE", value)
            Else
                _Properties("VOLTAGE") = value
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            If _Properties("DESCRIPTION") <> String.Empty Then
                Return FormatString(_Properties("DESCRIPTION"))
            Else
                Return "No description provided"
            End If
        End Get
        Set(ByVal value As String)
            If Not _Properties.ContainsKey("DESCRIPTION") Then
                _Properties.Add("DESCRIPTION", value)
            Else
                _Properties("DESCRIPTION") = value
            End If
        End Set
    End Property
#End Region

    Public ReadOnly Property GetUpgradeInfo() As String
        Get
            Return _UpgradeInfo
        End Get
    End Property

    Public ReadOnly Property GetText() As String
        Get
            Return _rtbText
        End Get
    End Property

    ''' <summary>
    ''' One CFrame per data line; it is filled and possibly cleared by the worker, so reading it
    ''' before ParsingComplete can show a partial list.
    ''' </summary>
    Public ReadOnly Property GetArrayList() As ArrayList
        Get
            Return _alData
        End Get
    End Property

End Class
