''' <summary>
''' Drives CConnectObject through a controller synchronisation, one received frame at a time. A
''' connect frame either opens a session or is refused, and version information follows it. The
''' controller's reader (83) and tag (82) records are then merged into the in-memory collections,
''' and 84, 85 and 86 frames make the PC send its changed tags and readers and finish. Each test
''' seeds a Firebird site with SQL and runs its body inside TestEnvironment.CloseDialogs, so any
''' dialog that opens fails the test. A SendMessageToAppLayer handler captures every outgoing
''' command as hex, so replies can be compared in the order they were sent.
''' </summary>
Public Class SyncTests
    Implements IDisposable

    ''' <summary>
    ''' A third tag number used alongside Site.Anna and Site.Ben; the handshake test gives it tag
    ''' index 7 and a counter row.
    ''' </summary>
    Private Const Carl As Long = 1003
    ''' <summary>
    ''' Fed through Site.Received as the controller's connect frame. The tests treat it as a
    ''' controller with a blank session, and the session test overwrites bytes 1 to 4 of a clone to
    ''' make the session non-blank.
    ''' </summary>
    Private ReadOnly Connect As Byte() = {&H80, &HFF, &HFF, &HFF, &HFF, 0, 0, 0, 1, &H41, &H45, &H54, 1, 3}
    ''' <summary>
    ''' Handed to VersionInformation after each accepted connect and before any 82 to 86 frame.
    ''' </summary>
    Private ReadOnly Versions As Byte() = {&H88, 0, &H41, &H45, &H54, 1, 0, 11, 1, 0, 3}

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so the site and test
    ''' database are reset and the next test starts from its own seed data.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Site.Reset()
        TestDatabase.Forget()
    End Sub

    ''' <summary>The 82 record the controller sends for a tag it holds.</summary>
    Private Shared Function ControllerTag(ByVal number As Long, ByVal index As Integer, ByVal rights As Integer, ByVal counter1 As Integer) As CCommandFrame
        ' Builds a tag holding only its number, index, rights and counter 1, packs it as the PC
        ' would, and reads the bytes back through Site.Received, so the result looks like a tag
        ' record sent by the controller.
        Dim held As New CTagObject(number, ChangeSource.NotSet)
        held.TagIndex = index
        held.TagRights = rights
        ' Counter 1 is the only counter given; the handshake test uses it to check the
        ' roll-forward of a counter.
        held.CounterCurrentValue(1) = counter1
        Return Site.Received(New CComSynchroniseTag(held).PackageFrame.GetByteArray)
    End Function

    <Fact>
    Public Sub TheControllersTagRecordIsBuiltFromTheTag()
        ' Seeds Site.Anna at index 5 with rows for readers 1 and 2 and a value of 300 on counter
        ' 2. Reader 1 gets offline association; reader 2 gets limited uses on counter 2, APB at
        ' level 3, 'D' and 'F'. The tag gets rights 1 and current APB level 2.
        Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1, 2) &
            "insert into tagscounters (tagno, counternumber, countercurrentvalue, counterpreviousvalue, countername) values (" & Site.Anna & ", 2, 300, 300, 'Parking');" &
            "update tagsreaders set offlineassociation = '1' where readerid = 1;" &
            "update tagsreaders set limitedusesenabled = '1', limitedusescounter = 2, apbenabled = '1', apblevel = 3, apbinout = 'D', apbstructuredfreefall = 'F' where readerid = 2;" &
            "update emptags set tagrights = 1, currentapblevel = 2;")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim anna As CTagObject = Site.Tags().GetTag(Site.Anna)
                ' Head 0 has no reader record for this tag, which the relay check below depends
                ' on.
                Assert.Null(anna.TagReaderRecords(0))
                Dim record As CFrame = anna.ToFrame
                ' 60 bytes is the same length a blank slot carries after its command byte: the
                ' index, one zero and 58 FF bytes.
                Assert.Equal(60, record.Count)
                ' Packs the tag and parses the bytes back, so every assertion below checks the
                ' encoding and the decoding together.
                Dim sent = Assert.IsType(Of CComSynchroniseTag)(Site.Received(New CComSynchroniseTag(anna).PackageFrame.GetByteArray))
                Assert.Equal(CCommandFrame.DecryptTagSerialNumber(Site.Anna), CCommandFrame.DecryptTagSerialNumber(sent.TagSerialNumber))
                Assert.Equal(Site.Anna, sent.TagSerialNumber)
                Assert.Equal(5, sent.TagIndex)
                Assert.Equal(5, sent.IdentityNumber)
                Assert.Equal(CTagObject.TagRightsEnum.Admin, sent.TagRights)
                ' Comes from currentapblevel = 2 in the seed.
                Assert.Equal(2, CInt(sent.APBZoneStatus))
                Assert.Equal(300, sent.LimitedUsesCounterValue(2))
                ' Head 0 holds no record: the tag uses the controller's first relay.
                Assert.Equal(CReader.DoorSelectionEnum.Door_1, sent.ControllerInterfaceRelay)
                ' Only heads 1 and 2 have tagsreaders rows, so association is True at exactly
                ' those two of heads 0 to 3.
                Assert.Equal(New Boolean() {False, True, True, False}, Enumerable.Range(0, 4).Select(Function(h) sent.RemoteHeadAssociation(h)))
                ' Only reader 1 had offlineassociation set.
                Assert.Equal(New Boolean() {False, True, False}, Enumerable.Range(0, 3).Select(Function(h) sent.OfflineHeadAssociation(h)))
                ' Head 1 has no limited uses and reads 0; head 2 was seeded with counter 2.
                Assert.Equal(New Byte() {0, 2}, {sent.LUCounterForHead(1), sent.LUCounterForHead(2)})
                Assert.Equal(New Boolean() {False, True}, {sent.APBEnabled(1), sent.APBEnabled(2)})
                Assert.Equal(3, CInt(sent.APBZone(2)))
                ' 'D' in apbinout reads back as Down and 'F' in apbstructuredfreefall as FreeFall,
                ' while head 1, left unset, reads as Structured.
                Assert.Equal(CTagReaderRecord.UpDownEnum.Down, sent.APBUpDown(2))
                Assert.Equal(CTagReaderRecord.StructuredFreeFallEnum.FreeFall, sent.FreeFallForHead(2))
                Assert.Equal(CTagReaderRecord.StructuredFreeFallEnum.Structured, sent.FreeFallForHead(1))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub HandshakeThenBothSidesSyncAndThePCSaysDone()
        ' Seeds head 0 as changed and Site.Anna as changed, and gives Carl counter 1 a current
        ' value of 10 and a previous value of 8 for the roll-forward below.
        Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1) & Site.Tag(Carl, 7, 1) &
            "update readers set changed = '1' where headnumber = 0;" &
            "update emptags set changed = '1' where tagno = " & Site.Anna & ";" &
            "insert into tagscounters (tagno, counternumber, countercurrentvalue, counterpreviousvalue, countername) values (" & Carl & ", 1, 10, 8, 'Canteen');")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim readers As CReadersSingleton = CReadersSingleton.GetInstance
                Dim link As New CConnectObject
                Dim sent As New List(Of String)
                ' The address argument is ignored; only the order and bytes of the commands
                ' matter.
                AddHandler link.SendMessageToAppLayer, Sub(command, address) sent.Add(Site.Hex(command))
                ' Remembers the log length so Skip(logged) looks only at entries this test adds.
                Dim logged As Integer = CEventList.getInstance.Entries.Length

                ' The PC has no session yet: it takes one and answers with the blank session.
                Assert.Equal(State.NormalExecution, link.PerformSynchronisation(CType(Site.Received(Connect), CComGeneralSynchroniseCommand)))
                Assert.True(link.ControllerConnectionStatus)
                ' Two commands go out in this order: the 88 request and then the connect answer.
                Assert.Equal(New String() {"88 00", "80 01 FF FF FF FF 00 00 00 00"}, sent)
                ' The SESSIONID row now exists, which shows the session the PC took was stored.
                Assert.NotEqual("<null>", Site.Scalar("select setting from settingsstring where settingname = 'SESSIONID'"))
                Assert.Contains("Event: PC has new SessionID.", CEventList.getInstance.Entries.Skip(logged))
                ' Cleared afterwards so the counts below see only the replies to the sync frames.
                link.VersionInformation(CType(Site.Received(Versions), CComGetOnlineVersions))
                sent.Clear()

                ' The controller's reader and tags come first; each is answered.
                link.PerformSynchronisation(CType(Site.Received(&H83, 1, 9, 12, 2, 3, 4, 5, 0, 0, 0, 100), CComGeneralSynchroniseCommand))
                Assert.Equal(12, readers.GetReader(1).Door1HoldOffTime)
                ' Taking the controller's values marks the reader to be written back to the
                ' database.
                Assert.True(readers.GetReader(1).SyncToDatabase)
                ' Site.Ben has no pending PC change, so the controller's index 6 and counter value
                ' 4 are taken.
                link.PerformSynchronisation(CType(ControllerTag(Site.Ben, 6, 0, 4), CComGeneralSynchroniseCommand))
                link.PerformSynchronisation(CType(ControllerTag(Site.Anna, 5, 1, 0), CComGeneralSynchroniseCommand))
                ' The link still reports that it is gathering from the controller after the last
                ' tag record.
                Assert.Equal(State.TagSync_GettingInfoFromController, link.PerformSynchronisation(CType(ControllerTag(Carl, 7, 0, 7), CComGeneralSynchroniseCommand)))
                ' One 83 ack for the reader and one 82 ack for each of the three tag records.
                Assert.Equal(New String() {"83 01", "82 01", "82 01", "82 01"}, sent)
                Assert.Equal(6, tags.GetTag(Site.Ben).TagIndex)
                Assert.Equal(4, tags.GetTag(Site.Ben).CounterCurrentValue(1))
                ' Anna has a change the PC has not sent: the PC's value stands.
                Assert.Equal(0, tags.GetTag(Site.Anna).TagRights)
                ' Carl's counter rolls forward by what the PC used since the last send: 7 + 10 - 8.
                Assert.Equal(9, tags.GetTag(Carl).CounterCurrentValue(1))
                sent.Clear()

                ' Then the PC sends its changed tag, its changed reader and says it is done.
                Assert.Equal(State.TagSync_SendingInfoToController, link.PerformSynchronisation(CType(Site.Received(&H84), CComGeneralSynchroniseCommand)))
                Assert.Equal(Site.Hex(New CComSynchroniseTag(tags.GetTag(Site.Anna))), Assert.Single(sent))
                ' Acking the tag clears its controller flag, and the PC moves on to head 0, which
                ' was seeded as changed.
                Assert.Equal(State.ReaderSync_SendingInfoToController, link.PerformSynchronisation(CType(Site.Received(&H85, 1), CComGeneralSynchroniseCommand)))
                Assert.False(tags.GetTag(Site.Anna).SyncToController)
                Assert.Equal(Site.Hex(New CComSynchroniseReaderV3(CType(readers.GetReader(0), CController))), sent(1))
                ' Checks the 83 command byte and head 0 at the front of the reader record.
                Assert.StartsWith("83 00 03", sent(1))
                ' The 86 ack ends the sync: the state returns to NormalExecution, head 0 is
                ' cleared, and "84" is the third and last command sent.
                Assert.Equal(State.NormalExecution, link.PerformSynchronisation(CType(Site.Received(&H86, 1), CComGeneralSynchroniseCommand)))
                Assert.False(readers.GetReader(0).SyncToController)
                Assert.Equal("84", sent(2))
                Assert.Equal(3, sent.Count)
                ' What the controller now holds is no longer marked changed in the database.
                readers.WriteInfoToDatabase()
                tags.WriteInfoToDatabase(Nothing)
                Assert.Equal("0", Site.Scalar("select changed from readers where headnumber = 0"))
                Assert.Equal("0", Site.Scalar("select changed from emptags where tagno = " & Site.Anna))
            End Sub)
        Assert.Empty(shown)
    End Sub

    <Fact>
    Public Sub TheSessionDecidesWhoIsServedAndTheSettingWhoseChangeWins()
        ' The PC already holds session 1234; Site.Anna is marked changed so the full send below
        ' includes it.
        Site.Open(TestDatabase.FireBird, Site.Readers & Site.Tag(Site.Anna, 5, 1) & Site.Tag(Site.Ben, 6, 1) &
            "insert into settingsstring (settingname, setting) values ('SESSIONID', '1234');" &
            "update emptags set changed = '1' where tagno = " & Site.Anna & ";")
        Dim shown = TestEnvironment.CloseDialogs(
            Sub()
                Dim tags As CTagObjects = Site.Tags()
                Dim link As New CConnectObject
                Dim sent As New List(Of String)
                AddHandler link.SendMessageToAppLayer, Sub(command, address) sent.Add(Site.Hex(command))
                Dim logged As Integer = CEventList.getInstance.Entries.Length

                ' A controller paired with another PC is refused, and nothing else it sends is answered.
                Dim other As Byte() = CType(Connect.Clone, Byte())
                ' Bytes 1 to 4 become 00 00 00 05, a non-blank session that differs from the PC's
                ' 1234.
                other(1) = 0 : other(2) = 0 : other(3) = 0 : other(4) = 5
                link.PerformSynchronisation(CType(Site.Received(other), CComGeneralSynchroniseCommand))
                Assert.False(link.ControllerConnectionStatus)
                ' The refusal is a single "80 00", and the connection status stays False.
                Assert.Equal(New String() {"80 00"}, sent)
                Assert.Contains("Error: PC and Controller have different (non-blank) session IDs.", CEventList.getInstance.Entries.Skip(logged))
                ' Once refused, a tag record gets no reply, so sent still holds only the refusal.
                link.PerformSynchronisation(CType(ControllerTag(Site.Anna, 5, 1, 0), CComGeneralSynchroniseCommand))
                Assert.Single(sent)

                ' A controller with a blank session gets the PC's session and then every tag.
                sent.Clear()
                ' Sends the blank-session Connect; the answer carries the PC's session as 00 00 04
                ' D2, which is 1234 in hex.
                link.PerformSynchronisation(CType(Site.Received(Connect), CComGeneralSynchroniseCommand))
                Assert.Equal("80 01 00 00 04 D2 00 00 00 00", sent.Last)
                link.VersionInformation(CType(Site.Received(Versions), CComGetOnlineVersions))
                sent.Clear()
                ' An 84 followed by 85 acks walks through every tag; the last 85 returns
                ' NormalExecution, after which "84" is sent.
                link.PerformSynchronisation(CType(Site.Received(&H84), CComGeneralSynchroniseCommand))
                link.PerformSynchronisation(CType(Site.Received(&H85, 1), CComGeneralSynchroniseCommand))
                Assert.Equal(State.NormalExecution, link.PerformSynchronisation(CType(Site.Received(&H85, 1), CComGeneralSynchroniseCommand)))
                Assert.Equal(New String() {Site.Hex(New CComSynchroniseTag(tags.GetTag(Site.Ben))), Site.Hex(New CComSynchroniseTag(tags.GetTag(Site.Anna))), "84"}, sent)

                ' With the controller set to win, its data replaces a PC change not yet sent.
                tags.GetTag(Site.Anna).IdentityNumber(ChangeSource.Database) = 42
                Assert.True(tags.GetTag(Site.Anna).SyncToController)
                ' ContentionResolution "1" makes the controller's record win; the body sets it
                ' back to "0" at the end.
                Singletons.CSettingsManager.GetInstance.SaveSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution, "1")
                link.PerformSynchronisation(CType(ControllerTag(Site.Anna, 5, 1, 0), CComGeneralSynchroniseCommand))
                Assert.Equal(1, tags.GetTag(Site.Anna).TagRights)
                ' ControllerTag sets no identity number, so the controller's 0 replaces the PC's
                ' unsent 42.
                Assert.Equal(0, tags.GetTag(Site.Anna).IdentityNumber)
                ' A slot the controller reports empty deletes the PC's tag with that index.
                link.PerformSynchronisation(CType(Site.Received(New CComSynchroniseTag(6).PackageFrame.GetByteArray), CComGeneralSynchroniseCommand))
                Assert.True(tags.GetTag(Site.Ben).Deleted)
                Singletons.CSettingsManager.GetInstance.SaveSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution, "0")
            End Sub)
        Assert.Empty(shown)
    End Sub
End Class
