Imports ADODB
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Singletons
''' <summary>
''' Base for the database managers. It holds one ADO connection, tracks whether that connection is
''' usable, upgrades the schema on open, and builds list and edit commands. Subclasses supply the
''' connection string, schema lookups and SQL dialect pieces. GetInstance picks the subclass from
''' the database type setting and keeps one shared instance.
''' </summary>
<Serializable()> Public MustInherit Class CDatabaseManager
#Region "protected core database management objects"
    ''' <summary>
    ''' Raised by Open when ADO throws a COMException, with the connection string in the message.
    ''' GetInstance catches this type specifically, so it can count a failed attempt and offer the
    ''' database chooser again.
    ''' </summary>
    Public Class CDatabaseOpeningException
        Inherits ApplicationException
        Public Sub New(ByVal message As String, ByVal ex As Exception)
            MyBase.New(message, ex)
        End Sub
    End Class
#End Region
#Region "database manager interface"

    ''' <summary>
    ''' The single connection used by every query of this manager. Open sets it up, the State setter
    ''' closes it when the connection is marked lost, and getConnection reopens it on demand.
    ''' </summary>
    Protected dbConnection As New Connection
    ''' <summary>
    ''' Target schema version. Open compares the stored DB_Version against it; when the stored value
    ''' is lower, UpdateDB applies one step per version until the stored value equals it.
    ''' </summary>
    Protected CurrentDBVersion As Integer = 14
#Region "Singleton Connection Status Functions"
    ''' <summary>
    ''' NotSet is the initial value of _State, so the first change to Open or Lost always runs the
    ''' setter's side effects.
    ''' </summary>
    Protected Enum ConnectionStatus
        NotSet
        Open
        Lost
    End Enum
    Protected _State As ConnectionStatus
    ''' <summary>
    ''' The setter acts only on a real change, so setting the same value twice does nothing. Moving
    ''' to Lost closes dbConnection, which makes getConnection attempt a reopen on its next use.
    ''' Moving to Open clears _ErrorShown, so the next outage is reported again.
    ''' </summary>
    Protected Property State() As ConnectionStatus
        Get
            Return _State
        End Get
        Set(ByVal Value As ConnectionStatus)
            If _State <> Value Then
                _State = Value
                ' State here reads back the value just stored in _State.
                Select Case State
                    Case ConnectionStatus.Lost
                        dbConnection.Close()
                    Case ConnectionStatus.Open
                        _ErrorShown = False
                End Select
            End If
        End Set
    End Property
    ''' <summary>
    ''' Limits error reporting to one report per outage. ConnectionLost sets it after reporting, and
    ''' it is cleared when the state becomes Open.
    ''' </summary>
    Protected _ErrorShown As Boolean = False
    ''' <summary>
    ''' Called when a statement fails. It marks the connection lost, which closes it, and reports
    ''' the exception as major only the first time since the last successful open, so a run of
    ''' failing statements during one outage gives one report.
    ''' </summary>
    Friend Sub ConnectionLost(ByVal ex As Exception)
        State = ConnectionStatus.Lost
        If Not _ErrorShown Then
            CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.Major)
            _ErrorShown = True
        End If
    End Sub
    ''' <summary>
    ''' Marks the connection usable; through the State setter this also re-arms error reporting.
    ''' </summary>
    Friend Sub ConnectionOK()
        State = ConnectionStatus.Open
    End Sub
