''' <summary>
''' Checks how the tag store decides access for a head status read, and how access groups bar
''' employees by time period. Each test builds its own database with Site.Open and runs its checks
''' inside TestEnvironment.CloseDialogs, which closes and returns any dialog raised; the test then
''' asserts that none appeared. Decide is the step most checks share. It builds a status read for a
''' head and a tag, hands it to AllowAccess, and returns the short reason that the store writes back
''' onto that read. Dispose runs after every test, so the singletons started by one test are stopped
''' before the next opens its own database.
''' </summary>
Public Class AccessTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the singletons and timers that Open and Tags started, so the next test's
        ' GetInstance loads from its own database.
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    ''' <summary>The short reason for a read of the tag at the head, after the store decided it.</summary>
    Private Shared Function Decide(ByVal tags As CTagObjects, ByVal head As Byte, Optional ByVal tag As Long = Site.Anna) As String
        ' Although flag 0 is passed, Status ORs bit 0 into it and appends the tag's serial,
        ' because the tag is nonzero.
        Dim read As CComHeadStatusRequest = Site.Status(head, 0, tag:=tag)
        Dim answer As CComAccessGrantedDenied = Nothing
        ' AllowAccess fills answer by reference, but Decide returns only the reason left on the
        ' read.
        tags.AllowAccess(read, answer)
        Return read.ShortAccessDeniedReason
    End Function

    <Fact>
    Public Sub AccessIsDecidedForTheTagAtTheHeadAndTheAnswerCarriesTheReasons()
        ' Anna gets tag index 5 and one tagsreaders row with 1 as its reader; the assertions below
        ' show this grants head 1 and refuses head 2.
        Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1))
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim read As CComHeadStatusRequest = Site.Status(1, 0)
                Dim answer As CComAccessGrantedDenied = Nothing
                tags.AllowAccess(read, answer)
                Assert.True(read.AccessAllowed)
                Assert.Equal("Access Granted", read.ShortAccessDeniedReason)
                ' The reply is packaged and compared byte for byte, which pins its exact form for
                ' a grant.
                Assert.Equal("A0 01 80 00 00 00 00 00 00 05 00", Site.Hex(answer))
                ' A grant stamps the read's transaction time on the tag's record for that reader;
                ' the timed APB and time lock checks in the next test set this same field
                ' themselves.
                Assert.Equal(read.TransactionTime, tags.GetTag(Site.Anna).TagReaderRecords(1).LastSuccessfulTransactionTime)

                read = Site.Status(2, 0)
                ' The same answer variable is passed again and replaced by the refusal frame.
                tags.AllowAccess(read, answer)
                Assert.False(read.AccessAllowed)
                Assert.Equal("Access to reader disallowed", read.ShortAccessDeniedReason)
                Assert.Equal("Tag " & Site.Anna & " does not have access to reader 2", read.VerboseAccessDeniedReason)
                Assert.Equal("A0 02 08 00 00 00 00 00 00 05 00", Site.Hex(answer))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub EachRuleRefusesWithItsReason()
        ' Anna has records for readers 1 and 2; Ben has index 0, and 1003 has index 7, so each
        ' refusal below can be reached with its own tag.
        Dim db As CDatabaseManager = Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1, 2) & Site.Tag(Site.Ben, 0, 1) & Site.Tag(1003, 7, 1))
        ' Written before the store loads, so this is the period the store later lists in
        ' TimeBarringInfo for the time-barring checks.
        db.Execute("insert into timeperiods (timeperiodname, timein, timeout, datein, dateout, timeperiodtype, applytoalltags, allowaccess) values ('Closed', '00:00:00', '00:00:00', '2000-01-01', '2100-01-01', 2, '0', 1)")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim anna As CTagObject = tags.GetTag(Site.Anna)
                Dim front As CTagReaderRecord = anna.TagReaderRecords(1)
                Dim back As CTagReaderRecord = anna.TagReaderRecords(2)
                ' 4242 has no emptags row at all.
                Assert.Equal("Tag not in PC Database", Decide(tags, 1, 4242))
                Assert.Equal("Tag not in controller", Decide(tags, 1, Site.Ben))
                ' Flagging the loaded object is enough; nothing is written to the database.
                tags.GetTag(1003).Deleted = True
                Assert.Equal("Tag waiting to be deleted", Decide(tags, 1, 1003))
                anna.Suspended = True
                Assert.Equal("Suspended", Decide(tags, 1))
                anna.Suspended = False

                ' Structured APB: level 0 passes up to a level-1 reader once, then no more.
                front.APBEnabled = True
                ' Anna starts at APB level 0 with the seeded structured setting, so a level-1
                ' reader is one step up and is granted once, raising her level to 1.
                front.APBLevel = 1
                Assert.Equal("Access Granted", Decide(tags, 1))
                Assert.Equal(1, anna.CurrentAPBLevel)
                ' Now that her level equals the reader's, the same reader refuses.
                Assert.Equal("APB rules violated", Decide(tags, 1))
                ' A free pass lets the tag through once.
                anna.OneFreeAPBPass = True
                Assert.Equal("Access Granted", Decide(tags, 1))
                ' The free pass is spent by that grant.
                Assert.False(anna.OneFreeAPBPass)
                ' Freefall down: a tag passes a reader below its level only.
                back.APBEnabled = True
                back.APBStructuredFreefall = CTagReaderRecord.StructuredFreeFallEnum.FreeFall
                back.APBUpDown = CTagReaderRecord.UpDownEnum.Down
                back.APBLevel = 1
                ' With a down free-fall reader, level 1 is not below her current level 1, so she
                ' is refused; at level 0 she passes and her level drops to 0.
                Assert.Equal("APB rules violated", Decide(tags, 2))
                back.APBLevel = 0
                Assert.Equal("Access Granted", Decide(tags, 2))
                Assert.Equal(0, anna.CurrentAPBLevel)
                back.APBEnabled = False
                ' Timed APB: once the time has passed since the last pass, a tag at or above
                ' the reader's level passes; within it the APB rule applies.
                front.TimedAPBEnabled = True
                ' Only the time of day matters here, which gives a 30-second window; the last pass
                ' was an hour ago, so the window has elapsed.
                front.TimedAPBTime = New Date(1, 1, 1, 0, 0, 30)
                front.LastSuccessfulTransactionTime = Now.AddHours(-1)
                anna.CurrentAPBLevel = 1
                Assert.Equal("Access Granted", Decide(tags, 1))
                ' The grant just given reset the last pass to now, so this read falls within the
                ' 30 seconds and the APB rule refuses it at level 1.
                Assert.Equal("APB rules violated", Decide(tags, 1))
                front.APBEnabled = False

                ' Limited uses: the last use is granted and counted down.
                front.LimitedUsesEnabled = True
                front.LimitedUsesCounter = 1
                ' LimitedUsesCounter picks counter 1, so a value of 1 allows one grant, which
                ' leaves 0 and refuses the next read.
                anna.CounterCurrentValue(1) = 1
                Assert.Equal("Access Granted", Decide(tags, 1))
                Assert.Equal(0, anna.CounterCurrentValue(1))
                Assert.Equal("Limited uses exhausted", Decide(tags, 1))
                front.LimitedUsesEnabled = False

                ' Time lock: no second pass within five minutes.
                front.TimeLockEnabled = True
                ' This gives a five-minute lock; the last pass an hour ago is well outside it, so
                ' the first read passes and resets the time the second read is checked against.
                front.TimeLockTime = New Date(1, 1, 1, 0, 5, 0)
                front.LastSuccessfulTransactionTime = Now.AddHours(-1)
                Assert.Equal("Access Granted", Decide(tags, 1))
                Assert.Equal("Time locked", Decide(tags, 1))
                front.TimeLockEnabled = False

                anna.TagExpiryEnabled = True
                ' The validity window ended a day ago.
                anna.TagValidFrom = Now.AddDays(-2)
                anna.TagValidTo = Now.AddDays(-1)
                Assert.Equal("Expired", Decide(tags, 1))
                anna.TagExpiryEnabled = False
                ' Expiry is checked again now that it is disabled, before the remaining checks,
                ' which expect a grant.
                anna.CheckExpiry()

                ' Time barring: every period assigned to the head must allow; a removed one no
                ' longer counts.
                anna.TimeBarringEnabled = True
                ' Both the tag and the head must have time barring on before the head's periods
                ' are applied.
                front.TimeBarringEnabled = True
                Dim closed As Integer = tags.TimeBarringInfo(0).ID
                ' UpdateTimePeriods takes a list of period IDs; assigning 'Closed' refuses the
                ' read, and an empty list lifts the bar.
                front.UpdateTimePeriods(New ArrayList({closed}))
                Assert.Equal("Time-barred", Decide(tags, 1))
                front.UpdateTimePeriods(New ArrayList)
                Assert.Equal("Access Granted", Decide(tags, 1))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub AccessGroupsBarTheirEmployeesOutsideTheirTimePeriods()
        ' Anna (9) is in an enabled group whose access to area 7 is limited to a period around
        ' now and to area 8 to a period later today; employee 10 is only in a disabled group.
        Dim around As String = String.Format("'{0:HH:mm:ss}', '{1:HH:mm:ss}'", Now.AddHours(-1), Now.AddHours(1))
        Dim later As String = String.Format("'{0:HH:mm:ss}', '{1:HH:mm:ss}'", Now.AddHours(1), Now.AddHours(2))
        ' Employee 9 is in the enabled group 1, employee 10 only in the disabled group 2, and
        ' employee 11 in neither.
        Dim db As CDatabaseManager = Site.Open(TestDatabase.FireBird,
            "insert into accessgroups (accessgroupname, disabled) values ('Staff', '0');" &
            "insert into accessgroups (accessgroupname, disabled) values ('Visitors', '1');" &
            "insert into accessgroupemp (accessgroupid, empid) values (1, 9);" &
            "insert into accessgroupemp (accessgroupid, empid) values (2, 10);" &
            "insert into timeperiods (timeperiodname, timein, timeout, dayofweekid) values ('Now', " & around & ", 8);" &
            "insert into timeperiods (timeperiodname, timein, timeout, dayofweekid) values ('Later', " & later & ", 8);" &
            "insert into access (areaid, accessgroupid, timeperiodid) values (7, 1, 1);" &
            "insert into access (areaid, accessgroupid, timeperiodid) values (8, 1, 2);")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                ' The barring object reads its tables when created, so later database changes
                ' reach it only through the Refresh calls.
                Dim barring As New CTimeBarring
                Assert.True(barring.EmployeeHasTimeBarringAssociated(9))
                Assert.False(barring.EmployeeHasTimeBarringAssociated(10))
                ' Employee 10 counts as unassociated because its only group is disabled; 11
                ' belongs to no group.
                Assert.False(barring.EmployeeHasTimeBarringAssociated(11))
                Assert.True(barring.AllowAccess(9, 7, Site.Status(1, 0)))
                Dim read As CComHeadStatusRequest = Site.Status(1, 0)
                ' A refusal also writes its reason onto the read passed in.
                Assert.False(barring.AllowAccess(9, 8, read))
                Assert.Equal("Time-barred", read.ShortAccessDeniedReason)
                ' A group with no period for the area is not restricted there.
                Assert.True(barring.AllowAccess(9, 5, Site.Status(1, 0)))
                ' Employee 10 is still refused at area 7, while 11, in no group, is let through.
                Assert.False(barring.AllowAccess(10, 7, Site.Status(1, 0)))
                Assert.True(barring.AllowAccess(11, 7, Site.Status(1, 0)))

                ' The tables are snapshots until refreshed.
                db.Execute("update access set timeperiodid = 1 where areaid = 8")
                ' The update is not seen yet, so area 8 still follows the later period.
                Assert.False(barring.AllowAccess(9, 8, Site.Status(1, 0)))
                barring.RefreshAccessTable()
                Assert.True(barring.AllowAccess(9, 8, Site.Status(1, 0)))
                ' Period 1's day is switched to a value picked by whether today is Sunday; after
                ' the refresh, the assertion shows area 8 is no longer allowed now.
                db.Execute("update timeperiods set dayofweekid = " & If(Now.DayOfWeek = DayOfWeek.Sunday, 2, 1) & " where id = 1")
                barring.RefreshTimePeriodsTable()
                Assert.False(barring.AllowAccess(9, 8, Site.Status(1, 0)))
                db.Execute("update accessgroups set disabled = '1' where id = 1")
                ' With group 1 disabled and the table refreshed, employee 9 has no time barring
                ' left.
                barring.RefreshAccessGroupEmpTable()
                Assert.False(barring.EmployeeHasTimeBarringAssociated(9))
            End Sub)
        Assert.Empty(shown)
    End Sub
End Class
