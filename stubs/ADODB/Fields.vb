' Stand-in for the ADODB COM library (ADO): Fields and Field of a recordset's current row.
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' This stub's Field has only Name, Type and Value. ADO's Field also has DefinedSize, ActualSize,
''' Precision, NumericScale, Attributes and OriginalValue.
''' </summary>
Public Class Field
    Private ReadOnly _Recordset As RecordsetClass
    Private ReadOnly _Index As Integer

    Friend Sub New(ByVal recordset As RecordsetClass, ByVal index As Integer)
        _Recordset = recordset
        _Index = index
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _Recordset.Columns(_Index).Name
        End Get
    End Property

    Public ReadOnly Property Type As DataTypeEnum
        Get
            Return _Recordset.Columns(_Index).AdoType
        End Get
    End Property

    ''' <summary>NULL is DBNull.Value; reading or writing needs a current row.</summary>
    Public Property Value As Object
        Get
            Return _Recordset.CurrentRow.Values(_Index)
        End Get
        Set(ByVal value As Object)
            _Recordset.SetValue(_Index, value)
        End Set
    End Property

    ''' <summary>ADO's type for a provider's type name (or, failing that, its .NET type).</summary>
    Friend Shared Function AdoTypeOf(ByVal typeName As String, ByVal type As System.Type) As DataTypeEnum
        Select Case typeName.ToUpperInvariant.Split("("c)(0).Trim
            Case "VARCHAR", "VARSTRING", "NVARCHAR" : Return DataTypeEnum.adVarChar
            Case "CHAR", "STRING", "NCHAR" : Return DataTypeEnum.adChar
            Case "TEXT", "TINYTEXT", "MEDIUMTEXT", "LONGTEXT", "BLOB SUB_TYPE 1" : Return DataTypeEnum.adLongVarChar
            Case "INT", "INTEGER", "MEDIUMINT", "INT UNSIGNED", "MEDIUMINT UNSIGNED" : Return DataTypeEnum.adInteger
            Case "BIGINT", "BIGINT UNSIGNED" : Return DataTypeEnum.adBigInt
            Case "SMALLINT", "SMALLINT UNSIGNED", "YEAR" : Return DataTypeEnum.adSmallInt
            Case "TINYINT", "TINYINT UNSIGNED" : Return DataTypeEnum.adTinyInt
            Case "DATETIME", "TIMESTAMP" : Return DataTypeEnum.adDBTimeStamp
            Case "DATE" : Return DataTypeEnum.adDBDate
            Case "TIME" : Return DataTypeEnum.adDBTime
            Case "FLOAT" : Return DataTypeEnum.adSingle
            Case "DOUBLE", "DOUBLE PRECISION", "REAL" : Return DataTypeEnum.adDouble
            Case "DECIMAL", "NUMERIC", "NEWDECIMAL" : Return DataTypeEnum.adNumeric
            Case "BIT", "BOOL", "BOOLEAN" : Return DataTypeEnum.adBoolean
        End Select
        Select Case System.Type.GetTypeCode(type)
            Case TypeCode.String : Return DataTypeEnum.adVarChar
            Case TypeCode.Int16, TypeCode.UInt16 : Return DataTypeEnum.adSmallInt
            Case TypeCode.Int32, TypeCode.UInt32 : Return DataTypeEnum.adInteger
            Case TypeCode.Int64, TypeCode.UInt64 : Return DataTypeEnum.adBigInt
            Case TypeCode.Byte, TypeCode.SByte : Return DataTypeEnum.adTinyInt
            Case TypeCode.DateTime : Return DataTypeEnum.adDBTimeStamp
            Case TypeCode.Double : Return DataTypeEnum.adDouble
            Case TypeCode.Single : Return DataTypeEnum.adSingle
            Case TypeCode.Decimal : Return DataTypeEnum.adNumeric
            Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
        End Select
        If type Is GetType(TimeSpan) Then Return DataTypeEnum.adDBTime
        Return DataTypeEnum.adVarChar
    End Function

    ''' <summary>A value as the database takes it for a column of the given ADO type.</summary>
    Friend Shared Function ToDatabase(ByVal value As Object, ByVal type As DataTypeEnum) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
        Try
            Select Case type
                Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTimeStamp
                    If TypeOf value Is String Then Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
                Case DataTypeEnum.adDBTime
                    If TypeOf value Is String Then Return TimeSpan.Parse(CStr(value), CultureInfo.InvariantCulture)
                    If TypeOf value Is Date Then Return CDate(value).TimeOfDay
                Case DataTypeEnum.adChar, DataTypeEnum.adVarChar, DataTypeEnum.adLongVarChar
                    If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
                Case DataTypeEnum.adInteger, DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt
                    If TypeOf value Is String OrElse TypeOf value Is Boolean Then Return CInt(value)
                Case DataTypeEnum.adBigInt
                    If TypeOf value Is String Then Return CLng(value)
            End Select
        Catch ex As Exception
            Throw New COMException("Multiple-step operation generated errors: " & ex.Message, &H80040E21)
        End Try
        If TypeOf value Is [Enum] Then Return Convert.ChangeType(value, [Enum].GetUnderlyingType(value.GetType))
        Return value
    End Function
End Class

''' <summary>
''' ADO's Fields collection also has Append, Delete and Refresh. This stub only counts, indexes and
''' enumerates the recordset's columns.
''' </summary>
Public Class Fields
    Implements IEnumerable

    Private ReadOnly _Recordset As RecordsetClass

    Friend Sub New(ByVal recordset As RecordsetClass)
        _Recordset = recordset
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _Recordset.Columns.Count
        End Get
    End Property

    ''' <summary>By ordinal or by name, ignoring case.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim name As String = CStr(Index)
                Dim found As Integer = _Recordset.Columns.FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
                If found < 0 Then Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name, &H800A0CC1)
                Return New Field(_Recordset, found)
            End If
            Dim ordinal As Integer = CInt(Index)
            If ordinal < 0 OrElse ordinal >= Count Then Throw New COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", &H800A0CC1)
            Return New Field(_Recordset, ordinal)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, Count).Select(Function(i) New Field(_Recordset, i)).GetEnumerator
    End Function
End Class
