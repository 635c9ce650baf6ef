' Stand-in for the ADODB COM library (ADO): a client-side recordset. Open loads the query's rows and
' field types; AddNew/Update write rows back as INSERT or UPDATE on the query's table (keyed by its
' primary key, else by all the row's original values); Save/Open through a Stream keep it as XML.
Imports System.Data.Common
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Imitates ADO's Recordset as a client-side copy: Open runs the query and reads all its rows at
''' once, keeping each row's values beside a clone of what was read. Edits go through SetValue.
''' Update, or a MoveNext or AddNew away from an edited row, compares the values with that clone to
''' build the statement and then makes the clone match again. Save and a Stream-sourced Open use
''' this class's own XML layout.
''' </summary>
Public Class RecordsetClass
    Friend Class Column
        Public Name As String
        Public BaseName As String
        Public AdoType As DataTypeEnum
        Public IsKey As Boolean
    End Class

    Friend Class Row
        Public Values As Object()
        Public Original As Object()
        Public IsNew As Boolean
        Public IsChanged As Boolean
    End Class

    Friend Columns As New List(Of Column)
    Private _Rows As New List(Of Row)
    Private _Position As Integer
    Private _Table As String
    Private _State As Integer = ObjectStateEnum.adStateClosed

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
    Public Property LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly
    Public Property ActiveConnection As Object
    ''' <summary>SQL text or a Command.</summary>
    Public Property Source As Object

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' This always gives the number of loaded rows, whereas ADO gives -1 for a forward-only server
    ''' cursor, which is the default here.
    ''' </summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            CheckOpen()
            Return _Rows.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            CheckOpen()
            Return _Position >= _Rows.Count
        End Get
    End Property

    ''' <summary>The current record's status: adRecOK, adRecNew or adRecModified.</summary>
    Public ReadOnly Property Status As Integer
        Get
            Dim row As Row = CurrentRow
            If row.IsNew Then Return RecordStatusEnum.adRecNew
            If row.IsChanged Then Return RecordStatusEnum.adRecModified
            Return RecordStatusEnum.adRecOK
        End Get
    End Property

    Private Sub CheckOpen()
        If _State <> ObjectStateEnum.adStateOpen Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
    End Sub

    Friend ReadOnly Property CurrentRow As Row
        Get
            CheckOpen()
            If _Position < 0 OrElse _Position >= _Rows.Count Then Throw New COMException("Either BOF or EOF is True, or the current record has been deleted.", &H800A0BCD)
            Return _Rows(_Position)
        End Get
    End Property

    Friend Sub SetValue(ByVal index As Integer, ByVal value As Object)
        Dim row As Row = CurrentRow
        row.Values(index) = If(value, DBNull.Value)
        row.IsChanged = True
    End Sub

    ''' <summary>
    ''' Opens from SQL text or a Command (on ActiveConnection or the connection given), or from a
    ''' Stream holding a saved recordset.
    ''' </summary>
    Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
        If _State = ObjectStateEnum.adStateOpen Then Throw New COMException("Operation is not allowed when the object is open.", &H800A0E79)
        If Source IsNot Nothing Then Me.Source = Source
        If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
        If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
        If LockType <> LockTypeEnum.adLockUnspecified Then Me.LockType = LockType
        If TypeOf Me.Source Is Stream Then
            Load(XElement.Parse(CType(Me.Source, Stream).ReadText()))
            Return
        End If
        Dim sql As String
        Dim values As List(Of Object) = Nothing
        Dim connection As Connection
        If TypeOf Me.Source Is Command Then
            Dim command As Command = CType(Me.Source, Command)
            sql = command.CommandText
            values = command.Values()
            connection = TryCast(If(Me.ActiveConnection, command.ActiveConnection), Connection)
        Else
            sql = CStr(Me.Source)
            connection = TryCast(Me.ActiveConnection, Connection)
        End If
        If connection Is Nothing Then Throw New COMException("The connection cannot be used to perform this operation. It is either closed or invalid in this context.", &H800A0E7D)
        Dim loadedColumns As New List(Of Column)
        Dim rows As New List(Of Row)
        Using db = connection.Borrow()
            Using command = Provider.CreateCommand(db, sql, values)
                Try
                    Using reader = command.ExecuteReader()
                        Dim schema As DataTable = reader.GetSchemaTable()
                        For i As Integer = 0 To reader.FieldCount - 1
                            Dim info As DataRow = If(schema IsNot Nothing AndAlso i < schema.Rows.Count, schema.Rows(i), Nothing)
                            loadedColumns.Add(New Column With {
                                .Name = reader.GetName(i),
                                .BaseName = SchemaText(info, "BaseColumnName"),
                                .AdoType = Field.AdoTypeOf(reader.GetDataTypeName(i), reader.GetFieldType(i)),
                                .IsKey = info IsNot Nothing AndAlso schema.Columns.Contains("IsKey") AndAlso info("IsKey") IsNot DBNull.Value AndAlso CBool(info("IsKey"))})
                        Next
                        _Table = TableOf(schema, sql)
                        While reader.Read()
                            Dim rowValues(reader.FieldCount - 1) As Object
                            reader.GetValues(rowValues)
                            For i As Integer = 0 To rowValues.Length - 1
                                ' ADO gives a time of day as a date on 30 December 1899.
                                If TypeOf rowValues(i) Is TimeSpan Then rowValues(i) = New Date(1899, 12, 30).Add(CType(rowValues(i), TimeSpan))
                            Next
                            rows.Add(New Row With {.Values = rowValues, .Original = CType(rowValues.Clone, Object())})
                        End While
                    End Using
                Catch ex As Exception
                    Throw Provider.AsComException(ex)
                End Try
            End Using
        End Using
        Columns = loadedColumns
        _Rows = rows
        _Position = 0
        _State = ObjectStateEnum.adStateOpen
    End Sub

    Private Shared Function SchemaText(ByVal info As DataRow, ByVal column As String) As String
        If info Is Nothing OrElse Not info.Table.Columns.Contains(column) OrElse info(column) Is DBNull.Value Then Return ""
        Return CStr(info(column)).Trim
    End Function

    ''' <summary>The one table the query reads: from the provider's schema, else the SQL's "from".</summary>
    Private Shared Function TableOf(ByVal schema As DataTable, ByVal sql As String) As String
        If schema IsNot Nothing AndAlso schema.Columns.Contains("BaseTableName") Then
            Dim names = schema.Rows.Cast(Of DataRow).Select(Function(r) SchemaText(r, "BaseTableName")).Where(Function(n) n <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList
            If names.Count = 1 Then Return names(0)
            If names.Count > 1 Then Return Nothing
        End If
        Dim match As Match = Regex.Match(sql, "\bfrom\s+([\w$]+)(\s*$|\s+where\b|\s+order\b|\s+group\b)", RegexOptions.IgnoreCase)
        Return If(match.Success, match.Groups(1).Value, Nothing)
    End Function

    Public Sub MoveNext()
        CheckOpen()
        If _Position >= _Rows.Count Then Throw New COMException("Either BOF or EOF is True, or the current record has been deleted.", &H800A0BCD)
        If _Rows(_Position).IsChanged Then Update()
        _Position += 1
    End Sub

    ''' <summary>
    ''' Unlike MoveNext, this does not write a pending edit first, as ADO does when leaving an
    ''' edited record.
    ''' </summary>
    Public Sub MoveFirst()
        CheckOpen()
        _Position = 0
    End Sub

    Public Sub Close()
        CheckOpen()
        _State = ObjectStateEnum.adStateClosed
        _Rows.Clear()
    End Sub

    ''' <summary>Adds an empty row and makes it current; Update writes it. As in ADO, a pending edit or new row is written first.</summary>
    Public Sub AddNew()
        CheckOpen()
        If _Position < _Rows.Count AndAlso _Rows(_Position).IsChanged Then Update()
        Dim values(Columns.Count - 1) As Object
        For i As Integer = 0 To values.Length - 1
            values(i) = DBNull.Value
        Next
        _Rows.Add(New Row With {.Values = values, .Original = CType(values.Clone, Object()), .IsNew = True})
        _Position = _Rows.Count - 1
    End Sub

    ''' <summary>Writes the current row: INSERT for a new row, UPDATE of the changed columns otherwise.</summary>
    Public Sub Update()
        Dim row As Row = CurrentRow
        If Not row.IsNew AndAlso Not row.IsChanged Then Return
        If String.IsNullOrEmpty(_Table) Then Throw New COMException("Insufficient base table information for updating or refreshing.", &H80004005)
        Dim connection As Connection = TryCast(ActiveConnection, Connection)
        If connection Is Nothing Then Throw New COMException("The connection cannot be used to perform this operation.", &H800A0E7D)
        Dim values As New List(Of Object)
        Dim sql As String
        Dim written = Enumerable.Range(0, Columns.Count).Where(Function(i) Columns(i).BaseName <> "" OrElse _Table IsNot Nothing).ToList
        Dim changed = written.Where(Function(i) Not Object.Equals(row.Values(i), row.Original(i))).ToList
        ' A key column left out of a new row is filled by the database; its value is read back.
        Dim generated As Integer = -1
        If row.IsNew Then
            If changed.Count = 0 Then Throw New COMException("No values were given for the new row.", &H80004005)
            generated = written.Where(Function(i) Columns(i).IsKey AndAlso Not changed.Contains(i)).DefaultIfEmpty(-1).First
            sql = "insert into " & _Table & " (" & String.Join(", ", changed.Select(Function(i) ColumnName(i))) & ") values (" & String.Join(", ", changed.Select(Function(i) "?")) & ")"
            values.AddRange(changed.Select(Function(i) Field.ToDatabase(row.Values(i), Columns(i).AdoType)))
        Else
            If changed.Count = 0 Then
                row.IsChanged = False
                Return
            End If
            sql = "update " & _Table & " set " & String.Join(", ", changed.Select(Function(i) ColumnName(i) & " = ?"))
            values.AddRange(changed.Select(Function(i) Field.ToDatabase(row.Values(i), Columns(i).AdoType)))
            Dim keys = written.Where(Function(i) Columns(i).IsKey).ToList
            If keys.Count = 0 Then keys = written
            Dim conditions As New List(Of String)
            For Each i As Integer In keys
                If row.Original(i) Is DBNull.Value Then
                    conditions.Add(ColumnName(i) & " is null")
                Else
                    conditions.Add(ColumnName(i) & " = ?")
                    values.Add(row.Original(i))
                End If
            Next
            sql &= " where " & String.Join(" and ", conditions)
        End If
        If generated >= 0 Then
            row.Values(generated) = If(connection.ExecuteInsert(sql, values, ColumnName(generated)), DBNull.Value)
        Else
            connection.ExecuteNonQuery(sql, values)
        End If
        row.Original = CType(row.Values.Clone, Object())
        row.IsNew = False
        row.IsChanged = False
    End Sub

    Private Function ColumnName(ByVal index As Integer) As String
        Return If(Columns(index).BaseName <> "", Columns(index).BaseName, Columns(index).Name)
    End Function

    ''' <summary>Writes the recordset (fields, table and rows) to the stream as XML text.</summary>
    Public Sub Save(ByVal Destination As Object, Optional ByVal PersistFormat As PersistFormatEnum = PersistFormatEnum.adPersistXML)
        CheckOpen()
        Dim xml As New XElement("recordset", New XAttribute("table", If(_Table, "")),
            New XElement("fields", Columns.Select(Function(c) New XElement("field", New XAttribute("name", c.Name), New XAttribute("base", c.BaseName), New XAttribute("type", CInt(c.AdoType)), New XAttribute("key", c.IsKey)))),
            New XElement("rows", _Rows.Select(Function(r) New XElement("row", r.Values.Select(Function(v) ValueElement(v))))))
        Dim stream As Stream = CType(Destination, Stream)
        stream.WriteText(xml.ToString)
        stream.Position = 0
    End Sub

    Private Shared Function ValueElement(ByVal value As Object) As XElement
        If value Is DBNull.Value Then Return New XElement("v", New XAttribute("null", True))
        If TypeOf value Is Date Then Return New XElement("v", New XAttribute("type", GetType(Date).FullName), CDate(value).ToString("o", CultureInfo.InvariantCulture))
        Return New XElement("v", New XAttribute("type", value.GetType.FullName), Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function ValueOf(ByVal element As XElement) As Object
        If element.Attribute("null") IsNot Nothing Then Return DBNull.Value
        Dim type As System.Type = System.Type.GetType(element.Attribute("type").Value)
        If type Is GetType(Date) Then Return Date.Parse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
        If type Is Nothing OrElse Not GetType(IConvertible).IsAssignableFrom(type) Then Return element.Value
        Return Convert.ChangeType(element.Value, type, CultureInfo.InvariantCulture)
    End Function

    Private Sub Load(ByVal xml As XElement)
        _Table = If(xml.Attribute("table").Value = "", Nothing, xml.Attribute("table").Value)
        Columns = xml.Element("fields").Elements("field").Select(Function(f) New Column With {
            .Name = f.Attribute("name").Value, .BaseName = f.Attribute("base").Value,
            .AdoType = CType(CInt(f.Attribute("type").Value), DataTypeEnum), .IsKey = CBool(f.Attribute("key").Value)}).ToList
        _Rows = xml.Element("rows").Elements("row").Select(Function(r)
                                                                 Dim values = r.Elements("v").Select(Function(v) ValueOf(v)).ToArray
                                                                 Return New Row With {.Values = values, .Original = CType(values.Clone, Object())}
                                                             End Function).ToList
        _Position = 0
        _State = ObjectStateEnum.adStateOpen
    End Sub
End Class
