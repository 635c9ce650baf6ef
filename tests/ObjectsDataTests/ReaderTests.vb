''' <summary>
''' Checks the readers singleton. It loads database rows into reader objects by head, lists them in
''' several filtered views, writes changed settings back and deletes readers. It also checks how
''' status frames and pings update a reader's state and raise its alarm events. Each test opens a
''' fresh database; Dispose stops the singletons and their timers so the next GetInstance reloads.
''' The writing test runs on both database engines.
''' </summary>
Public Class ReaderTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    <Fact>
    Public Sub ReadersLoadIntoTheirHeadsAndAreListed()
        Site.Open(TestDatabase.FireBird, Site.Readers)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
                ' Head 0 loads as a CController and the others as CReader.
                Assert.IsType(Of CController)(readers.GetReader(0))
                Assert.Equal("Main controller", readers.GetReader(0).ReaderName)
                Assert.IsType(Of CReader)(readers.GetReader(2))
                Assert.Equal("Back door", readers.GetReader(2).ReaderName)
                ' Database ID 3 belongs to head 2, so IDs and head numbers differ.
                Assert.Equal(2, readers.GetReaderByID(3).HeadNumber)
                ' Head 5 has no row but still exists, with a default name.
                Assert.Equal("Reader 5", readers.GetReader(5).ReaderName)
                Assert.Null(readers.GetReader(254))

                ' 32 readers exist in all, not only the three from the database.
                Assert.Equal(32, readers.getAllReaders.Count)
                Assert.Equal(New Integer() {0, 1, 2}, readers.getDatabaseReaders.Cast(Of CReader).Select(Function(r) CInt(r.HeadNumber)))
                Assert.Same(readers.GetReader(0), Assert.Single(readers.getControllers))
                Assert.Empty(readers.getOnlineReaders)
                readers.GetReader(5).IsOnline = True
                Assert.Same(readers.GetReader(5), Assert.Single(readers.getOnlineReaders))
                ' The three database readers plus online head 5.
                Assert.Equal(4, readers.getOnlineAndDatabaseReaders.Count)
                Dim items = readers.getDatabaseReadersDataSource(True).Cast(Of Singletons.CListControlMember)
                Assert.Equal(New String() {"Main controller", "Front door", "Back door", "Take Up Head"}, items.Select(Function(i) i.DisplayName))
                ' With True, the list ends with a Take Up Head entry valued 254, even though
                ' GetReader(254) returned Nothing.
                Assert.Equal("254", items.Last.Value)
                Assert.Equal(New String() {"Reader 5", "Take Up Head"}, readers.getOnlineReadersDataSource(True).Cast(Of Singletons.CListControlMember).Select(Function(i) i.DisplayName))
                Assert.Equal("Main controller", Assert.Single(readers.getControllersDataSource).DisplayName)
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Theory>
    <InlineData(TestDatabase.FireBird)>
    <InlineData(TestDatabase.MySQL)>
    Public Sub ChangedReaderSettingsAreSavedAndReadersDeleted(ByVal engine As String)
        Site.Open(engine, Site.Readers)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
                Dim front As CReader = readers.GetReader(1)
                ' Setting a value with ChangeSource.Controller marks the reader for syncing to the
                ' database.
                front.Door1HoldOffTime(ChangeSource.Controller) = 20
                Dim back As CReader = readers.GetReader(2)
                back.ReaderName(ChangeSource.Controller) = "Loading bay"
                Dim controller = CType(readers.GetReader(0), CController)
                controller.Channel2Name(ChangeSource.Controller) = "Gate"
                ' Head 6 has no row, so naming it marks it for insertion.
                Dim added As CReader = readers.GetReader(6)
                added.ReaderName(ChangeSource.Controller) = "Side door"
                Assert.True(front.SyncToDatabase AndAlso back.SyncToDatabase AndAlso controller.SyncToDatabase AndAlso added.SyncToDatabase)

                ' Each flagged reader is written out and its flag cleared; a new reader is
                ' inserted and given its ID.
                readers.WriteInfoToDatabase()
                Assert.Equal("20", Site.Scalar("select door1holdofftime from readers where id = 2"))
                Assert.Equal("Loading bay", Site.Scalar("select readername from readers where id = 3"))
                Assert.Equal("Gate", Site.Scalar("select channel2name from readers where id = 1"))
                ' Only the columns that differ are written: a column left empty that the reader
                ' reads as its default stays empty.
                Assert.Equal("1", Site.Scalar("select count(*) from readers where id = 2 and description is null"))
                Assert.False(front.SyncToDatabase)
                Assert.True(added.IsInDatabase)
                Assert.Equal(added.ID.ToString, Site.Scalar("select id from readers where headnumber = 6"))
                Assert.Equal("Side door", Site.Scalar("select readername from readers where headnumber = 6"))

                ' Deletion is by database ID; it removes the row and clears IsInDatabase, and an
                ' unknown ID returns False.
                Assert.True(readers.DeleteReader(added.ID))
                Assert.False(added.IsInDatabase)
                Assert.Equal("0", Site.Scalar("select count(*) from readers where headnumber = 6"))
                Assert.False(readers.DeleteReader(99))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub StatusAndPingsTrackTheReaderAndRaiseItsAlarms()
        Site.Open(TestDatabase.FireBird, Site.Readers)
        Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
        Dim heard As New List(Of String)
        AddHandler readers.ReaderComingOnline, Sub(r) heard.Add("online " & r.HeadNumber)
        AddHandler readers.ReaderGoingOffline, Sub(r) heard.Add("offline " & r.HeadNumber)
        AddHandler readers.ReaderDoorForcedOpen, Sub(r) heard.Add("forced " & r.HeadNumber)
        AddHandler readers.ReaderDoorForcedOpenHasBeenReset, Sub(r) heard.Add("reset " & r.HeadNumber)
        AddHandler readers.ReaderDoorLeftOpen, Sub(r) heard.Add("left open " & r.HeadNumber)
        AddHandler readers.ReaderDoorLeftOpenHasClosed, Sub(r) heard.Add("closed " & r.HeadNumber)
        AddHandler readers.ReaderFireReceived, Sub(r) heard.Add("fire " & r.HeadNumber)
        AddHandler readers.ReaderPanicReceived, Sub(r) heard.Add("panic " & r.HeadNumber)
        AddHandler readers.ReaderFRXReceived, Sub(r) heard.Add("frx " & r.HeadNumber)
        Dim front As CReader = readers.GetReader(1)

        ' A ping whose last byte is 1 brings head 1 online and returns True; the same ping again
        ' changes nothing and returns False, and one ending in 0 takes it offline.
        Assert.True(front.UpdateReaderStatus(CType(Site.Received(2, 1, 1), CComPing)))
        Assert.True(front.IsOnline)
        Assert.False(front.UpdateReaderStatus(CType(Site.Received(2, 1, 1), CComPing)))
        ' Door 1 forced open with the fire input on, the voltage too low.
        Assert.True(front.UpdateReaderStatus(Site.Status(1, &H14, &H2, tag:=0)))
        Assert.True(front.IsInAlarmCondition AndAlso front.IsVoltageTooLow AndAlso front.IsDoor1ForcedOpen)
        ' Left open, then panic and a free-exit pulse, then everything clear.
        front.UpdateReaderStatus(Site.Status(1, &H10, &H10, tag:=0))
        front.UpdateReaderStatus(Site.Status(1, &H88, 0, tag:=0))
        Assert.False(front.IsDoor1ForcedOpen)
        ' The forced-open time is measured from when the door was forced until it was reset.
        Assert.True(front.DoorForcedOpenDuration >= TimeSpan.Zero)
        ' Repeating the same status changes nothing, so the method returns False.
        Assert.False(front.UpdateReaderStatus(Site.Status(1, &H88, 0, tag:=0)))
        front.UpdateReaderStatus(CType(Site.Received(2, 1, 0), CComPing))
        Assert.False(front.IsOnline)
        ' The order shows each status change raising its events in turn, with fire before forced
        ' open.
        Assert.Equal(New String() {"online 1", "fire 1", "forced 1", "left open 1", "panic 1", "reset 1", "closed 1", "frx 1", "offline 1"}, heard)

        ' Door 2 is the controller's own.
        Dim controller = CType(readers.GetReader(0), CController)
        ' Here the status is given a third flag byte, from which the controller reads door 2.
        Assert.True(controller.UpdateReaderStatus(Site.Status(0, 0, 0, &H40, tag:=0)))
        Assert.True(controller.IsDoor2Open)

        ' With no word from the head for the offline time, it goes offline by itself.
        heard.Clear()
        ' The private offline timer is shortened to 300 ms by reflection. The ping brings the head
        ' online and starts the timer; with no further frames it fires and takes the head offline.
        Dim timer = CType(GetType(CReader).GetField("_OfflineTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(front), RestartTimer)
        timer.Interval = 300
        front.UpdateReaderStatus(CType(Site.Received(2, 1, 1), CComPing))
        Assert.True(TestEnvironment.WaitFor(Function() Not front.IsOnline))
        Assert.Equal(New String() {"online 1", "offline 1"}, heard)
    End Sub
End Class
