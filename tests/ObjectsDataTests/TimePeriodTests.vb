''' <summary>
''' Builds time periods of each kind, saves them, and reloads them on both engines.
''' CTimePeriods(True) reads every saved period by ID back as its subclass, whose AllowAccess then
''' decides at a given moment. Changing a period's kind keeps its row. Assigning periods to a tag at
''' a head writes tagsreaderstimeperiods rows and removes them again.
''' </summary>
Public Class TimePeriodTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    ''' <summary>
    ''' Initialise picks the subclass from the kind. The description is derived from the name so the
    ''' reload can be checked.
    ''' </summary>
    Private Shared Function Period(ByVal type As PeriodType, ByVal name As String, ByVal from As Date, ByVal until As Date, ByVal access As CTimePeriodBase.PreventAllowAccessEnum) As CTimePeriodBase
        Dim made As CTimePeriodBase = CTimePeriodBase.Initialise(type)
        made.Name = name
        made.Description = name & " period"
        made.TimeFrom = from
        made.TimeTo = until
        made.AccessType = access
        Return made
    End Function

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub PeriodsAreSavedLoadedAndDecideAtAMomentForTheirTagAndHead(ByVal engine As String)
        Site.Open(engine, Site.Readers & Site.Tag(Site.Anna, 5, 1))
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                ' Office hours run from 08:00 to 17:00 on the days checked below.
                Dim weekly = CType(Period(PeriodType.Weekly, "Office hours", New Date(2026, 1, 1, 8, 0, 0), New Date(2026, 1, 1, 17, 0, 0), CTimePeriodBase.PreventAllowAccessEnum.Allow), CTimePeriodWeekly)
                Dim days As New TreeView
                ' Every day node is checked except Saturday and Sunday, and SetDays reads the
                ' checks.
                For Each day As String In [Enum].GetNames(GetType(CTimePeriodWeekly.DaysOfWeek))
                    days.Nodes.Add(day).Checked = day <> "Saturday" AndAlso day <> "Sunday"
                Next
                weekly.SetDays(days)
                Assert.True(weekly.Save())
                Dim annual = Period(PeriodType.Annual, "Christmas", New Date(2026, 12, 24), New Date(2026, 12, 27), CTimePeriodBase.PreventAllowAccessEnum.Prevent)
                Assert.True(annual.Save())
                Dim onceOff = Period(PeriodType.Once_Off, "Open day", New Date(2026, 3, 1, 8, 0, 0), New Date(2026, 3, 2, 8, 0, 0), CTimePeriodBase.PreventAllowAccessEnum.Allow)
                Assert.True(onceOff.Save())

                ' Loads the three saved periods back from the database.
                Dim periods As New CTimePeriods(True)
                Assert.Equal(3, periods.Count)
                Dim office As CTimePeriodBase = periods.TimePeriod(weekly.ID)
                Assert.IsType(Of CTimePeriodWeekly)(office)
                Assert.Equal("Office hours period", office.Description)
                ' 2 March 2026 is a Monday.
                Assert.True(office.AllowAccess(New Date(2026, 3, 2, 9, 0, 0)))
                Assert.False(office.AllowAccess(New Date(2026, 3, 2, 18, 0, 0)))
                ' The day before is a Sunday, which is unchecked, so access is refused even at
                ' 09:00.
                Assert.False(office.AllowAccess(New Date(2026, 3, 1, 9, 0, 0)))
                ' A weekly period that prevents lets the tag through outside its hours.
                office.AccessType = CTimePeriodBase.PreventAllowAccessEnum.Prevent
                Assert.False(office.AllowAccess(New Date(2026, 3, 2, 9, 0, 0)))
                Assert.True(office.AllowAccess(New Date(2026, 3, 2, 18, 0, 0)))
                Assert.True(office.AllowAccess(New Date(2026, 3, 1, 9, 0, 0)))
                ' An annual period matches the same days in any year: a day inside the range in a
                ' later year is refused, and the day after the range is allowed.
                Assert.False(periods.TimePeriod(annual.ID).AllowAccess(New Date(2031, 12, 25, 12, 0, 0)))
                Assert.True(periods.TimePeriod(annual.ID).AllowAccess(New Date(2031, 12, 28, 12, 0, 0)))
                ' A bound on 29 February still decides in a year without one.
                Assert.True(Period(PeriodType.Annual, "Leap day", New Date(2024, 2, 29), New Date(2024, 3, 2), CTimePeriodBase.PreventAllowAccessEnum.Allow).AllowAccess(New Date(2027, 3, 1, 12, 0, 0)))
                ' A once-off period includes its year, so the same day a year later falls outside
                ' it.
                Assert.True(periods.TimePeriod(onceOff.ID).AllowAccess(New Date(2026, 3, 1, 12, 0, 0)))
                Assert.False(periods.TimePeriod(onceOff.ID).AllowAccess(New Date(2027, 3, 1, 12, 0, 0)))

                ' Changing a period's kind keeps its row.
                Assert.True(office.ModifyTo(PeriodType.Once_Off).Save())
                periods = New CTimePeriods(True)
                Assert.Equal(3, periods.Count)
                Assert.IsType(Of CTimePeriodOnceOff)(periods.TimePeriod(weekly.ID))

                ' Periods assigned to a tag at a head are stored with it and removed again.
                Dim front As CTagReaderRecord = Site.Tags().GetTag(Site.Anna).TagReaderRecords(1)
                ' UpdateTimePeriods replaces the head's list, and the indexer gives the list
                ' object that UpdateDatabase writes.
                Assert.True(front.UpdateTimePeriods(New ArrayList({onceOff.ID}), ChangeSource.Both))
                front(ChangeSource.NotSet).UpdateDatabase()
                ' A fresh list read from the database holds exactly the one period.
                Assert.Equal(onceOff.ID, Assert.Single(New CTagReaderTimePeriodsArrayList(Site.Anna, 1).GetTimePeriods.Cast(Of CTagTimePeriod)).TimePeriodID)
                ' An empty list clears the periods; after UpdateDatabase the table has no rows.
                Assert.True(front.UpdateTimePeriods(New ArrayList, ChangeSource.Both))
                Assert.Empty(front(ChangeSource.NotSet).GetTimePeriods)
                front(ChangeSource.NotSet).UpdateDatabase()
                Assert.Equal("0", Site.Scalar("select count(*) from tagsreaderstimeperiods"))
            End Sub)
        Assert.Empty(shown)
    End Sub
End Class
