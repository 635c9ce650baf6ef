''' <summary>
''' Checks the timing classes: periods that raise status events as their start and end pass, a
''' long-distance expiry whose waiting thread stays alive, and an expiry whose date can be moved.
''' Events are collected into lists and awaited with TestEnvironment.WaitFor, since they arrive off
''' the test thread.
''' </summary>
Public Class ExpiryTests
    <Fact>
    Public Sub APeriodRaisesItsEventsAsItStartsAndEnds()
        Dim changes As New List(Of String)
        ' The dates are given in reverse, yet DateFrom ends up before DateTo, so both events come
        ' within about 600 ms; the 7 returns as the event's Counter.
        Dim period As New CPeriod(Now.AddMilliseconds(600), Now.AddMilliseconds(300), 7)
        Dim record As CPeriod.PeriodStatusChangedEventHandler = Sub(sender, e)
                                                                    ' The handler runs off the test thread while WaitFor
                                                                    ' reads the count, so additions are locked.
                                                                    SyncLock changes
                                                                        changes.Add(e.Descriptor.ToString & " " & e.Counter)
                                                                    End SyncLock
                                                                End Sub
        AddHandler period.PeriodStatusChanged, record
        Assert.Equal(Descriptor.BeforePeriod, period.PeriodDescriptor)
        Assert.True(period.DateFrom < period.DateTo)
        Dim periods As New CPeriods
        ' Unlike the self-checking period below, this one is handed to a CPeriods collection
        ' before its events are awaited.
        periods.Add(period)
        Assert.True(TestEnvironment.WaitFor(Function() changes.Count = 2))
        Assert.Equal(New String() {"WithinPeriod 7", "AfterPeriod 7"}, changes)
        Assert.Equal(Descriptor.AfterPeriod, period.PeriodDescriptor)

        ' A self-checking period, once started, marks its own start and end.
        changes.Clear()
        Dim selfChecking As New CPeriodSelfChecking(Now.AddMilliseconds(300), Now.AddMilliseconds(600), 8)
        AddHandler selfChecking.PeriodStatusChanged, record
        selfChecking.Start()
        Assert.True(TestEnvironment.WaitFor(Function() changes.Count = 2))
        Assert.Equal(New String() {"WithinPeriod 8", "AfterPeriod 8"}, changes)
        ' An expiry weeks ahead waits longer than a single wait can: its thread is still waiting.
        Dim distant As New CTimedExpirySelfChecking(Now.AddDays(30))
        distant.Start()
        Threading.Thread.Sleep(200)
        ' The private thread is read by reflection; still being alive 200 ms after Start shows it
        ' is waiting for a date 30 days away.
        Dim waiting = GetType(CTimedExpirySelfChecking).GetField("_aThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.True(CType(waiting.GetValue(distant), Threading.Thread).IsAlive)

        ' A date moved back into the future clears the expiry and says so.
        Dim heard As New List(Of String)
        Dim expiry As New CTimedExpiry(Now.AddHours(-1))
        Assert.True(expiry.IsExpired)
        AddHandler expiry.ExpiryDateChanged, Sub(sender, e) heard.Add("date changed")
        AddHandler expiry.Expired, Sub(sender, e) heard.Add("expired " & e.IsExpired)
        ' Moving the date an hour ahead raises the date change first, then Expired with IsExpired
        ' False.
        expiry.ExpiryDate = Now.AddHours(1)
        Assert.False(expiry.CheckExpiry)
        Assert.Equal(New String() {"date changed", "expired False"}, heard)
    End Sub
End Class
