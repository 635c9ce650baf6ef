' Stand-in for the ADODB COM library (ADO): Connection. It keeps the connection string; each
' statement borrows a pooled ADO.NET connection, so threads may share one Connection.
Imports System.Runtime.InteropServices

Public Class Connection
    Private _Provider As Provider
    Private _State As Integer = ObjectStateEnum.adStateClosed

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

    ''' <summary>0 closed, 1 open (ADO's ObjectStateEnum).</summary>
    Public ReadOnly Property State As Integer
        Get
            Return _State
        End Get
    End Property

    ''' <summary>Checks that the database answers; throws COMException when it does not.</summary>
    Public Sub Open(ByVal ConnectionString As String)
        If _State = ObjectStateEnum.adStateOpen Then Throw New COMException("Operation is not allowed when the object is open.", &H800A0E79)
        Dim provider As Provider = Provider.FromOdbc(ConnectionString)
        provider.Connect().Dispose()
        _Provider = provider
        _State = ObjectStateEnum.adStateOpen
    End Sub

    Public Sub Close()
        _State = ObjectStateEnum.adStateClosed
    End Sub

    Public Sub Execute(ByVal CommandText As String)
        ExecuteNonQuery(CommandText, Nothing)
    End Sub

    ''' <summary>Runs a statement that returns no rows, with the values for its ? in order.</summary>
    Friend Sub ExecuteNonQuery(ByVal CommandText As String, ByVal Values As IList(Of Object))
        Using db = Borrow()
            Using command = Provider.CreateCommand(db, CommandText, Values)
                Try
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    Throw Provider.AsComException(ex)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>Runs an INSERT and returns the value the database generated for Key, read on the same connection.</summary>
    Friend Function ExecuteInsert(ByVal CommandText As String, ByVal Values As IList(Of Object), ByVal Key As String) As Object
        Using db = Borrow()
            Dim mySql As Boolean = TypeOf db Is MySqlConnector.MySqlConnection
            Using command = Provider.CreateCommand(db, CommandText & If(mySql, "", " returning " & Key), Values)
                Try
                    If Not mySql Then Return command.ExecuteScalar()
                    command.ExecuteNonQuery()
                    Return CType(command, MySqlConnector.MySqlCommand).LastInsertedId
                Catch ex As Exception
                    Throw Provider.AsComException(ex)
                End Try
            End Using
        End Using
    End Function

    ''' <summary>A pooled ADO.NET connection for one operation; the connection must be open.</summary>
    Friend Function Borrow() As Common.DbConnection
        If _State <> ObjectStateEnum.adStateOpen Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
        Return _Provider.Connect()
    End Function
End Class
