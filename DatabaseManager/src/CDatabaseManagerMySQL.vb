' Supplies the MySQL forms of the database manager's connection string, field concatenation,
' column lookup and column renaming. FieldExists reads the Field column of the DESCRIBE result
' that getTableSchema1 returns.
Option Strict On
Option Explicit On 

<Serializable()> _
Public Class CDatabaseManagerMySQL
    Inherits CDatabaseManager

#Region "Construction"

    ''' <summary>
    ''' Server and database are fixed here. The user and password come from the DB_User and
    ''' DB_Password registry settings, root with no password when they are not set.
    ''' </summary>
    Protected Overrides Function getConstructionString() As String
        Dim strCString As String
        Dim strDBUser As String = Singletons.CSettingsManager.GetRegistrySetting("Database", "DB_User", "root", "")
        Dim strDBPassword As String = Singletons.CSettingsManager.GetRegistrySetting("Database", "DB_Password", "", "")
        Dim strDBName As String = "tanda"
        Dim strDBServer As String = "tanda"

        'DRIVER={MySQL ODBC 3.51 Driver};SERVER=localhost;DATABASE=mydatabasename;UID=mein_user_name;PWD=mein_password;OPTION=3;
        strCString = "DRIVER={MySQL ODBC 3.51 Driver};SERVER=" & strDBServer & _
                        ";DATABASE=" & strDBName & ";" & _
                        "UID=" & strDBUser & _
                        ";PWD=" & strDBPassword & ";OPTION=3"

        Return strCString

    End Function

#End Region

    ''' <summary>
    ''' Builds a concat() call, e.g. separator '-' and fields A, B give concat(A, '-', B). An empty
    ''' field array throws on Fields(0).
    ''' </summary>
    Public Overrides Function Concat(ByVal strSeparator As String, ByVal ParamArray Fields() As String) As String
        Dim result As String = "concat("
        Dim i As Integer
        For i = Fields.GetLowerBound(0) To Fields.GetUpperBound(0) - 1
            result &= Fields(i) & ", '" & strSeparator & "', "
        Next
        result &= Fields(i) & ")"
        Return result
    End Function

    Public Overrides Function getTableSchema1(ByVal TableName As String) As CRecordSet

        'MySQL version
        Dim RS As CRecordSet = GetRecordSet()
        ' Backticks in the name are doubled so that it stays one quoted identifier. DESCRIBE
        ' yields one row per column, with the column name in the Field column. The caller must
        ' close the result.
        RS.Open("describe `" & Replace(TableName, "`", "``") & "`", dbConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
        Return RS

    End Function

    Protected Overrides Function FieldExists(ByVal FieldName As String, ByVal TableName As String) As Boolean

        Dim RS As CRecordSet = getTableSchema1(TableName)
        Try
            While Not RS.EOF
                ' Column names are compared without regard to case. The Finally closes the record
                ' set on both returns.
                If CStr(RS.FieldValue("field")).Trim.ToUpper = FieldName.ToUpper Then Return True
                RS.MoveNext()
            End While
            Return False
        Finally
            RS.Close()
        End Try

    End Function

    ''' <summary>
    ''' MySQL renames a column with RENAME COLUMN; the base form is Firebird's.
    ''' </summary>
    Protected Overrides Function RenameField(ByVal OldName As String, ByVal NewName As String, ByVal TableName As String) As ADODB.BookmarkEnum
        ' For example, old name A, new name B and table T give ALTER TABLE T RENAME COLUMN A TO B.
        Return CType(Me.Execute("ALTER TABLE " & TableName & " RENAME COLUMN " & OldName & " TO " & NewName), ADODB.BookmarkEnum)
    End Function

    Public Overrides Function DatabaseType() As CDatabaseManager.DatabaseTypes

        Return DatabaseTypes.MySQL

    End Function

End Class
