' Supplies the Firebird forms of the database manager's connection string, field concatenation and
' column lookup, with columns read from the Firebird system tables. FieldExists walks the record
' set that getTableSchema1 returns and closes it.
Option Strict On
Option Explicit On 

<Serializable()> _
Public Class CDatabaseManagerFireBird
    Inherits CDatabaseManager

#Region "Construction"

    ''' <summary>
    ''' Throws ApplicationException when the server or name is missing, or when a local database
    ''' file is absent. For a local server the embedded setting drops the server prefix; otherwise
    ''' DBNAME is server:path, e.g. db1:D:\x.fdb.
    ''' </summary>
    Protected Overrides Function getConstructionString() As String
        Dim strCString As String
        Dim strDBUser As String = "SYSDBA"
        Dim strDBPassword As String = "masterkey"
        Dim strDBName As String
        Dim strDBServer As String

        strDBName = Singletons.CSettingsManager.GetRegistrySetting("Database", "DB_Name", "", "")
        ' A path without a drive gets C: in front, and the corrected value is saved back to the
        ' registry.
        If strDBName.StartsWith("\") Then
            strDBName = "C:" & strDBName
            Singletons.CSettingsManager.SaveRegistrySetting("Database", "DB_Name", strDBName, "")
        End If
        strDBServer = Singletons.CSettingsManager.GetRegistrySetting("Database", "DB_Server", "", "")

        If strDBServer = String.Empty Or strDBName = String.Empty Then
            'Database not setup correctly
            Throw New ApplicationException("Database not setup")
        End If

        Dim bTryUDF As Boolean
        Try
            ' A missing or unparsable setting counts as false.
            bTryUDF = Boolean.Parse(CStr(Singletons.CSettingsManager.GetInstance.GetSetting(Singletons.CSettingsManager.SettingTypes.UsesEmbeddedFirebirdServer, "")))
        Catch ex As Exception
            bTryUDF = False
        End Try

        If strDBServer.ToLower() = "localhost" Or strDBServer.ToLower() = My.Computer.Name.ToLower Then
            'Check if the file exists
            If Not IO.File.Exists(strDBName) Then
                Throw New ApplicationException("Database """ & strDBName & """ does not exist!")
            End If

            If bTryUDF Then
                strDBServer = ""
            Else
                strDBServer = strDBServer & ":"
            End If
        Else
            strDBServer = strDBServer & ":"
        End If

        strCString = "DRIVER=Firebird/InterBase(r) driver;UID=" & strDBUser & _
                        ";PWD=" & strDBPassword & _
                        ";DBNAME=" & strDBServer & strDBName & ";"

        Return strCString

    End Function

#End Region

    ''' <summary>
    ''' Separator ', ' and fields A, B give A || ', ' || B. A single field comes back alone, and an
    ''' empty array throws on Fields(0).
    ''' </summary>
    Public Overrides Function Concat(ByVal strSeparator As String, ByVal ParamArray Fields() As String) As String
        Dim result As String = String.Empty
        Dim i As Integer
        For i = Fields.GetLowerBound(0) To Fields.GetUpperBound(0) - 1
            result &= Fields(i) & " || '" & strSeparator & "' || "
        Next
        result &= Fields(i)
        Return result
    End Function

    ''' <summary>
    ''' Returns one row per table column, in column order. The name is upper-cased to match the
    ''' stored names and its quotes are doubled. The caller must close the record set.
    ''' </summary>
    Public Overrides Function getTableSchema1(ByVal TableName As String) As CRecordSet

        'Firebird
        Dim RS As CRecordSet = GetRecordSet()
        RS.Open("select rf.rdb$field_name, rdb$field_type, rdb$type_name " & _
                "from rdb$relation_fields rf, rdb$fields f, rdb$types t " & _
                "where rf.rdb$relation_name = '" & TableName.ToUpper.Replace("'", "''") & "' and " & _
                "rf.rdb$field_source = f.rdb$field_name and t.rdb$type = " & _
                "f.rdb$field_type and t.RDB$field_Name='RDB$FIELD_TYPE' " & _
                "order by RDB$field_ID", dbConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

        Return RS

    End Function

    Protected Overrides Function FieldExists(ByVal FieldName As String, ByVal TableName As String) As Boolean
        Dim RS As CRecordSet = getTableSchema1(TableName)
        Try
            While Not RS.EOF
                ' Stored names are padded with spaces, hence the Trim. The Finally closes the
                ' record set even on the early Return.
                If CStr(RS.FieldValue("rdb$field_name")).Trim.ToUpper = FieldName.ToUpper Then Return True
                RS.MoveNext()
            End While
            Return False
        Finally
            RS.Close()
        End Try
    End Function


    Public Overrides Function DatabaseType() As CDatabaseManager.DatabaseTypes

        Return DatabaseTypes.FireBird

    End Function

End Class
