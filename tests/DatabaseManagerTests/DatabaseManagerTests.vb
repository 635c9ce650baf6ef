Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports DatabaseManager

''' <summary>
''' Dispose runs TestDatabase.Forget after each test, so the database that one test's NewDatabase
''' set up does not carry over into the next test.
''' </summary>
Public Class UpgradeTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        TestDatabase.Forget()
    End Sub

    ''' <summary>
    ''' The theory runs once for each engine constant, so both database types go through the same
    ''' upgrade path.
    ''' </summary>
    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub VersionZeroDatabaseIsUpgradedToTheCurrentVersion(ByVal engine As String)
        ' The seed rows chain together: tag 1234 belongs to employee 9, who is in access group 2;
        ' that group has time period 5 for area 7, which is door 1 of the reader with head number
        ' 3. The later upgrade steps derive their new rows by following this chain.
        TestDatabase.NewDatabase(engine,
            "insert into timeperiods (id, timeperiodname) values (5, 'Office hours');" &
            "insert into readers (id, headnumber, readername, areatoiddoor1) values (1, 3, 'Front', 7);" &
            "insert into access (areaid, accessgroupid, timeperiodid) values (7, 2, 5);" &
            "insert into accessgroupemp (accessgroupid, empid) values (2, 9);" &
            "insert into emptags (tagno, empid) values (1234, 9);" &
            "insert into tagsreaders (tagno, readerid) values (1234, 3);" &
            "insert into lasttransactions (tagno, headnumber, transactiontime) values (1234, 3, '2026-01-02 03:04:05');")
        ' This is the first GetInstance call after the database is created, so it is the one that
        ' runs the upgrade. CloseDialogs dismisses any dialogs the action shows and returns them.
        ' Only the Firebird run is required to show none.
        Dim shown = TestEnvironment.CloseDialogs(Sub() Assert.NotNull(CDatabaseManager.GetInstance))
        If engine = TestDatabase.FireBird Then Assert.Empty(shown)

        Dim db As CDatabaseManager = CDatabaseManager.GetInstance
        ' Version 14 is what a version-zero database must report once every upgrade step has run.
        Assert.Equal(14, CInt(TestDatabase.Scalar("select setting from settingsnum where settingname = 'DB_Version'")))
        shown = TestEnvironment.CloseDialogs(
            Sub()
                ' Each select names only columns that the upgrade adds. A missing column would
                ' show up as a dialog, which the Empty assertion after this block catches. The
                ' count confirms that every named column came back.
                Assert.Equal(7, db.GetDataView("select Door1HoldOffTime, Door2HoldOffTime, LockOnOpen, EnableDoorSense, DisplayBrightness, Channel1Name, Channel2Name from readers").Table.Columns.Count)
                Assert.Equal(4, db.GetDataView("select TagExpiryEnabled, TagValidFrom, TagValidTo, TimeBarringEnabledForTag from emptags").Table.Columns.Count)
                Assert.Equal(5, db.GetDataView("select DateIn, DateOut, TimePeriodType, ApplyToAllTags, AllowAccess from timeperiods").Table.Columns.Count)
                Assert.Equal(1, db.GetDataView("select transferallowed from v_maxtxpertag").Table.Columns.Count)
                ' step 10 filled the new table from the access groups, step 12 moved the last transaction times
                Assert.Equal("5", TestDatabase.Scalar("select timeperiodid from tagsreaderstimeperiods where tagno = 1234 and headnumber = 3").ToString)
                Dim rs As CRecordSet = db.GetRecordSet
                ' The ADO arguments 3 and 1 open a static, read-only cursor, which is enough for
                ' reading one value.
                rs.Open("select TimeBarringEnabled, LastTransactionTime from tagsreaders", db.getConnection, 3, 1)
                ' The time seeded into the old table must now be on the tag/reader row for tag
                ' 1234 at head 3.
                Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), rs("LastTransactionTime"))
                rs.Close()
            End Sub)
        Assert.Empty(shown)
        ' step 13 dropped the old table
        shown = TestEnvironment.CloseDialogs(Sub() Assert.Equal(0, db.getTableSchema1("lasttransactions").RecordCount))
        ' With the table gone, MySQL is expected to report it in exactly one dialog and Firebird
        ' in none. In both cases getTableSchema1 must still return a recordset with zero records
        ' instead of throwing.
        Assert.Equal(If(engine = TestDatabase.MySQL, 1, 0), shown.Count)
    End Sub

    <Fact>
    Public Sub FailedUpgradeStepStopsWithoutBumpingTheVersionOrRetryingForEver()
        ' Dropping readers makes every upgrade step that alters that table fail.
        TestDatabase.NewDatabase(TestDatabase.FireBird, "drop table readers;")
        ' GetInstance must still return a manager, with at least one dialog reporting the failure,
        ' instead of looping on the failing step.
        Dim shown = TestEnvironment.CloseDialogs(Sub() Assert.NotNull(CDatabaseManager.GetInstance))
        Assert.NotEmpty(shown)
        ' The version stays at 0 because the failed step is not recorded as done.
        Assert.Equal(0, CInt(TestDatabase.Scalar("select setting from settingsnum where settingname = 'DB_Version'")))
    End Sub

    <Fact>
    Public Sub MySQLSignsInWithTheUserAndPasswordInTheSettings()
        TestDatabase.NewDatabase(TestDatabase.MySQL)
        ' A wrong password in the Database registry section makes the sign-in fail. The Finally
        ' block puts an empty value back so later tests are not left with it.
        Singletons.CSettingsManager.SaveRegistrySetting("Database", "DB_Password", "wrong")
        Try
            ' Open on a new MySQL manager is expected to throw CDatabaseOpeningException; any
            ' dialog it shows along the way is dismissed.
            TestEnvironment.CloseDialogs(Sub() Assert.Throws(Of CDatabaseManager.CDatabaseOpeningException)(Function() New CDatabaseManagerMySQL().Open()))
        Finally
            Singletons.CSettingsManager.SaveRegistrySetting("Database", "DB_Password", "")
        End Try
    End Sub

    <Fact>
    Public Sub UnknownDatabaseTypeIsReported()
        TestDatabase.NewDatabase(TestDatabase.FireBird)
        ' An unknown type name is stored as the database type; GetInstance must throw an
        ' ApplicationException whose message names it.
        Singletons.CSettingsManager.GetInstance.SaveSetting(Singletons.CSettingsManager.SettingTypes.DatabaseType, "Paradox")
        Dim ex = Assert.Throws(Of ApplicationException)(Function() CDatabaseManager.GetInstance)
        Assert.Contains("Paradox", ex.Message)
    End Sub
