''' <summary>Faults once seen in the reader and time-period collections, kept from coming back.</summary>
Public Class SlipTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    <Fact>
    Public Sub ReaderCollectionKeepsControllersEventsAndReplacements()
        Dim db As CDatabaseManager = Site.Open(TestDatabase.FireBird, Site.Readers)
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                ' The controller is told by its HeadNumber column wherever the column stands.
                Dim rs As CRecordSet = db.GetRecordSet
                rs.Open("select readername, readers.* from readers where headnumber = 0", db.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
                Assert.IsType(Of CController)(CReaderFactory.FromRecordSet(rs))
                rs.Close()

                ' A controller's defaults keep its own head and name, and updating the stored
                ' controller from it copies the controller's own settings too.
                Dim defaults As CController = CController.DefaultReader
                Assert.Equal(0, defaults.HeadNumber)
                Assert.Equal("Controller", defaults.ReaderName)
                defaults.Door2OpenAllowedTime = 44
                Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
                Assert.True(readers.UpdateReader(defaults))
                Assert.Equal(44, CType(readers.GetReader(0), CController).Door2OpenAllowedTime)

                Dim replacement As CReader = CReaderFactory.FromHeadNumber(2)
                replacement.ID = 3
                readers.GetReaderByID(3) = replacement
                Assert.Same(replacement, readers.GetReader(2))

                ' After a refresh the readers' events still reach the collection's listeners.
                Dim heard As New List(Of String)
                AddHandler readers.ReaderComingOnline, Sub(r) heard.Add("online " & r.HeadNumber)
                CReadersSingleton.RefreshReaders()
                Assert.Equal("Back door", readers.GetReader(2).ReaderName)
                readers.GetReader(1).UpdateReaderStatus(CType(Site.Received(2, 1, 1), CComPing))
                Assert.Equal(New String() {"online 1"}, heard)
            End Sub)
        Assert.Empty(shown)
    End Sub

End Class

Public Class TimePeriodListTests
    <Fact>
    Public Sub TimePeriodIsReplacedByItsID()
        Dim periods As New CTimePeriods
        periods.Add(CTimePeriodBase.Initialise(CTimePeriodBase.TimePeriodType.Annual))
        periods(0).ID = 5
        Dim replacement As CTimePeriodBase = CTimePeriodBase.Initialise(CTimePeriodBase.TimePeriodType.Once_Off)
        replacement.ID = 5
        periods.TimePeriod(5) = replacement
        Assert.Same(replacement, periods.TimePeriod(5))
    End Sub
End Class