#End Region
#Region "Database Manager"
    ''' <summary>
    ''' The shared instance handed out by GetInstance; it stays Nothing until a manager has been
    ''' created.
    ''' </summary>
    Protected Shared _databaseManager As CDatabaseManager
    ''' <summary>
    ''' Returns the shared manager, creating and opening it on first use. Creation is serialized by
    ''' _mu, and up to two connection attempts are made. The database chooser is shown first if the
    ''' location or server setting is empty, and again before a retry after an opening failure.
    ''' Example: a first Open that throws CDatabaseOpeningException drops connectAttempts from 2 to
    ''' 1, shows the error and loops; a second such failure drops it to 0 and rethrows.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As CDatabaseManager
        Get
            Dim sm As CSettingsManager = CSettingsManager.GetInstance()
            ' Every call waits on the mutex, even once the instance exists, so the check and the
            ' creation below can't interleave between threads.
            _mu.WaitOne()
            Try
                If _databaseManager Is Nothing Then
                    Dim connected As Boolean = False
                    ' Counts down on each failed Open, whether it returned False or threw the
                    ' opening exception.
                    Dim connectAttempts As Integer = 2
                    Dim gotNewDbInfo As Boolean = False
                    Do Until connected Or (connectAttempts = 0)
                        ' gotNewDbInfo is set only after an opening failure. After such a failure
                        ' the chooser is shown before the next attempt, even when both settings
                        ' are filled in.
                        If (sm.GetSetting(CSettingsManager.SettingTypes.DatabaseLocation, "") = String.Empty) OrElse (sm.GetSetting(CSettingsManager.SettingTypes.databaseserver, "") = String.Empty) OrElse gotNewDbInfo Then
                            Dim dc As New frmDatabaseChooser(True)
                            dc.ShowDialog()
                        End If
                        ' The type setting is compared in upper case, so any casing of the two
                        ' supported names works. Anything else throws at once and reaches the
                        ' outer catch. A new manager object is created on each pass of the loop.
                        Select Case CStr(sm.GetSetting(CSettingsManager.SettingTypes.databasetype, "")).ToUpper
                            Case "FIREBIRD"
                                _databaseManager = New CDatabaseManagerFireBird
                            Case "MYSQL"
                                _databaseManager = New CDatabaseManagerMySQL
                            Case Else
                                Throw New ApplicationException("Unknown database type """ & CStr(sm.GetSetting(CSettingsManager.SettingTypes.databasetype, "")) & """")
                        End Select
                        Try
                            ' Open returns False when the schema upgrade fails; that uses up an
                            ' attempt without reaching any catch.
                            connected = _databaseManager.Open
                            If Not connected Then connectAttempts -= 1
                        Catch ex As CDatabaseManager.CDatabaseOpeningException
                            connectAttempts -= 1
                            ' When no attempts remain, the exception goes straight to the outer
                            ' catch without the message box being shown.
                            If connectAttempts = 0 Then
                                Throw ex
                            End If
                            gotNewDbInfo = True
                            ' The message combines the wrapper text, which names the connection
                            ' string, with the inner COM error text. ServiceNotification makes the
                            ' box display on the active desktop.
                            MessageBox.Show(ex.Message & ControlChars.NewLine & ex.InnerException.Message, "Raldatix Error!", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
                            ' Under the assembly name checked here, no retry is made and the
                            ' chooser is not shown; the exception is rethrown after the message
                            ' box.
                            If My.Application.Info.AssemblyName.ToUpper = "RALDATIXSERVICE" Then
                                connectAttempts = 0
                                Throw ex
                            End If
                        Catch ex As Exception
                            connectAttempts = 0
                            Throw ex
                        End Try
                    Loop
                End If
            Catch ex As Exception
                ' A manager that failed to open is not kept, so the next call tries again.
                _databaseManager = Nothing
                Throw ex
            Finally
                ' Released in Finally, so a thrown exception, including one from the chooser or
                ' the type check, never leaves the mutex held by this thread.
                _mu.ReleaseMutex()
            End Try
            Return _databaseManager
        End Get
    End Property
#End Region
#Region "Recordset functions"
    ''' <summary>
    ''' Each access creates a fresh client-side recordset bound through getConnection, so using this
    ''' property can trigger a reconnect when the connection is marked lost. The recordset is not
    ''' opened here; callers call Open or set Source.
    ''' </summary>
    Public ReadOnly Property GetRecordSet() As CRecordSet
        Get
            GetRecordSet = New CRecordSet
            GetRecordSet.CursorLocation = 3 'adUseClient
            GetRecordSet.ActiveConnection = getConnection
        End Get
    End Property
    ''' <summary>
    ''' Reads the stored schema version from the settingsnum row named DB_Version. When that row is
    ''' absent it writes a row with 0 and returns 0, which makes Open run every upgrade step from
    ''' the first.
    ''' </summary>
    Private Function GetDBVersion() As Integer
        Dim rs As CRecordSet
        Try
            rs = GetRecordSet
            rs.Open("Select * from settingsnum where settingname = 'DB_Version'", getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.RecordCount = 0 Then
                UpdateDBVersion(0)
                Return 0
            End If
            GetDBVersion = rs("Setting")
            rs.Close()
        Finally
            rs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stores newVersion in the DB_Version row, adding the row first when none exists. It returns
    ''' the same value so UpdateDB can assign it straight back to its loop variable.
    ''' </summary>
    Private Function UpdateDBVersion(ByVal newVersion As Integer) As Integer
        Dim rs As CRecordSet = GetRecordSet
        rs.Open("Select * from settingsnum where settingname = 'DB_Version'", getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If rs.RecordCount = 0 Then
            rs.AddNew()
            rs("SettingName") = "DB_Version"
        End If
        rs("Setting") = newVersion
        rs.Update()
        rs.Close()
        Return newVersion
    End Function
    ''' <summary>
    ''' Treats a table as present when the subclass's getTableSchema1 returns at least one row for
    ''' its name.
    ''' </summary>
    Private Function TableExists(ByVal TableName As String) As Boolean
        Dim rs As CRecordSet
        Try
            rs = getTableSchema1(TableName)
            If rs.RecordCount = 0 Then
                Return False
            Else
                Return True
            End If
        Finally
            rs = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Overridable, so a subclass can supply its own rename syntax. The result is the Boolean from
    ''' Execute converted to the enum: True becomes -1 and False becomes 0, and an exception also
    ''' gives 0, so callers test for nonzero.
    ''' </summary>
    Protected Overridable Function RenameField(ByVal OldName As String, ByVal NewName As String, ByVal TableName As String) As BookmarkEnum
        Try
            Return CType(Me.Execute("ALTER TABLE " & TableName & " ALTER COLUMN " & OldName & " TO " & NewName), BookmarkEnum)
        Catch
            Return 0
        End Try
    End Function
#End Region
#Region "Database structure"
    ''' <summary>
    ''' Adds a column only when it is missing. If FieldExists already finds the column, it returns
    ''' True without any SQL, so an upgrade step can be rerun after a partial failure. Otherwise the
    ''' result is Execute's success flag, and any exception gives False. Example: ("TagNo",
    ''' "BigInt", "TagsReadersTimePeriods", False) runs "alter table TagsReadersTimePeriods add
    ''' TagNo BigInt not null ".
    ''' </summary>
    Private Function CheckFieldAndAddIfNecessary(ByVal FieldName As String, _
                                                ByVal FieldType As String, _
                                                ByVal TableName As String, _
                                                Optional ByVal AllowNull As Boolean = True) As Boolean
        Try
            Dim strNull As String = String.Empty
            If Not AllowNull Then
                strNull = " not null "
            End If
            If Not FieldExists(FieldName, TableName) Then
                Return Me.Execute("alter table " & TableName & " add " & FieldName & " " & FieldType & strNull)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Joins the column definitions with commas inside parentheses; for example ("T", "A Integer",
    ''' "B Integer") runs "create table T (A Integer, B Integer) ". Returns False only when an
    ''' exception escapes Execute.
    ''' </summary>
    Private Function CreateTable(ByVal TableName As String, ByVal ParamArray Fields() As String) As Boolean
        Try
            Me.Execute("create table " & TableName & " (" & String.Join(", ", Fields) & ") ")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies upgrade steps one version at a time, from DBVersion up to CurrentDBVersion. After
    ''' each successful step the stored DB_Version is raised by one. If a later step fails, the
    ''' function returns False with the database recording the last completed version, and the next
    ''' Open resumes there. Example: stored version 11 with CurrentDBVersion 14 runs steps 11, 12
    ''' and 13, writing 12, 13 and 14. Open calls this only when the stored version is below the
    ''' target.
    ''' </summary>
    Protected Function UpdateDB(ByVal DBVersion As Integer) As Boolean
        While DBVersion <> CurrentDBVersion
            ' Reset on each pass, so a step that leaves it unset counts as a failure and stops the
            ' upgrade.
            Dim DBUpdated As Boolean = False
            Select Case DBVersion
                Case 0
                    ' Steps with several columns chain on DBUpdated, so the first failing add
                    ' skips the rest and the whole step is retried next time. On that retry,
                    ' columns already added are skipped by the existence check.
                    DBUpdated = CheckFieldAndAddIfNecessary("Door1HoldOffTime", "integer", "readers", True)
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("Door2HoldOffTime", "integer", "readers", True)
                    End If
                Case 1
                    DBUpdated = CheckFieldAndAddIfNecessary("LockOnOpen", "char(1)", "readers", True)
                Case 2
                    DBUpdated = CheckFieldAndAddIfNecessary("EnableDoorSense", "char(1)", "readers", True)
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("DisplayBrightness", "integer", "readers", True)
                    End If
                Case 3
                    ' The view is rebuilt only when it lacks the transferallowed column, so this
                    ' step changes nothing on databases that already have it.
                    If Not FieldExists("transferallowed", "v_maxtxpertag") Then
                        Try
                            ' Dropping may fail when the view doesn't exist; that failure is
                            ' ignored so the create still runs.
                            Me.Execute("drop view v_maxtxpertag")
                        Catch ex As Exception
                        End Try
                        Try
                            Me.Execute("create view v_maxtxpertag (maxid, tagno, transferallowed) as select max(id), tagno, transferallowed from transactions where TRANSFERALLOWED='1' group by tagno, transferallowed")
                            DBUpdated = True
                        Catch ex As Exception
                        End Try
                    Else
                        DBUpdated = True
                    End If
                Case 4
                    DBUpdated = CheckFieldAndAddIfNecessary("Channel1Name", "varchar(50)", "readers", True)
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("Channel2Name", "varchar(50)", "readers", True)
                    End If
                Case 5
                    DBUpdated = CheckFieldAndAddIfNecessary("TagExpiryEnabled", "Char(1)", "emptags", True)
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("TagValidFrom", "Timestamp", "emptags", True)
                    End If
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("TagValidTo", "Timestamp", "emptags", True)
                    End If
                Case 6
                    DBUpdated = CheckFieldAndAddIfNecessary("TimeBarringEnabled", "Char(1)", "TagsReaders", True)
                Case 7
                    DBUpdated = CheckFieldAndAddIfNecessary("DateIn", "Date", "TimePeriods", True)
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("DateOut", "Date", "TimePeriods", True)
                    End If
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("TimePeriodType", "Integer", "TimePeriods", True)
                    End If
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("ApplyToAllTags", "Char(1)", "TimePeriods", True)
                    End If
                    If DBUpdated Then
                        DBUpdated = CheckFieldAndAddIfNecessary("AllowAccess", "Integer", "TimePeriods", True)
                    End If
                Case 8
                    ' Creates the table with all three non-null columns when it is missing. When
                    ' it exists, each column is added only if absent, so both paths end with the
                    ' same columns.
                    If Not TableExists("TagsReadersTimePeriods") Then
                        DBUpdated = CreateTable("TagsReadersTimePeriods", "TagNo BigInt Not Null", "HeadNumber Integer Not Null", "TimePeriodID Integer Not Null")
                    Else
                        DBUpdated = CheckFieldAndAddIfNecessary("TagNo", "BigInt", "TagsReadersTimePeriods", False)
                        If DBUpdated Then
                            DBUpdated = CheckFieldAndAddIfNecessary("HeadNumber", "Integer", "TagsReadersTimePeriods", False)
                        End If
                        If DBUpdated Then
                            DBUpdated = CheckFieldAndAddIfNecessary("TimePeriodID", "Integer", "TagsReadersTimePeriods", False)
                        End If
                    End If
                Case 9
                    DBUpdated = CheckFieldAndAddIfNecessary("timebarringenabled", "Char(1)", "emptags", True)
                Case 10
                    ' Fills tagsreaderstimeperiods from the access-group data only when the table
                    ' is empty, so rerunning this step doesn't duplicate rows.
                    Try
                        Dim tableName As String
                        tableName = "tagsreaderstimeperiods"
                        Dim rowCheck As CRecordSet = Me.GetRecordSet()
                        rowCheck.Open("Select * from " & tableName, getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
                        If rowCheck.RecordCount = 0 Then
                            Dim rs As CRecordSet = Me.GetRecordSet()
                            ' Each distinct combination of tag, reader head number and time period
                            ' comes from an employee's access groups. A reader matches an access
                            ' rule when its AREATOIDDOOR1 equals the rule's area.
                            rs.Open("SELECT  distinct EMPTAGS.TAGNO, " & _
                            "  READERS.HEADNUMBER, " & _
                            "  ACCESS.TIMEPERIODID " & _
                            "FROM " & _
                            "  ACCESS " & _
                            "  INNER JOIN ACCESSGROUPEMP ON ACCESS.ACCESSGROUPID = ACCESSGROUPEMP.ACCESSGROUPID " & _
                            "  INNER JOIN READERS ON ACCESS.AREAID = READERS.AREATOIDDOOR1 " & _
                            "  INNER JOIN EMPTAGS ON EMPTAGS.EMPID = ACCESSGROUPEMP.EMPID " & _
                            "  INNER JOIN TIMEPERIODS on TIMEPERIODS.ID = ACCESS.TIMEPERIODID " & _
                            "ORDER BY EMPTAGS.TAGNO, READERS.HEADNUMBER ", getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
                            While Not rs.EOF
                                ' A failed insert leaves the Try with DBUpdated still False, so
                                ' the version isn't raised.
                                If Not Me.Execute("Insert into " & tableName & " (tagno, headnumber, timeperiodid) values (" & rs("tagno") & ", " & rs("HeadNumber") & ", " & rs("TimePeriodID") & ")") Then Exit Try
                                rs.MoveNext()
                            End While
                            rs.Close()
                            rs = Nothing
                        End If
                        rowCheck.Close()
                        rowCheck = Nothing
                        DBUpdated = True
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 11
                    Try
                        ' Renames only when the new name is absent, so a rerun after a successful
                        ' rename succeeds without SQL. RenameField's nonzero result means the
                        ' rename statement succeeded.
                        If Not FieldExists("timebarringenabledfortag", "emptags") Then
                            DBUpdated = 0 <> Me.RenameField("timebarringenabled", "timebarringenabledfortag", "emptags")
                        Else
                            DBUpdated = True
                        End If
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 12
                    Try
                        ' Must run before the next step: the new column is filled from
                        ' lasttransactions by a correlated subquery matching tag number and
                        ' reader, and the following step drops that table.
                        DBUpdated = CheckFieldAndAddIfNecessary("lasttransactiontime", "timestamp", "tagsreaders", True)
                        If DBUpdated Then
                            DBUpdated = Me.Execute("UPDATE tagsreaders SET tagsreaders.lasttransactiontime = (SELECT lasttransactions.transactiontime FROM lasttransactions where tagsreaders.tagno = lasttransactions.tagno and tagsreaders.readerid = lasttransactions.HEADNUMBER)")
                        End If
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 13
                    Try
                        DBUpdated = Me.Execute("Drop table lasttransactions")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 14
                    Try
                        DBUpdated = Me.Execute("CREATE ASC INDEX I_TRANSACTIONS_ ON TRANSACTIONS (TRANSACTIONTIME)")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 15
                    Try
                        DBUpdated = Me.Execute("CREATE ASC INDEX I_EMPLOYEES_ ON EMPLOYEES (LASTNAME, EMPLOYEENUMBER, ID)")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 16
                    Try
                        DBUpdated = Me.Execute("CREATE ASC INDEX I_EMPTAGS_ ON EMPTAGS (TAGNO, EMPID)")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 17
                    Try
                        DBUpdated = Me.Execute("CREATE UNIQUE ASC INDEX I_TAGSREADERS_ ON TAGSREADERS (TAGNO, READERID)")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
                Case 18
                    Try
                        DBUpdated = Me.Execute("CREATE ASC INDEX I_READERS_ ON READERS (ID, HEADNUMBER)")
                    Catch ex As Exception
                        DBUpdated = False
                    End Try
            End Select
            ' A successful step writes the next version number and continues the loop; a failed
            ' step returns False at once without touching the stored version.
            If DBUpdated Then
                DBVersion = UpdateDBVersion(DBVersion + 1)
                UpdateDB = True
            Else
                Return False
            End If
        End While
    End Function
#End Region
#Region "Database connection"
    ''' <summary>
    ''' Opens the connection and brings the schema up to CurrentDBVersion. An already open
    ''' connection returns True without rechecking the version; any other non-closed state is closed
    ''' first. A failed upgrade marks the state Lost, which closes the connection, and returns
    ''' False. COM errors are wrapped in CDatabaseOpeningException with the connection string, which
    ''' GetInstance uses to decide on a retry.
    ''' </summary>
    Public Function Open() As Boolean
        ' Placeholder text, so the exception message has something to show when
        ' getConstructionString itself fails.
        Dim ConStr As String = "Construction String Not Yet Created"
        Try
            If dbConnection.State = ConnectionState.Open Then
                Return True
            End If
            If dbConnection.State <> ConnectionState.Closed Then
                dbConnection.Close()
            End If
            ' Set before opening, so recordsets on this connection default to client-side cursors.
            dbConnection.CursorLocation = CursorLocationEnum.adUseClient
            ConStr = getConstructionString()
            dbConnection.Open(ConStr)
            Dim curDBV As Integer = GetDBVersion()
            If curDBV < CurrentDBVersion Then
                If Not UpdateDB(curDBV) Then
                    State = ConnectionStatus.Lost
                    Return False
                End If
            End If
            ' Setting Open here also re-arms error reporting through the State setter.
            State = ConnectionStatus.Open
            Return True
        Catch ex As COMException
            Throw New CDatabaseOpeningException("Error opening database using " & ConStr, ex)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Renders a date with a four-digit year, two-digit month and day and a 24-hour clock, always
    ''' in year-month-day order.
    ''' </summary>
    Public Shared Function FormatDate(ByVal myDate As Date) As String
        Return myDate.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
    ''' <summary>
    ''' Closes the shared connection without changing State, so getConnection won't reopen it unless
    ''' the state is Lost.
    ''' </summary>
    Public Sub Close()
        dbConnection.Close()
    End Sub
    ''' <summary>
    ''' Runs a statement through getConnection and reports success as a Boolean rather than
    ''' throwing. Any failure, including a bad statement on a healthy connection, goes through
    ''' ConnectionLost, which closes the connection; the next getConnection reopens it.
    ''' </summary>
    Public Function Execute(ByVal SQL As String) As Boolean
        Try
            getConnection.Execute(SQL)
            Return True
        Catch ex As Exception
            ConnectionLost(ex)
            Return False
        End Try
    End Function
#End Region
#Region "Database Interface"
    ''' <summary>
    ''' Reopens the connection when it is marked lost. If reopening throws, the connection is closed
    ''' and State stays Lost, so the next access tries again; the closed connection is still
    ''' returned to the caller.
    ''' </summary>
    Public ReadOnly Property getConnection() As Connection
        Get
            If State = ConnectionStatus.Lost Then
                Try
                    dbConnection.Open(getConstructionString)
                    State = ConnectionStatus.Open
                Catch ex As Exception
                    dbConnection.Close()
                End Try
            End If
            Return dbConnection
        End Get
    End Property
    Public Enum CommandTypes
        Add
        Update
        ListViewEmployees
        ListViewSites
        ListViewNodes
        ListViewProjects
        ListViewReaders
        ListViewTransactions
        ListViewUnits
        ListViewAreas
        ListViewTags
        ListViewCostCodes
        ListViewStatus
        ListViewTimePeriods
        ListViewAccess
        ListViewAccessGroups
        ListViewAccessGroupsEmp
        ListViewSelectFromTags
        ListViewSelectFromReaders
        ListViewUserRights
        ListViewUserRightsPerEmployee
        ListViewReaderLog
    End Enum
    ''' <summary>
    ''' Deletes one row by key: emptags rows are matched on tagno, every other table on id. It uses
    ''' dbConnection directly, so no reconnect is attempted. Any failure is replaced by a generic
    ''' exception that does not carry the caught one's details.
    ''' </summary>
    Public Sub deleteItem(ByVal strTableName As String, ByVal idNumber As Integer)
        Dim cmdDelete As New Command
        cmdDelete.ActiveConnection = dbConnection
        cmdDelete.CommandType = CommandTypeEnum.adCmdText
        Select Case strTableName.ToLower
            Case "emptags"
                cmdDelete.CommandText = "delete from " & strTableName & " where tagno=" & idNumber
            Case Else
                cmdDelete.CommandText = "delete from " & strTableName & " where id=" & idNumber
        End Select
        Try
            cmdDelete.Execute()
        Catch ex As Exception
            Throw New Exception("Error deleting from database")
        End Try
    End Sub

    ''' <summary>
    ''' Lists each column header's FieldName separated by ", " and trims the trailing separator; for
    ''' FieldNames SiteName and Description the result is "SiteName, Description". TrimEnd removes
    ''' every trailing comma and space character, not just the last pair.
    ''' </summary>
    Public Function CreateSelectStatement(ByVal lvcListViewColumnHeaders As ArrayList) As String
        Dim strSelect As String = String.Empty
        For Each lvcListViewColumnHeader As Singletons.CListViewColumn In lvcListViewColumnHeaders
            strSelect = strSelect & lvcListViewColumnHeader.FieldName & ", "
        Next
        Return strSelect.TrimEnd(", ".ToCharArray)
    End Function
    ''' <summary>
    ''' Builds the SELECT for a list view and returns an unopened static recordset whose Source is
    ''' the command; the caller opens it. Some types take their columns from the header list, after
    ''' an id column; others use fixed joins. On an exception the error is reported and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function getListViewRecordSet(ByVal commandType As CommandTypes, ByVal lvcListViewColumnHeaders As ArrayList, Optional ByVal strSelectionCriteria As String = "") As CRecordSet
        Try
            Dim rsMember As CRecordSet = GetRecordSet()
            Dim cmd As New Command
            cmd.ActiveConnection = dbConnection
            cmd.CommandType = CommandTypeEnum.adCmdText
            rsMember.CursorType = CursorTypeEnum.adOpenStatic
            Select Case commandType
                Case CommandTypes.ListViewEmployees
                    cmd.CommandText = "Select employees.id, lastname, Knownas, firstname, " & _
                        "employeenumber, jobtitle, status.STATUS, sites.siteNAME, units.UNITNAME, costcodes.COSTCODE " & _
                        "from employees left join status on STATUS.id = employees.STATUSID left join sites on " & _
                        "sites.id = employees.siteid left join costcodes on costcodes.id = employees.costcodeid " & _
                        "left join units on units.ID = employees.unitid"
                Case CommandTypes.ListViewSites
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from Sites"
                Case CommandTypes.ListViewNodes
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from nodes"
                Case CommandTypes.ListViewProjects
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from projects"
                Case CommandTypes.ListViewReaders
                    cmd.CommandText = "select readers.id, readers.HEADNUMBER, readers.READERNAME, " & _
                        "readers.DESCRIPTION, z1.AreaNAME as AreaFRom, z2.AreaNAME as AreaTo, " & _
                        "readers.ISCONTROLLER from readers left join Areas z1 on " & _
                        "readers.AREAFROMIDDOOR1=z1.id left join areas z2 on readers.AREATOIDDOOR1=z2.id"
                Case CommandTypes.ListViewTransactions
                    ' The subclass supplies the dialect-specific concatenation of last name and
                    ' known-as name, which becomes the name column.
                    cmd.CommandText = Me.Concat(", ", "e2.lastname", "e2.knownas")
                    cmd.CommandText = "SELECT (" & cmd.CommandText & _
                        ") as name, t3.id, t3.TRANSFERALLOWED, t3.transactiontime, R2.READERNAME, E2.EMPLOYEENUMBER, " & _
                        "Zfrom.AreaNAME as AreaFrom, ZTo.AreaNAME as AreaTo, t3.tagno as tagno, T3.Comments " & _
                        "FROM TRANSACTIONS T3 LEFT JOIN READERS R2 ON T3.READERID = R2.ID LEFT JOIN AreaS Zfrom " & _
                        "ON R2.AreaFROMIDDoor1 = Zfrom.ID LEFT JOIN AreaS ZTo ON R2.AreaTOIDDoor1 = Zto.ID " & _
                        "LEFT JOIN EMPTAGS E6 ON T3.TAGNO = E6.TAGNO LEFT JOIN EMPLOYEES E2 ON E6.EMPID = E2.ID " & _
                        "Where TransactionTypeID=1"
                Case CommandTypes.ListViewUnits
                    cmd.CommandText = "SELECT U.ID, U.UNITNAME, L4.siteNAME, u.DESCRIPTION FROM UNITS U " & _
                    "left JOIN Sites L4 ON U.siteID = L4.ID"
                Case CommandTypes.ListViewAreas
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from Areas"
                Case CommandTypes.ListViewTags
                    cmd.CommandText = "SELECT lastname, firstname, knownas, tagno, identitynumber, rightsname " & _
                        "from emptags left join employees on (emptags.EMPID = employees.id) " & _
                        "left join tagrights on emptags.TAGRIGHTS = tagrights.ID where ((emptags.DELETED = '0') or (emptags.deleted is null))"
                Case CommandTypes.ListViewCostCodes
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from costcodes"
                Case CommandTypes.ListViewStatus
                    cmd.CommandText = "Select id, " & CreateSelectStatement(lvcListViewColumnHeaders) & " from status"
                Case CommandTypes.ListViewAccess
                    cmd.CommandText = "SELECT A.ID, A4.AREANAME, A3.ACCESSGROUPNAME, T4.TIMEPERIODNAME " & _
                        "FROM ACCESS A JOIN TIMEPERIODS T4 ON A.TIMEPERIODID = T4.ID " & _
                        "JOIN AREAS A4 ON A.AREAID = A4.ID JOIN ACCESSGROUPS A3 ON A3.ID = A.ACCESSGROUPID"
                Case CommandTypes.ListViewAccessGroups
                    cmd.CommandText = "SELECT  A3.ID, A3.ACCESSGROUPNAME, A3.DESCRIPTION, A3.DISABLED " & _
                        "FROM ACCESSGROUPS a3"
                Case CommandTypes.ListViewAccessGroupsEmp
                    cmd.CommandText = "SELECT lastname, firstname, knownas, accessgroupname " & _
                        "FROM ACCESSGROUPEMP " & _
                        "JOIN ACCESSGROUPS ON ACCESSGROUPEMP.ACCESSGROUPID = ACCESSGROUPS.ID " & _
                        "JOIN EMPLOYEES ON ACCESSGROUPEMP.EMPID = EMPLOYEES.ID"
                Case CommandTypes.ListViewTimePeriods
                    cmd.CommandText = "SELECT " & _
                                            "T4.TIMEPERIODNAME, " & _
                                            "T4.DESCRIPTION, " & _
                                            "T4.TIMEIN, " & _
                                            "T4.TIMEOUT, " & _
                                            "T4.ID, " & _
                                            "D.DAYNAME " & _
                                        "FROM TIMEPERIODS T4 " & _
                                            "LEFT JOIN DAYSOFTHEWEEK D ON T4.DAYOFWEEKID = D.ID "
                Case CommandTypes.ListViewSelectFromReaders
                    cmd.CommandText = "Select readername, id, description, internalheadnumber from readers"
                Case CommandTypes.ListViewSelectFromTags
                    cmd.CommandText = "Select tagno, lastname, firstname, knownas from emptags left join employees on employees.id = emptags.empid"
                Case CommandTypes.ListViewUserRights
                    cmd.CommandText = "Select * from usertemplates"
                Case CommandTypes.ListViewUserRightsPerEmployee
                    cmd.CommandText = "SELECT U4.USERTEMPLATENAME, U3.USERTEMPLATEID as ID " & _
                       "FROM USERTEMPLATES U4 " & _
                       "RIGHT JOIN USERRIGHTSEMPLOYEES U3 ON U4.ID = U3.USERTEMPLATEID"
                Case CommandTypes.ListViewReaderLog
                    cmd.CommandText = "Select transactions.id as id, Readers.ReaderName, ReaderInternalHeadNumber, TransactionTime, " & _
                        "Comments, TransactionTypeID from transactions left join readers on readers.id = transactions.readerid where transactions.TRANSACTIONTYPEID > 1 "
                Case Else
                    ' An unknown command type is only logged; the command text stays empty.
                    CErrorManager.WriteToFile("Unhandled Select statement in CDatabaseManager:getListViewRecordSet" & vbCrLf & commandType.ToString, "c:\DebuggingOutput.txt")
            End Select
            ' Extra criteria are joined with "and" when the text already has a WHERE clause, and
            ' with "where" otherwise. Example: ListViewTags already contains " where ", so
            ' criteria "tagno = 5" are appended as " and tagno = 5". The check ignores case but
            ' needs spaces around WHERE.
            If strSelectionCriteria <> String.Empty Then
                If cmd.CommandText.ToUpper.IndexOf(" WHERE ") > 0 Then
                    cmd.CommandText = cmd.CommandText & " and " & strSelectionCriteria
                Else
                    cmd.CommandText = cmd.CommandText & " where " & strSelectionCriteria
                End If
            End If
            rsMember.Source = cmd
            Return rsMember
        Catch ex As Exception
            Dim err As CErrorManager = CErrorManager.GetInstance()
            CErrorManager.ReportError(CErrorManager.ErrorLevels.Major, ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Function
    ''' <summary>
    ''' Builds a parameterized INSERT or UPDATE for TableName from the controls in ContainerControl.
    ''' Each control's Name serves as both column and parameter name. Placeholders are positional,
    ''' so the parameter order matches the column order built here. Add requires ID -1 and Update
    ''' requires any other ID; otherwise a message is shown and Nothing is returned. Example: Update
    ''' on Sites with ID 5 and filled text boxes SiteName and Description gives "Update Sites set
    ''' SiteName=?, Description=? where id=5", in walk order.
    ''' </summary>
    Public Function getCommand(ByVal commandType As CommandTypes, _
                                   ByVal ContainerControl As Control, _
                                   ByVal TableName As String, _
                                   Optional ByVal ID As Integer = -1) As Command
        Dim WCC As New Singletons.CWalkThroughControls()
        Dim cmd As New Command
        Dim strEnd As String = String.Empty
        Dim param As Parameter
        Dim strFields As String
        Dim strData As String
        Dim eParamDirection As ParameterDirectionEnum
        Try
            Select Case commandType
                Case CommandTypes.Add
                    If ID <> -1 Then
                        MessageBox.Show("ID <> -1 in UpdateTable")
                        Exit Function
                    End If
                    cmd.CommandText = "Insert into " & TableName
                    eParamDirection = ParameterDirectionEnum.adParamInput
                Case CommandTypes.Update
                    If ID = -1 Then
                        MessageBox.Show("ID = -1 in UpdateTable")
                        Exit Function
                    End If
                    cmd.CommandText = "Update " & TableName & " set "
                    strEnd = " where id=" & ID
                    eParamDirection = ParameterDirectionEnum.adParamInput
                Case Else
                    MessageBox.Show("Unhandled case in DBMan.getCommand")
            End Select
            WCC.WalkThroughAllControlsInAContainer(ContainerControl)
            For Each ctrl As Control In WCC.ArrayOfControls
                ' Controls tagged "exclude", in any letter case, are skipped.
                If LCase(ctrl.Tag) <> "exclude" Then
                    Select Case (ctrl.GetType().ToString.ToLower)
                        Case "system.windows.forms.checkbox"
                            ' Check boxes are stored as the one-character strings "1" and "0".
                            If CType(ctrl, CheckBox).Checked Then
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adChar, eParamDirection, 1, "1")
                            Else
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adChar, eParamDirection, 1, "0")
                            End If
                        Case "system.windows.forms.combobox"
                            Dim cbo As ComboBox = CType(ctrl, ComboBox)
                            ' A combo box with a selected value sends its selected item's value
                            ' property, read late-bound, as an integer. Otherwise it sends its
                            ' text. With empty text it adds no parameter, so that column is left
                            ' out.
                            If Not (cbo.SelectedValue Is Nothing) Then
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adInteger, eParamDirection, 0, CType(cbo.SelectedItem, Object).value)
                            ElseIf cbo.Text <> String.Empty Then
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adVarChar, eParamDirection, cbo.Text.Length, cbo.Text)
                            End If
                            cbo = Nothing
                        Case "system.windows.forms.listview"
                            Dim lvw As ListView = CType(ctrl, ListView)
                            If lvw.SelectedItems.Count > 0 Then
                                ' The first selected item's Tag is sent as an integer; with no
                                ' selection the column is left out.
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adInteger, eParamDirection, 0, lvw.SelectedItems(0).Tag)
                            End If
                            lvw = Nothing
                        Case "system.windows.forms.datetimepicker"
                            Dim dtp As DateTimePicker = CType(ctrl, DateTimePicker)
                            If dtp.Text <> String.Empty Then
                                ' Long and Short formats send a date; any other format sends a
                                ' timestamp. Both are built from the picker's text.
                                If (dtp.Format = DateTimePickerFormat.Long) Or (dtp.Format = DateTimePickerFormat.Short) Then
                                    param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adDate, eParamDirection, 0, ctrl.Text)
                                Else
                                    param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adDBTimeStamp, eParamDirection, 0, ctrl.Text)
                                End If
                            End If
                        Case Else
                            ' Empty text adds no parameter, so an update never sets a column to an
                            ' empty string from these controls.
                            If ctrl.Text <> String.Empty Then
                                param = cmd.CreateParameter(ctrl.Name, DataTypeEnum.adVarChar, eParamDirection, ctrl.Text.Length, ctrl.Text)
                            End If
                    End Select
                    ' Each appended parameter adds its column to the list: "name, " plus a "?, "
                    ' placeholder for Add, or "name=?, " for Update.
                    If Not (param Is Nothing) Then
                        cmd.Parameters.Append(param)
                        Select Case commandType
                            Case CommandTypes.Add
                                strFields = strFields & CType(cmd.Parameters(cmd.Parameters.Count - 1), ADODB.Parameter).Name & ", "
                                strData = strData & "?, "
                            Case CommandTypes.Update
                                strFields = strFields & CType(cmd.Parameters(cmd.Parameters.Count - 1), ADODB.Parameter).Name & "=?, "
                        End Select
                    End If
                    ' Cleared on each pass, so a control that produced no parameter doesn't reuse
                    ' the previous control's one.
                    param = Nothing
                End If
            Next
            cmd.ActiveConnection = dbConnection
            cmd.CommandType = CommandTypeEnum.adCmdText
            Select Case commandType
                Case CommandTypes.Add
                    ' TrimEnd removes the trailing ", " left by the loop.
                    strFields = strFields.TrimEnd(" ,".ToCharArray)
                    strData = strData.TrimEnd(" ,".ToCharArray)
                    cmd.CommandText = cmd.CommandText & "(" & strFields & ") values (" & strData & ")"
                Case CommandTypes.Update
                    strFields = strFields.TrimEnd(" ,".ToCharArray)
                    cmd.CommandText = cmd.CommandText & strFields & strEnd
            End Select
            Return cmd
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Copies the recordset's current row into an array with one entry per field, taken by
    ''' position, for DataTable.Rows.Add.
    ''' </summary>
    Public Function RecordSetRowToObjectArray(ByVal rs As CRecordSet) As Object()

        Dim ObjectArray(rs.Fields.Count - 1) As Object
        For i As Integer = 0 To rs.Fields.Count - 1
            ObjectArray(i) = rs(i)
        Next
        Return ObjectArray
    End Function
    ''' <summary>
    ''' Loads the whole query result into a new DataTable and returns its default view with the
    ''' given edit flags. Columns are added by name only, so each is a string column. The table is
    ''' detached from the database: nothing here writes edits back.
    ''' </summary>
    Public Function GetDataView(ByVal sql As String, Optional ByVal AllowNew As Boolean = False, Optional ByVal AllowEdit As Boolean = False, Optional ByVal AllowDelete As Boolean = False) As DataView
        Dim rs As CRecordSet = Me.GetRecordSet
        Dim dt As New DataTable
        rs.Open(sql, getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

        For Each fld As Field In rs.Fields
            dt.Columns.Add(fld.Name)
            dt.Columns(dt.Columns.Count - 1).Caption = fld.Name
        Next

        Do Until rs.EOF
            dt.Rows.Add(Me.RecordSetRowToObjectArray(rs))
            rs.MoveNext()
        Loop
        rs.Close()
        rs = Nothing
        GetDataView = dt.DefaultView
        GetDataView.AllowNew = AllowNew
        GetDataView.AllowEdit = AllowEdit
        GetDataView.AllowDelete = AllowDelete
    End Function
    ''' <summary>
    ''' Returns one CListControlMember per column of the view's table, in column order, built from
    ''' the column name for both arguments.
    ''' </summary>
    Public Function GetColumnsDataSource(ByVal dv As DataView) As ArrayList
        Dim al As New ArrayList
        For Each column As DataColumn In dv.Table.Columns
            al.Add(New Singletons.CListControlMember(column.ColumnName, column.ColumnName))
        Next
        Return al
    End Function
#End Region
#Region "Abstract methods"
    ''' <summary>
    ''' TableExists treats zero rows from this as the table being absent.
    ''' </summary>
    Public MustOverride Function getTableSchema1(ByVal TableName As String) As CRecordSet
    Public MustOverride Function Concat(ByVal strSeparator As String, ByVal ParamArray Fields() As String) As String
    ''' <summary>
    ''' Used by Open and by getConnection's reopen path.
    ''' </summary>
    Protected MustOverride Function getConstructionString() As String
    ''' <summary>
    ''' UpdateDB relies on this to make column adds and renames rerunnable.
    ''' </summary>
    Protected MustOverride Function FieldExists(ByVal FieldName As String, ByVal TableName As String) As Boolean
    Public MustOverride Function DatabaseType() As DatabaseTypes
    Public Enum AckErrorsEnum
        No_Error = 0
        No_Reply_From_Controller = 1
        Mismatched_Sequence_Numbers_Communicating_With_Controller = 2
    End Enum
#End Region
#Region "types"
    Public Enum DatabaseTypes
        None
        FireBird
        MySQL
    End Enum
#End Region
#End Region
    ''' <summary>
    ''' An unnamed mutex, so it only serializes threads within this process. GetInstance waits on it
    ''' and releases it in Finally.
    ''' </summary>
    Protected Shared _mu As New Mutex
End Class