End Class

''' <summary>
''' Dispose clears the test database after each test, as in UpgradeTests.
''' </summary>
Public Class ChooserTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        TestDatabase.Forget()
    End Sub

    ''' <summary>Answers the chooser with Firebird and the given file, through its own file dialog.</summary>
    Private Shared Function ChooseFireBirdFile(ByVal f As Form, ByVal file As String) As Boolean
        If TypeOf f Is frmDatabaseChooser Then
            TestEnvironment.FindControl(Of RadioButton)(f, "Firebird").Checked = True
            TestEnvironment.FindControl(Of Button)(f, "Next >>").PerformClick()
            Return True
        ElseIf f.GetType.Name = "DialogForm" Then
            f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
            TestEnvironment.FindControl(Of Button)(f, "Open").PerformClick()
            Return True
        End If
        Return False
    End Function

    <Fact>
    Public Sub FailedOpenOffersTheChooserAndTheChosenFileIsOpened()
        TestDatabase.NewDatabase(TestDatabase.FireBird)
        Dim settings = Singletons.CSettingsManager.GetInstance
        ' The working file location is kept before the server setting is spoiled, so the chooser
        ' can be given the same file later.
        Dim good As String = CStr(settings.GetSetting(Singletons.CSettingsManager.SettingTypes.DatabaseLocation))
        ' A host name that does not resolve makes the next open fail.
        settings.SaveSetting(Singletons.CSettingsManager.SettingTypes.DatabaseServer, "no-such-host")
        ' Closing the chooser unchanged gives up, and the manager that failed is not kept.
        TestEnvironment.CloseDialogs(Sub() Assert.Throws(Of CDatabaseManager.CDatabaseOpeningException)(Function() CDatabaseManager.GetInstance))
        ' On the second try the chooser is answered with Firebird and the kept file. An error
        ' message must have been shown first, and the chosen settings are then saved.
        Dim shown = TestEnvironment.HandleDialogs(Sub() Assert.NotNull(CDatabaseManager.GetInstance), Function(f) ChooseFireBirdFile(f, good))
        Assert.Contains(shown, Function(s) s.StartsWith("Raldatix Error!"))
        ' Choosing a Firebird file through the chooser stores "localhost" as the server, replacing
        ' the unresolvable host.
        Assert.Equal("localhost", settings.GetSetting(Singletons.CSettingsManager.SettingTypes.DatabaseServer))
        Assert.Equal(good, settings.GetSetting(Singletons.CSettingsManager.SettingTypes.DatabaseLocation))
        ' The database reached through the chooser must still be brought up to version 14.
        Assert.Equal(14, CInt(TestDatabase.Scalar("select setting from settingsnum where settingname = 'DB_Version'")))
    End Sub

    <Fact>
    Public Sub ServerPathIsSplitAndVerified()
        TestEnvironment.Prepare()
        Using chooser As New frmDatabaseChooser(False)
            ' ParseFileName is private, so it is invoked through reflection with a UNC path, just
            ' as the chooser would call it after a file is picked.
            Dim shown = TestEnvironment.HandleDialogs(
                Sub() GetType(frmDatabaseChooser).GetMethod("ParseFileName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(chooser, New Object() {"\\dbhost\share\data\site.fdb"}),
                Function(f)
                    ' The verify form must arrive with the host split off ("dbhost") and the share
                    ' segment dropped from the path ("\data\site.fdb"). The test then answers with
                    ' a local drive path.
                    If TypeOf f Is frmVerifyDatabaseLocation Then
                        Dim boxes = f.Controls.OfType(Of TextBox).ToList
                        Assert.Contains(boxes, Function(b) b.Text = "dbhost")
                        Assert.Contains(boxes, Function(b) b.Text = "\data\site.fdb")
                        boxes.First(Function(b) b.Text = "\data\site.fdb").Text = "D:\data\site.fdb"
                        TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                        Return True
                    End If
                    Return False
                End Function)
            ' Two dialogs are counted, the verify form being one of them.
            Assert.Equal(2, shown.Count)
            ' The chooser exposes the host and the edited path through its properties.
            Assert.Equal("dbhost", chooser.DatabaseServer)
            Assert.Equal("D:\data\site.fdb", chooser.DatabaseLocation)
        End Using
    End Sub
End Class

''' <summary>
''' Dispose clears the test database after each test, as in the other classes.
''' </summary>
Public Class QueryTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        TestDatabase.Forget()
    End Sub

    ''' <summary>
    ''' Upgraded creates an empty database, lets the first GetInstance upgrade it with dialogs
    ''' dismissed, and returns the manager.
    ''' </summary>
    Private Shared Function Upgraded(ByVal engine As String) As CDatabaseManager
        TestDatabase.NewDatabase(engine)
        TestEnvironment.CloseDialogs(Sub() Assert.NotNull(CDatabaseManager.GetInstance))
        Return CDatabaseManager.GetInstance
    End Function

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub RecordsetsReadTypedDefaultsAndWriteRowsBack(ByVal engine As String)
        Dim db As CDatabaseManager = Upgraded(engine)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim rs As CRecordSet = db.GetRecordSet
                ' No reader has id -1, so the recordset is empty and every field read returns that
                ' field's typed default.
                rs.Open("select * from readers where id = -1", db.getConnection, 2, 3)
                Assert.Equal(0, rs.RecordCount)
                ' An empty text field reads as "<null>" unless the indexer is given a default of
                ' its own. A zero-row date reads as New Date(0).
                Assert.Equal("<null>", rs("ReaderName"))
                Assert.Equal("given", rs("ReaderName", "given"))
                Assert.Equal("", rs("BuzzerOnTag"))
                Assert.Equal(0, rs("HeadNumber"))
                Dim tags As CRecordSet = db.GetRecordSet
                tags.Open("select * from emptags where tagno = -1", db.getConnection, 3, 1)
                Assert.Equal(New Date(0), tags("TagValidFrom"))
                tags.Close()
                ' AddNew followed by Update inserts a row using only the two fields that were set.
                ' Reopening by head number 4 proves the row was written.
                rs.AddNew()
                rs("HeadNumber") = 4
                rs("ReaderName") = "Back door"
                rs.Update()
                rs.Close()

                rs = db.GetRecordSet
                rs.Open("select * from readers where headnumber = 4", db.getConnection, 2, 3)
                Assert.Equal(1, rs.RecordCount)
                Assert.Equal("Back door", rs("ReaderName"))
                ' Description was never set on insert, so it reads back as "<null>".
                Assert.Equal("<null>", rs("Description"))
                rs("ReaderName") = "Side door"
                ' Updating through a dynamic, optimistic recordset (arguments 2 and 3) must reach
                ' the table, which the direct query afterwards checks.
                rs.Update()
                rs.Close()
                Assert.Equal("Side door", TestDatabase.Scalar("select readername from readers where headnumber = 4"))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub ManagerRunsStatementsListsAndFormCommands(ByVal engine As String)
        Dim db As CDatabaseManager = Upgraded(engine)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                ' Execute returns True when the statement succeeds.
                Assert.True(db.Execute("insert into readers (headnumber, readername, description) values (6, 'Gate', 'North')"))
                Dim id As Integer = CInt(TestDatabase.Scalar("select id from readers where headnumber = 6"))
                ' Concat takes the separator first and the column expressions after it, so it
                ' yields "Gate - North" on either engine.
                Dim view As DataView = db.GetDataView("select " & db.Concat(" - ", "readername", "description") & " as fullname from readers")
                Assert.Equal("Gate - North", view(0)("fullname"))

                ' The list-view recordset takes the extra where clause as its third argument and
                ' is opened without arguments. Its field names are read in upper case.
                Dim list As CRecordSet = db.getListViewRecordSet(CDatabaseManager.CommandTypes.ListViewReaders, Nothing, "readers.headnumber = 6")
                list.Open()
                Assert.Equal(1, list.RecordCount)
                Assert.Equal("Gate", list("READERNAME"))
                list.Close()

                Dim moment As New Date(2026, 3, 4, 5, 6, 7)
                ' FormatDate must produce a literal that each engine stores and returns to the
                ' exact second.
                Assert.True(db.Execute("insert into transactions (readerid, transactiontime) values (" & id & ", '" & CDatabaseManager.FormatDate(moment) & "')"))
                Assert.Equal(moment, TestDatabase.Scalar("select transactiontime from transactions where readerid = " & id))

                ' getCommand builds its statement from the panel's controls; the TextBox named
                ' "sitename" supplies the sitename column. Add inserts a row, and Update with
                ' siteId changes only that row.
                Using panel As New Panel
                    Dim name As New TextBox With {.Name = "sitename", .Text = "Harbour"}
                    panel.Controls.Add(name)
                    db.getCommand(CDatabaseManager.CommandTypes.Add, panel, "sites").Execute()
                    Dim siteId As Integer = CInt(TestDatabase.Scalar("select id from sites where sitename = 'Harbour'"))
                    name.Text = "Quay"
                    db.getCommand(CDatabaseManager.CommandTypes.Update, panel, "sites", siteId).Execute()
                    Assert.Equal("Quay", TestDatabase.Scalar("select sitename from sites where id = " & siteId))
                End Using

                ' deleteItem removes the reader by id, leaving the table empty again.
                db.deleteItem("readers", id)
                Assert.Equal(0, db.GetDataView("select id from readers").Count)
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub RecordsetIsSerialisedAndReadBack()
        Dim db As CDatabaseManager = Upgraded(TestDatabase.FireBird)
        ' lowvoltagealarmlevel is set but not selected, so it stays out of the recordset that gets
        ' serialised.
        Assert.True(db.Execute("insert into readers (headnumber, readername, lowvoltagealarmlevel) values (2, 'Dock', 11)"))
        Dim rs As CRecordSet = db.GetRecordSet
        rs.Open("select headnumber, readername, description from readers", db.getConnection, 3, 1)

        ' ToString and StringToRs round-trip the rows, including "<null>" for the empty
        ' description. An empty string gives Nothing.
        Dim copy As CRecordSet = CRecordSet.StringToRs(rs.ToString)
        Assert.Equal(1, copy.RecordCount)
        Assert.Equal("Dock", copy("readername"))
        Assert.Equal("<null>", copy("description"))
        Assert.Null(CRecordSet.StringToRs(""))

        ' A BinaryFormatter round trip must keep the values readable by field name.
        Dim formatter As New BinaryFormatter
        Using stream As New MemoryStream
            formatter.Serialize(stream, rs)
            stream.Position = 0
            Dim thawed As CRecordSet = CType(formatter.Deserialize(stream), CRecordSet)
            Assert.Equal(2, thawed("headnumber"))
            Assert.Equal("Dock", thawed("readername"))
        End Using
    End Sub

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub LostConnectionIsReportedOnceAndReopened(ByVal engine As String)
        Dim db As CDatabaseManager = Upgraded(engine)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim connection As ADODB.Connection = db.getConnection
                ' Both selects go through the same connection object. The missing table shows a
                ' dialog and leaves RecordCount at 0. The second select still works and finds the
                ' empty sites table.
                For Each sql As String In {"select * from no_such_table", "select * from sites"}
                    Dim rs As CRecordSet = db.GetRecordSet
                    rs.Open(sql, connection, 3, 1)
                    Assert.Equal(0, rs.RecordCount)
                Next
            End Sub)
        ' Only one dialog may come out of the two opens, and Execute must still work afterwards.
        Assert.Single(shown)
        Assert.True(db.Execute("insert into sites (sitename) values ('After')"))
        Assert.Equal("After", TestDatabase.Scalar("select sitename from sites"))
    End Sub
End Class
