' Stand-in for the ADODB COM library (ADO): reads the ODBC-style connection strings the code builds
' and hands on to an ADO.NET provider chosen by DRIVER (MySQL: MySqlConnector; Firebird:
' FirebirdSql.Data.FirebirdClient). Provider errors come out as COMException, as ADO's do.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Text

Friend Class Provider
    Public ReadOnly Factory As DbProviderFactory
    Public ReadOnly ConnectionString As String

    Private Sub New(ByVal factory As DbProviderFactory, ByVal connectionString As String)
        Me.Factory = factory
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>Parses "KEY=value;KEY={value};..." into a case-insensitive table.</summary>
    Private Shared Function ParseOdbc(ByVal odbc As String) As Dictionary(Of String, String)
        Dim parts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Every semicolon splits the string here, so unlike ODBC, a braced value that holds a
        ' semicolon is cut apart; braces are only trimmed from the value's ends.
        For Each piece As String In odbc.Split(";"c)
            Dim equals As Integer = piece.IndexOf("="c)
            If equals > 0 Then parts(piece.Substring(0, equals).Trim) = piece.Substring(equals + 1).Trim.Trim("{"c, "}"c)
        Next
        Return parts
    End Function

    Private Shared Function Part(ByVal parts As Dictionary(Of String, String), ByVal key As String, Optional ByVal fallback As String = "") As String
        Dim value As String = Nothing
        If parts.TryGetValue(key, value) Then Return value
        Return fallback
    End Function

    Public Shared Function FromOdbc(ByVal odbc As String) As Provider
        Dim parts As Dictionary(Of String, String) = ParseOdbc(If(odbc, ""))
        Dim driver As String = Part(parts, "DRIVER")
        If driver.IndexOf("MySQL", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim builder As New MySqlConnector.MySqlConnectionStringBuilder With {
                .Server = Part(parts, "SERVER", "localhost"),
                .Database = Part(parts, "DATABASE"),
                .UserID = Part(parts, "UID"),
                .Password = Part(parts, "PWD"),
                .TreatTinyAsBoolean = False,
                .ConvertZeroDateTime = True,
                .SslMode = MySqlConnector.MySqlSslMode.None,
                .AllowPublicKeyRetrieval = True}
            If Part(parts, "PORT") <> "" Then builder.Port = CUInt(Part(parts, "PORT"))
            Return New Provider(MySqlConnector.MySqlConnectorFactory.Instance, builder.ConnectionString)
        ElseIf driver.IndexOf("Firebird", StringComparison.OrdinalIgnoreCase) >= 0 OrElse driver.IndexOf("InterBase", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' DBNAME is "server:path" or a bare path; a one-letter prefix is a drive, not a server.
            Dim dbName As String = Part(parts, "DBNAME")
            Dim server As String = "localhost"
            Dim colon As Integer = dbName.IndexOf(":"c)
            If colon > 1 Then
                server = dbName.Substring(0, colon)
                dbName = dbName.Substring(colon + 1)
            End If
            Dim builder As New FirebirdSql.Data.FirebirdClient.FbConnectionStringBuilder With {
                .DataSource = server,
                .Database = dbName,
                .UserID = Part(parts, "UID"),
                .Password = Part(parts, "PWD")}
            Return New Provider(FirebirdSql.Data.FirebirdClient.FirebirdClientFactory.Instance, builder.ConnectionString)
        End If
        ' Only DRIVER names containing MySQL, Firebird or InterBase are known here, and any other
        ' driver gets this error, whereas ADO through ODBC would use whatever driver is installed
        ' under that name.
        Throw New COMException("Data source name not found and no default driver specified: " & driver, &H80004005)
    End Function

    ''' <summary>An open ADO.NET connection from the provider's pool.</summary>
    Public Function Connect() As DbConnection
        Dim connection As DbConnection = Factory.CreateConnection()
        connection.ConnectionString = ConnectionString
        Try
            connection.Open()
        Catch ex As Exception
            connection.Dispose()
            Throw AsComException(ex)
        End Try
        Return connection
    End Function

    ''' <summary>A command on the connection; each ? outside quotes becomes the named parameter @pN.</summary>
    Public Shared Function CreateCommand(ByVal connection As DbConnection, ByVal sql As String, ByVal values As IList(Of Object)) As DbCommand
        Dim command As DbCommand = connection.CreateCommand()
        Dim text As New StringBuilder
        Dim quote As Char = Nothing
        Dim index As Integer = 0
        For Each c As Char In sql
            If quote <> Nothing Then
                If c = quote Then quote = Nothing
                text.Append(c)
            ElseIf c = "'"c OrElse c = """"c OrElse c = "`"c Then
                quote = c
                text.Append(c)
            ElseIf c = "?"c AndAlso values IsNot Nothing AndAlso index < values.Count Then
                text.Append("@p" & index)
                index += 1
            Else
                text.Append(c)
            End If
        Next
        command.CommandText = text.ToString
        If values IsNot Nothing Then
            For i As Integer = 0 To values.Count - 1
                Dim parameter As DbParameter = command.CreateParameter()
                parameter.ParameterName = "@p" & i
                parameter.Value = If(values(i), DBNull.Value)
                command.Parameters.Add(parameter)
            Next
        End If
        Return command
    End Function

    Public Shared Function AsComException(ByVal ex As Exception) As Exception
        If TypeOf ex Is COMException Then Return ex
        Return New COMException(ex.Message, ex)
    End Function
End Class
