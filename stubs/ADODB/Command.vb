' Stand-in for the ADODB COM library (ADO): Command with positional ? parameters.
Imports System.Runtime.InteropServices

Public Class Command
    Public Property ActiveConnection As Object
    Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
    Public Property CommandText As String = ""
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer, ByVal Value As Object) As Parameter
        Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
    End Function

    Friend Function Values() As List(Of Object)
        Return Parameters.Select(Function(p) Field.ToDatabase(p.Value, p.Type)).ToList
    End Function

    ''' <summary>
    ''' In this stub Execute returns nothing, unlike ADO, where it returns a Recordset. It also
    ''' ignores CommandType.
    ''' </summary>
    Public Sub Execute()
        Dim connection As Connection = TryCast(ActiveConnection, Connection)
        If connection Is Nothing Then Throw New COMException("The connection cannot be used to perform this operation.", &H800A0E7D)
        connection.ExecuteNonQuery(CommandText, Values())
    End Sub
End Class

Public Class Parameter
    Public Property Name As String
    Public Property Type As DataTypeEnum
    Public Property Direction As ParameterDirectionEnum
    Public Property Size As Integer
    Public Property Value As Object
End Class

Public Class Parameters
    Inherits List(Of Parameter)

    Public Sub Append(ByVal Item As Parameter)
        Add(Item)
    End Sub
End Class
