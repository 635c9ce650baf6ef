Option Strict On
Option Explicit On 

Imports ADODB
''' <summary>
''' ADO recordset wrapper. Reads fall back to typed defaults on empty or null data, and it
''' serializes as its ADO XML text.
''' </summary>
<Serializable()> _
Public Class CRecordSet
    Inherits ADODB.RecordsetClass
    Implements System.Runtime.Serialization.ISerializable

#Region "Serialisation"

    ''' <summary>
    ''' Deserialization reopens the recordset from the XML text that GetObjectData stored under
    ''' "data".
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New()
        Dim strm As New ADODB.Stream
        strm.Open()
        strm.WriteText(info.GetString("data"))
        strm.Position = 0
        MyBase.Open(strm)
    End Sub
    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("data", Me.ToString)
    End Sub

    Public Overrides Function ToString() As String
        Dim strm As ADODB.Stream
        strm = New ADODB.Stream
        Me.Save(strm, ADODB.PersistFormatEnum.adPersistXML) 'Problem loading if adPersistXML version # is changed
        Return strm.ReadText
    End Function

    Protected Overloads Sub Open(ByVal stm As ADODB.Stream)
        MyBase.Open(stm)
    End Sub

    ''' <summary>
    ''' Inverse of ToString. Nothing or an empty string gives Nothing rather than an empty
    ''' recordset.
    ''' </summary>
    Public Shared Function StringToRs(ByVal s As String) As CRecordSet
        If Not s Is Nothing AndAlso s <> String.Empty Then
            Dim strm As ADODB.Stream
            Dim rs As CRecordSet
            strm = New ADODB.Stream
            rs = New CRecordSet
            strm.Open()
            strm.WriteText(s)
            ' Rewinds the stream so Open reads the text from its start.
            strm.Position = 0
            rs.Open(strm)
            Return rs
        Else
            Return Nothing
        End If
    End Function

#End Region

    ''' <summary>
    ''' A null with no default gives a value by field type: adVarChar "&lt;null&gt;", adChar "",
    ''' integers 0, dates New Date(0). Any error is logged with the index and default, then
    ''' rethrown.
    ''' </summary>
    Default Property FieldValue(ByVal Index As Object, Optional ByVal DefaultValue As Object = Nothing) As Object
        Get
            '*
            '* Get the field value
            '*
            'Checks the value of a field. If null, the default value will be returned
            'Checks the data type of said field
            'Then returns the default value - So if you pass "" or 0 back
            'you know that it was passed in, not that it was not there ;)
            Try
                ' This is the shadowed RecordCount, so a failure to count rows also takes the
                ' default path.
                If RecordCount() = 0 OrElse Fields(Index).Value Is DBNull.Value Then
                    Dim T As ADODB.DataTypeEnum
                    T = Fields(Index).Type
                    Select Case T
                        Case ADODB.DataTypeEnum.adVarChar  'ACCESS!
                            If DefaultValue Is Nothing Then
                                Return "<null>"
                            Else
                                Return DefaultValue.ToString
                            End If
                        Case ADODB.DataTypeEnum.adChar 'Firebird!
                            If DefaultValue Is Nothing Then
                                Return ""
                            Else
                                Return DefaultValue.ToString
                            End If
                        Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adSmallInt
                            If DefaultValue Is Nothing Then
                                Return 0
                            Else
                                Return ((DefaultValue))
                            End If
                        Case ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate
                            If DefaultValue Is Nothing Then
                                Return New Date(0)
                            Else
                                Return ((DefaultValue))
                            End If
                        Case Else
                            If DefaultValue Is Nothing Then
                                Return ""
                            Else
                                Return (DefaultValue)
                            End If

                    End Select
                Else
                    Return Fields(Index).Value
                End If
            Catch ex As Exception
                Singletons.CErrorManager.WriteToFile("Index=" & Index.ToString & " » DefaultValue=" & Convert.ToString(DefaultValue) & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, "c:\DebuggingOutput.txt")
                Throw ex
            End Try
            '* End Get
        End Get
        Set(ByVal Value As Object)
            '*
            '* Set the field value
            '*
            Try
                Fields(Index).Value = Value
            Catch ex As Exception
                Throw ex
            End Try
            '* End Set
        End Set
    End Property

    ''' <summary>
    ''' Open errors are not rethrown. They go to ConnectionLost, and a successful open calls
    ''' ConnectionOK, so callers cannot rely on an exception to detect failure.
    ''' </summary>
    Overloads Sub Open(ByVal Source As [Object], Optional ByVal ActiveConnection As [Object] = Nothing, Optional ByVal CursorType As ADODB.CursorTypeEnum = ADODB.CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As ADODB.LockTypeEnum = ADODB.LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
        '*
        '* Open the recordset
        '*
        Try
            MyBase.Open(Source, ActiveConnection, CursorType, LockType, Options)
            CDatabaseManager.GetInstance.ConnectionOK()
        Catch ex As Exception
            CDatabaseManager.GetInstance.ConnectionLost(ex)
        End Try
        '* End Open
    End Sub


    'If the connection is still active, a simple call should succeed
    'and Status will initially be adRecRowOK. If MoveNext moves to the
    'end of the recordset, adRecEOF will be added to the Status. If
    'the connection is closed, or broke and a field value is requested,
    'the Status will be adRecFieldChanged.
    Overloads Sub Open()
        Try
            MyBase.Open()
            CDatabaseManager.GetInstance.ConnectionOK()
        Catch ex As Exception
            CDatabaseManager.GetInstance.ConnectionLost(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shadows the base so a failing call, e.g. on a closed recordset, reads as 0 rows.
    ''' </summary>
    Shadows Function RecordCount() As Integer

        Try
            Return MyBase.RecordCount()
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Overloads ReadOnly Property Status() As Integer
        Get
            '*
            'Return the status of the recordset
            'If 0 then no errors
            'If 2 then the end of the recordset was reached
            'If 16 then the connection may be lost
            '*
            Try
                ' A failing call reads as 0, the same as a normal status.
                Return (MyBase.Status)
            Catch ex As Exception
                Return 0
            End Try
            '* End Get
        End Get
    End Property
    Overloads ReadOnly Property EOF() As Boolean
        Get
            'Use this instead of recordset.eof
            Try
                ' A failing call reads as False, meaning not at end.
                Return MyBase.EOF
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Overloads Sub Close()
        '*
        '* Close a open recordset
        '*
        Try
            ' Errors on close are swallowed, so Finally blocks can always call Close.
            MyBase.Close()
        Catch ex As Exception
        End Try
        '* End Close
    End Sub

    ''' <summary>
    ''' Unlike the other wrappers, errors here reach the caller.
    ''' </summary>
    Overloads Sub MoveNext()
        '*
        'Move to the next record in the recordset.
        '*
        MyBase.MoveNext()
        '* End MoveNext
    End Sub

End Class
