''' <summary>
''' Checks the in-memory tag collection and transaction logging on both database engines. Seeded
''' rows are read into CTagObjects, and changes made under a ChangeSource are held in memory until
''' WriteInfoToDatabase pushes them to emptags, tagscounters, tagsreaders and
''' tagsreaderstimeperiods. Tag reads and reader events become rows in transactions, written by
''' writer objects; the test polls for those rows. Copying, bulk access updates and deletion go
''' through the same collection and set its sync flags. Each body runs inside CloseDialogs, and
''' Dispose resets the site and test database after every test.
''' </summary>
Public Class TagTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    ''' <summary>
    ''' Runs once against Firebird and once against MySQL.
    ''' </summary>
    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub TagReadsAndReaderEventsAreLoggedAsTransactions(ByVal engine As String)
        Dim db As CDatabaseManager = Site.Open(engine, Site.Readers & Site.Tag(Site.Anna, 5, 1))
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
                ' A read at head 1; it lands below as readerid 2, so the head number and reader id
                ' differ.
                Dim read As CComHeadStatusRequest = Site.Status(1, 0)
                read.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Suspended, "The tag has been suspended")
                ' Constructing each writer sends its row on; the test waits for all three rows
                ' below rather than reading right away.
                Dim logged As New CWriteToTransactionsTable(read)
                Dim front As CReader = readers.GetReader(1)
                Dim online As New CWriteReaderInfoToTransactionsTable(New Date(2026, 3, 4, 5, 6, 7), front, CWriteReaderInfoToTransactionsTable.TransactionTypesEnum.Reader_Coming_On_Line)
                ' A read at the take-up head, which is no reader in the list.
                Dim takeUp As New CWriteToTransactionsTable(Site.Status(254, 0))
                ' Waits up to 10 s for the three rows: the denied read, the reader coming online
                ' and the take-up head read.
                Assert.True(TestEnvironment.WaitFor(Function() Site.Scalar("select count(*) from transactions") = "3", 10000))

                Dim row As DataRowView = db.GetDataView("select * from transactions where tagno = " & Site.Anna & " and readerid = 2")(0)
                Assert.Equal("The tag has been suspended", row("comments"))
                ' Transfer is not allowed, the type is 1, and the employee fields come from the
                ' tag's employee 9.
                Assert.Equal(New String() {"0", "1", "9", "Smith", "Anna", "Annie", "E9", "1"}, {"transferallowed", "transactiontypeid", "empid", "emplastname", "empfirstname", "empknownas", "empno", "readerinternalheadnumber"}.Select(Function(c) Convert.ToString(row(c))))
                ' Compared as formatted strings to the second, so any sub-second part is ignored.
                Assert.Equal(read.TransactionTime.ToString("yyyy-MM-dd HH:mm:ss"), CDate(row("transactiontime")).ToString("yyyy-MM-dd HH:mm:ss"))

                ' Type 5 is the coming-online row; its comment is the reader's name with its head
                ' in brackets.
                row = db.GetDataView("select * from transactions where transactiontypeid = 5")(0)
                Assert.Equal("Front door (1) coming online.", row("comments"))
                Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), CDate(row("transactiontime")))
                Assert.Equal(2, Convert.ToInt32(row("readerid")))

                row = db.GetDataView("select * from transactions where readerinternalheadnumber = 254")(0)
                ' A head with no reader is logged with readerid -1 and a comment naming the head,
                ' ending in "No reason set" because no reason was given.
                Assert.Equal(-1, Convert.ToInt32(row("readerid")))
                Assert.Equal("Remote Slave Head Number 254 not found in database. No reason set", row("comments"))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub TagsAreKeptInMemoryAndWrittenBack(ByVal engine As String)
        ' Site.Anna has index 5 with reader 1 and counter 1 at 3; Site.Ben has index 6.
        Dim db As CDatabaseManager = Site.Open(engine, Site.Readers & Site.Tag(Site.Anna, 5, 1) & Site.Tag(Site.Ben, 6) &
            "insert into tagscounters (tagno, counternumber, countercurrentvalue, counterpreviousvalue, countername) values (" & Site.Anna & ", 1, 3, 3, 'Canteen');")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim anna As CTagObject = tags.GetTag(Site.Anna)
                Assert.Equal(9, anna.EmployeeID)
                Assert.Same(anna, tags.GetTagByIndex(5))
                ' Reader 1 has a record with access, and head 2 has none.
                Assert.True(anna.TagReaderRecords(1).AllowAccess)
                Assert.Null(anna.TagReaderRecords(2))
                Assert.Equal(3, anna.CounterCurrentValue(1))
                Assert.Equal("Canteen", anna.CounterName(1))
                ' The numbers come back with Site.Ben first.
                Assert.Equal(New Long() {Site.Ben, Site.Anna}, tags.GetAllTagNumbers.Cast(Of Long))
                ' Both seeded tags belong to employee 9.
                Assert.Equal(2, tags.GetTagsForEmployee(9).Count)
                Assert.Equal(Site.Anna, CLng(Assert.Single(tags.GetTagsForAReader(1, CTagObjects.ListTypeEnum.Access))))
                Assert.Equal(6, tags.GetMaxIdentityNumber)
                ' A fresh load has nothing flagged for the controller.
                Assert.Empty(tags.GetChangedTagsWRTController)

                ' Changes made in memory reach all four tables.
                anna.Suspended(ChangeSource.Controller) = True
                anna.CounterCurrentValue(2, ChangeSource.Controller) = 4
                Dim back As New CTagReaderRecord(Site.Anna, 2, False)
                back.AllowAccess = True
                anna.AddReaderSetting(back, ChangeSource.Controller)
                ' Assigns time period 7 to the new head 2 record.
                anna.TagReaderRecords(2).UpdateTimePeriods(New ArrayList({7}), ChangeSource.Controller)
                tags.WriteInfoToDatabase(Nothing)
                Assert.Equal("1", Site.Scalar("select suspended from emptags where tagno = " & Site.Anna))
                Assert.Equal("4", Site.Scalar("select countercurrentvalue from tagscounters where tagno = " & Site.Anna & " and counternumber = 2"))
                Assert.Equal("1", Site.Scalar("select access from tagsreaders where tagno = " & Site.Anna & " and readerid = 2"))
                ' Every reader in the database gets a row.
                Assert.Equal("0", Site.Scalar("select access from tagsreaders where tagno = " & Site.Anna & " and readerid = 0"))
                Assert.Equal("7", Site.Scalar("select timeperiodid from tagsreaderstimeperiods where tagno = " & Site.Anna & " and headnumber = 2"))

                ' A tag added to the database later is read in by its number, flags included.
                db.Execute("insert into emptags (tagno, empid, tagindex, deleted, changed, suspended, onefreeapbgo, timebarringenabledfortag) values (1003, 9, 7, '0', '1', '0', '1', '1')")
                tags.AddTag(1003, ChangeSource.Database)
                Assert.True(tags.GetTag(1003).OneFreeAPBPass)
                Assert.True(tags.GetTag(1003).TimeBarringEnabled)
                ' Columns left out of the insert read as False.
                Assert.False(tags.GetTag(1003).TagExpiryEnabled)
                Assert.True(tags.GetTag(1003).SyncToController)

                ' A deleted tag leaves memory and all four tables.
                Dim ben As CTagObject = tags.GetTag(Site.Ben)
                ' The tag is marked deleted for both sides and ready for the database before the
                ' write, which then removes it from memory and emptags.
                ben.Deleted(ChangeSource.Both) = True
                ben.ReadyToDeleteFromDatabase = True
                tags.WriteInfoToDatabase(Nothing)
                Assert.Null(tags.GetTag(Site.Ben))
                Assert.Equal("0", Site.Scalar("select count(*) from emptags where tagno = " & Site.Ben))
                ' DeleteTag returns True for a known tag and drops it from memory at once.
                Assert.True(tags.DeleteTag(1003))
                Assert.Null(tags.GetTag(1003))

                ' Firebird refuses a counter name too long for its column, and the tag stays to be
                ' written; MariaDB (not in strict mode) cuts the name to fit.
                anna.CounterName(3, ChangeSource.Controller) = New String("x"c, 60)
                tags.WriteInfoToDatabase(Nothing)
                ' On Firebird the tag stays flagged to be written, so the flag is True; on MySQL
                ' it is written and the flag is False.
                Assert.Equal(engine = TestDatabase.FireBird, anna.SyncToDatabase)
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub TagSettingsAreCopiedAndAccessIsUpdatedInBulk()
        ' Site.Anna has index 5, reader 1, counter 1 at 5 named 'Canteen', and rights 1; Site.Ben
        ' has index 6 and reader 2.
        Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1) & Site.Tag(Site.Ben, 6, 2) &
            "insert into tagscounters (tagno, counternumber, countercurrentvalue, counterpreviousvalue, countername) values (" & Site.Anna & ", 1, 5, 5, 'Canteen');" &
            "update emptags set tagrights = 1 where tagno = " & Site.Anna & ";")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim anna As CTagObject = tags.GetTag(Site.Anna)
                Dim ben As CTagObject = tags.GetTag(Site.Ben)
                ' A copy without a list copies the rights, reader records and counters onto
                ' Site.Ben.
                tags.CopyTag(CStr(Site.Anna), CStr(Site.Ben))
                Assert.Equal(1, ben.TagRights)
                Assert.True(ben.TagReaderRecords(1).AllowAccess)
                Assert.True(ben.TagReaderRecords(2).AllowAccess)
                Assert.Equal(5, ben.CounterCurrentValue(1))
                Assert.Equal("Canteen", ben.CounterName(1))
                ' The source is only read.
                Assert.Equal(1, anna.ReaderSettingsCount)
                Assert.False(anna.SyncToController)

                ' Only the checked settings are copied, and only the checked readers are kept.
                anna.TagRights = 0
                anna.TagReaderRecords(1).LimitedUsesEnabled = True
                anna.CounterName(1) = "Gym"
                anna.CounterCurrentValue(1) = 9
                ' The paths take the form "Readers\<reader name> - <head>\<setting>" and
                ' "Counters\Counter n\<field>". Only reader 1's limited-uses flag and counter 1's
                ' name are copied, so the rights stay 1 and the counter value stays 5. Site.Ben's
                ' reader 2 record is dropped because its reader is not in the list.
                tags.CopyTag(CStr(Site.Anna), CStr(Site.Ben), New ArrayList({"Readers\Front door - 1\Limited Uses Enabled", "Counters\Counter 1\Name"}))
                Assert.Equal(1, ben.TagRights)
                Assert.True(ben.TagReaderRecords(1).LimitedUsesEnabled)
                Assert.Null(ben.TagReaderRecords(2))
                Assert.Equal("Gym", ben.CounterName(1))
                Assert.Equal(5, ben.CounterCurrentValue(1))

                ' Turns access off at reader 1 and offline association on at reader 3, a head with
                ' no record before; the update sets both sync flags.
                Assert.True(tags.BulkUpdateTagInformation(New List(Of CUpdateTagAccessInfo) From {
                    New CUpdateTagAccessInfo(Site.Ben, CUpdateTagAccessInfo.AccessTypeEnum.Access, False, 1),
                    New CUpdateTagAccessInfo(Site.Ben, CUpdateTagAccessInfo.AccessTypeEnum.Offline, True, 3)}))
                Assert.False(ben.TagReaderRecords(1).AllowAccess)
                Assert.True(ben.TagReaderRecords(3).OfflineAssociation)
                Assert.True(ben.SyncToController AndAlso ben.SyncToDatabase)
                ' Unknown tag 4242 makes the whole call return False.
                Assert.False(tags.BulkUpdateTagInformation(New List(Of CUpdateTagAccessInfo) From {New CUpdateTagAccessInfo(4242, CUpdateTagAccessInfo.AccessTypeEnum.Access, True, 1)}))
            End Sub)
        Assert.Empty(shown)
    End Sub
End Class
