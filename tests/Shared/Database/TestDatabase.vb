Imports System.IO
Imports DatabaseManager
Imports Singletons

''' <summary>
''' Test helper: makes a new database at schema version 0 from the scripts that ship with 006
''' (copied beside the test assembly under schema/), points the settings at it and starts a new
''' CDatabaseManager. MySQL always uses the database "tanda" on host "tanda", as the code fixes it,
''' so MySQL tests hold a lock shared by every test process.
''' </summary>
Public Module TestDatabase
    Public Const FireBird As String = "FireBird"
    Public Const MySQL As String = "MySQL"

    Private Function Run(ByVal command As String, ByVal arguments As String, ByVal input As String) As String
        Dim info As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd & p.StandardError.ReadToEnd
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(command & " failed: " & output)
            Return output
        End Using
    End Function

    Private Function Schema(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(TestDatabase).Assembly.Location), "schema", name)
    End Function

    ''' <summary>Runs SQL statements (each ending in ;) on the current test database of the engine.</summary>
    Public Sub RunSql(ByVal engine As String, ByVal sql As String)
        If engine = MySQL Then
            Run("mysql", "-h tanda -u root tanda", sql)
        Else
            Run("isql-fb", "-q -user SYSDBA -password masterkey localhost:" & _FireBirdFile, sql & vbLf & "commit;" & vbLf)
        End If
    End Sub

    Private _FireBirdFile As String
    ' The lock is a file made only if it is not there (O_EXCL), holding the owner's process id.
    Private ReadOnly _MySqlLock As String = Path.Combine(Path.GetTempPath(), "tanda-tests.lock")
    Private _HoldsMySqlLock As Boolean

    ''' <summary>
    ''' A new version-0 database for the engine, named in the settings; the next
    ''' CDatabaseManager.GetInstance opens and upgrades it. Extra SQL runs on it first.
    ''' </summary>
    Public Sub NewDatabase(ByVal engine As String, Optional ByVal extraSql As String = "")
        TestEnvironment.Prepare()
        Forget()
        Dim settings As CSettingsManager = CSettingsManager.GetInstance
        settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseType, engine)
        If engine = MySQL Then
            Do Until _HoldsMySqlLock
                Try
                    Using lockFile As New FileStream(_MySqlLock, FileMode.CreateNew)
                        Dim pid As Byte() = Text.Encoding.ASCII.GetBytes(Process.GetCurrentProcess.Id.ToString)
                        lockFile.Write(pid, 0, pid.Length)
                    End Using
                    _HoldsMySqlLock = True
                Catch ex As IOException
                    ' A lock left by a process that has ended (or one never written) is taken over.
                    Dim owner As Integer
                    If Integer.TryParse(If(TryRead(_MySqlLock), ""), owner) Then
                        If Not Process.GetProcesses.Any(Function(p) p.Id = owner) Then File.Delete(_MySqlLock)
                    ElseIf File.GetLastWriteTime(_MySqlLock) < Now.AddSeconds(-10) Then
                        File.Delete(_MySqlLock)
                    End If
                    Threading.Thread.Sleep(200)
                End Try
            Loop
            Run("mysql", "-h tanda -u root", "drop database if exists tanda; create database tanda;")
            Run("mysql", "-h tanda -u root tanda", File.ReadAllText(Schema("mysql.sql")))
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseServer, "tanda")
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseLocation, "tanda")
        Else
            Dim folder As String = TestEnvironment.NewFolder("firebird")
            ' The Firebird server runs as its own user and writes the file itself.
            Run("chmod", "777 " & folder, "")
            _FireBirdFile = Path.Combine(folder, "TEST.FDB")
            Run("isql-fb", "-q -user SYSDBA -password masterkey", "create database 'localhost:" & _FireBirdFile & "';" & vbLf & "input '" & Schema("firebird.sql") & "';" & vbLf)
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseServer, "localhost")
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseLocation, _FireBirdFile)
        End If
        If extraSql <> "" Then RunSql(engine, extraSql)
    End Sub

    Private Function TryRead(ByVal file As String) As String
        Try
            Return IO.File.ReadAllText(file)
        Catch ex As IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>Drops the running CDatabaseManager (and the MySQL lock), so the next GetInstance starts anew.</summary>
    Public Sub Forget()
        Dim field = GetType(CDatabaseManager).GetField("_databaseManager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim current As CDatabaseManager = CType(field.GetValue(Nothing), CDatabaseManager)
        If current IsNot Nothing Then current.Close()
        field.SetValue(Nothing, Nothing)
        If _HoldsMySqlLock Then
            File.Delete(_MySqlLock)
            _HoldsMySqlLock = False
        End If
    End Sub

    ''' <summary>The first value of a query on the current test database, through the code's own recordset.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Dim rs As CRecordSet = CDatabaseManager.GetInstance.GetRecordSet
        rs.Open(sql, CDatabaseManager.GetInstance.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
        Try
            Return rs(0)
        Finally
            rs.Close()
        End Try
    End Function
End Module
