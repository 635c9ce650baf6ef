''' <summary>Builds a received frame as it comes off the wire: 5A RX TX LEN SEQ CMD data CS BD.</summary>
Friend Module Wire
    ''' <summary>
    ''' The length byte is the body length plus 1 for the sequence byte, so a 2-byte body gives 03.
    ''' A 0 holds the checksum's place while the XOR is taken; storing the result there makes the
    ''' XOR of the whole frame 0.
    ''' </summary>
    Function Frame(ByVal seq As Byte, ByVal ParamArray body() As Byte) As CFrame
        Dim f As New CFrame(New Byte() {&H5A, &HB0, &H0, CByte(body.Length + 1), seq})
        f.AddRange(body)
        f.AppendByte(0)
        f.AppendByte(&HBD)
        f.SetSpecificByte(CByte(f.XORChecksum(0, -1, 1)), f.Count - 2)
        Return f
    End Function

    ''' <summary>The command byte and payload a command puts on the wire, in hex.</summary>
    Function Sent(ByVal command As CCommandFrame) As String
        ' Gives the command byte and payload only, without header, checksum or end byte.
        Return command.PackageFrame.PrintHexBytes(" ")
    End Function
End Module

Public Class FrameTests
    <Fact>
    Public Sub FramesPackPrintAndChecksum()
        ' 01 2C read high byte first is 0x012C = 300; read the other way it is 0x2C01 = 11265.
        Dim word As New CFrame(New Byte() {1, &H2C})
        Assert.Equal(300L, word.FrameValue)
        Assert.Equal(11265L, word.ReverseFrameValue)
        ' PrintBytes lists decimal values separated by commas, and the string array is parsed as
        ' hex.
        Assert.Equal("10, 255", New CFrame(New String() {"0A", "FF"}).PrintBytes)
        Assert.Equal("AB", New CFrame("AB").PrintString)

        Dim packed As New CFrame
        ' The word goes in high byte first as two bytes, and the 1-byte word is put in front,
        ' giving 56 12 34.
        packed.AppendWord(&H1234, 2)
        packed.PrependWord(&H56, 1)
        Assert.Equal("56 12 34", packed.PrintHexBytes(" "))
        ' Asking for more bytes than remain returns only those that remain.
        Assert.Equal("12 34", New CFrame(packed.GetByteArray(1, 5)).PrintHexBytes(" "))

        ' GetVoltageLevel(3) from B0 to head 1 with sequence 5: the checksum makes the XOR of the
        ' whole frame 0.
        Dim onWire As New CFrame(New String() {"5A", "01", "B0", "03", "05", "0F", "03", "5C", "BD"})
        ' The XOR over a frame that includes its checksum is 0.
        Assert.Equal(0, CInt(onWire.XORChecksum(0, -1, 1)))
        ' Drops the checksum and puts BD back; the XOR of what is left is 5C, the checksum itself.
        Dim unsummed As New CFrame(onWire.GetByteArray(0, 7))
        unsummed.AppendByte(&HBD)
        Assert.Equal(&H5C, CInt(unsummed.XORChecksum(0, -1, 1)))
        ' The last word can be set, and hex strings are added as bytes.
        Dim words As New CFrame(New Byte() {1, 2, 3, 4})
        ' Overwrites bytes 2 and 3 (03 04) with AB CD, high byte first.
        words.SetSpecificWord(&HABCD, 2, 2)
        words.AddRange(New String() {"0A", "FF"})
        Assert.Equal("01 02 AB CD 0A FF", words.PrintHexBytes(" "))
        ' Days, then hours:minutes:seconds.
        Assert.Equal("1.02:03:04", VariousFunctions.TimeSpanToString(New TimeSpan(1, 2, 3, 4)))

        ' 40 is 5 moved up three bits (5 × 8), and 8 is bit 3 alone.
        Assert.Equal(40, CInt(Bytes.SetBits(5, 5, 3)))
        Assert.Equal(8, CInt(Bytes.SetBits(3, True)))
        ' Bits 0, 2 and 3 give 1 + 4 + 8 = 13; Data(2, 2) keeps bits 2 and 3 in place, 4 + 8 = 12.
        Dim bits As New CBitVector(1)
        bits(0) = True
        bits(2) = True
        bits(3) = True
        Assert.Equal(13L, bits.Data)
        Assert.Equal(12L, bits.Data(2, 2))
        Assert.Equal(New Byte() {13}, bits.ByteArray)

        ' The payload frames are joined in order, and PackageFrame puts the cbOpenDoor byte 03 in
        ' front.
        Dim payload As New PayLoadContainer(New CFrame() {New CFrame(CByte(2)), New CFrame(New Byte() {&HA0, 5})})
        Assert.Equal("03 02 A0 05", CCommandFrame.PackageFrame(CCommandFrame.CommandBytes.cbOpenDoor, payload).PrintHexBytes(" "))
    End Sub
End Class

Public Class CommandBuildTests
    ''' <summary>
    ''' Runs before every test in this class, since xUnit builds a new instance for each test.
    ''' </summary>
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub CommandsToHeadsControllerAndBootloaderBuildTheirBytes()
        Assert.Equal("03 02 A0 05", Sent(New CComOpenDoor(2, CReader.DoorSelectionEnum.Door_1, 5, True)))
        Assert.Equal("04 02 C0", Sent(New CComCloseDoor(2, CReader.DoorSelectionEnum.Both)))
        Assert.Equal("05 04", Sent(New CComActivateAuxOutputNormal(4)))
        Assert.Equal("06 04", Sent(New CComDeactivateAuxOutputNormal(4)))
        ' The head comes first, then the serial high byte first.
        Assert.Equal("0C 03 12 34 56 78", Sent(New CComStoreTag(3, &H12345678)))
        Assert.Equal("0D 03 12 34 56 78", Sent(New CComDeleteTag(3, &H12345678)))
        Assert.Equal("1B 01 FF 01 0A", Sent(New CComTurnAlarmsOn(1, CComTurnAlarmsOn.AlarmsEnum.AllAlarms, 10)))
        Assert.Equal("0F 03", Sent(New CComGetVoltageLevel(3)))

        ' The session is sent as four bytes and counter 5 as four more; a session of -1 sends only
        ' "80 00".
        Assert.Equal("80 01 11 22 33 44 00 00 00 05", Sent(New CComConnectToController(&H11223344, 5, True)))
        Assert.Equal("80 00", Sent(New CComConnectToController(-1)))
        Assert.Equal(5L, New CComConnectToController(&H11223344, 5, True).Counter)
        Assert.Equal("89 01", Sent(New CComSynchroniseSystemSettings(True, False)))
        Dim blankSlot As String = Sent(New CComSynchroniseTag(5))
        ' A blank slot is the index, a zero and 58 FF bytes.
        Assert.Equal("82 05 00 " & String.Join(" ", Enumerable.Repeat("FF", 58)), blankSlot)

        ' DeviceOn appends its value, 50 = 0x32; DeviceOff sends no value.
        Assert.Equal("C0 01 32", Sent(New CComBootloaderTargetBootup(CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOn, 50)))
        Assert.Equal("C0 00", Sent(New CComBootloaderTargetBootup(CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOff, 50)))
        Assert.Equal("CC 01", Sent(New CComBootloaderLockUnlock(CComBootloaderLockUnlock.DeviceLockEnum.Lock)))
        ' The product code is sent as one byte per character.
        Assert.Equal("CD 41 42 43", Sent(New CComBootloaderUpdateProductCode("ABC")))
        ' Version 1.4.12 is sent as 01 04 0C.
        Assert.Equal("CE 01 04 0C", Sent(New CComBootloaderUpdateFirmwareVersion(1, 4, 12)))
        Assert.Equal("DA", Sent(New CComBootloaderQueryBootloaderStatus))
    End Sub
End Class

Public Class FactoryTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub ReceivedFramesBecomeTheirCommandsWithTheirFields()
        ' A field that cannot be read is reported in a message box; none may open.
        Assert.Empty(TestEnvironment.CloseDialogs(AddressOf ReadReceivedFrames))
    End Sub

    Private Sub ReadReceivedFrames()
        ' The class is chosen by the command byte that follows the sequence byte; sequence 7 and
        ' recipient B0 come from the header Wire.Frame builds.
        Dim code = Assert.IsType(Of CComBootloaderReplyProductCode)(CFactory.CreateCommands(Wire.Frame(7, &HC5, &H41, &H42, &H43)))
        Assert.Equal("ABC", code.ProductCode)
        Assert.Equal(7, CInt(code.SequenceNumber))
        Assert.Equal(&HB0, CInt(code.RecipientAddress))
        Dim firmware = Assert.IsType(Of CComBootloaderReplyFirmwareVersion)(CFactory.CreateCommands(Wire.Frame(1, &HC7, 1, 4, 12)))
        ' Three bytes become Version(1, 4, 12).
        Assert.Equal(New Version(1, 4, 12), firmware.Version)
        Dim ack = Assert.IsType(Of CComBootloaderAck)(CFactory.CreateCommands(Wire.Frame(1, &HDF, &HF8)))
        Assert.Equal(CComBootloaderAck.AckResponses.arPowerOnFailure, ack.AckResponse)
        ' The frame the PC sends to set a hardware version reads back as it was built.
        Dim hardware = Assert.IsType(Of CComBootloaderUpdateHardwareVersion)(CFactory.CreateCommands(Wire.Frame(1, &HCF, 2, 1)))
        Assert.Equal("2.1", hardware.Version)

        ' Fields of one byte in the middle of a frame take one byte.
        Dim voltage = Assert.IsType(Of CComGetVoltageLevel)(CFactory.CreateCommands(Wire.Frame(2, &HF, 3, &H96)))
        Assert.Equal(3, voltage.HeadAddress)
        Assert.Equal(150, CInt(voltage.VoltageLevel))
        ' Command 15 also reads its head from the first data byte.
        Assert.Equal(3, CFactory.CreateCommands(Wire.Frame(2, &H15, 3, 7)).HeadAddress)
        ' Head 4, three code bytes, then 1, 2, 3 read as "1.2.3"; the last three bytes are not
        ' checked.
        Dim versions = Assert.IsType(Of CComGetOnlineVersions)(CFactory.CreateCommands(Wire.Frame(0, &H88, 4, &H41, &H42, &H43, 1, 2, 3, 4, 5, 6)))
        Assert.Equal(4, versions.HeadAddress)
        Assert.Equal("ABC", versions.ProductCode)
        Assert.Equal("1.2.3", versions.FirmwareVersion)
        ' The session is read high byte first; after four more bytes come the code, major version
        ' 2 and EEPROM version 3.
        Dim connect = Assert.IsType(Of CComConnectToController)(CFactory.CreateCommands(Wire.Frame(0, &H80, &H11, &H22, &H33, &H44, 0, 0, 0, 1, &H41, &H42, &H43, 2, 3)))
        Assert.Equal(&H11223344L, connect.SessionID)
        Assert.Equal("ABC", connect.ControllerProductCode)
        Assert.Equal(2, connect.ControllerMajorVersion)
        Assert.Equal(3, connect.ControllerEEPROMVersion)

        ' Head parameters of head 2: bits 2-1 of the flags byte hold FRX/Fire/Panic.
        Dim parameters = Assert.IsType(Of CComGetHeadParameters)(CFactory.CreateCommands(Wire.Frame(3, &H9, 2, 5, 10, 20, &H2, 1, 100, 0, 0, 0)))
        Assert.Equal(CComGetHeadParameters.FRXFireInputs.FRX, parameters.FRXFirePanic)
        Assert.Equal(1, parameters.ControllerZone)
        ' Byte 06 is read as deactivate auxiliary output.
        Assert.Equal(CCommandFrame.CommandBytes.cbDeactivateAuxiliaryOutputNormal, CFactory.CreateCommands(Wire.Frame(4, &H6, 2)).CommandByte)

        ' Commands that have a class come back as that class, not as a null command.
        Assert.Equal(1, Assert.IsType(Of CComTurnAlarmsOn)(CFactory.CreateCommands(Wire.Frame(5, &H1B, 1))).HeadAddress)
        Assert.IsType(Of CComTurnAlarmsOff)(CFactory.CreateCommands(Wire.Frame(5, &H1C, 1)))
        Assert.IsType(Of CComBootloaderTargetBootup)(CFactory.CreateCommands(Wire.Frame(5, &HC0, 1)))
        Assert.Equal(CComBootloaderTargetBootup.DeviceStatusEnum.DeviceOn, Assert.IsType(Of CComBootloaderTargetBootup)(CFactory.CreateCommands(Wire.Frame(5, &HC0, 1, &H32))).DeviceStatus)
        Assert.IsType(Of CComBootloaderEraseEntireProgramMemory)(CFactory.CreateCommands(Wire.Frame(5, &HD7)))
        ' Byte 7F has no class and falls back to the null command.
        Assert.IsType(Of CComNullCommand)(CFactory.CreateCommands(Wire.Frame(5, &H7F)))

        ' A synchronise response read from a frame gives the answer it carries.
        Assert.Equal(CCommandFrame.Responses.Ack, New CComSynchroniseReaderResponse(Wire.Frame(5, &H83, 1)).Response)
        Assert.Equal(CCommandFrame.Responses.Ack, New CComSynchroniseSystemSettingsResponse(Wire.Frame(5, &H89, 1)).Response)
        Assert.Equal(CCommandFrame.Responses.Ack, New CComSynchroniseTagResponse(Wire.Frame(5, &H82, 1)).Response)
    End Sub

    <Fact>
    Public Sub EEPROMVersionPicksTheReaderSyncLayout()
        ' Head 0 is the controller: after the reader bytes come relay 2, the door 2 times, the
        ' controller flags and the brightness.
        Dim body As Byte() = {&H83, 0, 9, 1, 2, 3, 4, 5, 6, 7, 8, 100, 8, 11, 12, 13, 14, 15, 16, 17, 7}
        Try
            ' EEPROMVersion is shared, so Finally sets it back to 3 even when an assertion fails.
            CFactory.EEPROMVersion = 3
            Dim v3 = Assert.IsType(Of CComSynchroniseReaderV3)(CFactory.CreateCommands(Wire.Frame(0, body)))
            Assert.Equal(0, v3.HeadAddress)
            Assert.Equal(9, CInt(v3.Relay1Time))
            Assert.Equal(8, CInt(v3.Relay2Time))
            ' 20 is the body minus its command byte.
            Assert.Equal(20, v3.PayLoad.Count)
            ' With head 4 the controller-only tail is not read, so relay 2 reads 0.
            body(1) = 4
            Assert.Equal(0, CInt(Assert.IsType(Of CComSynchroniseReaderV3)(CFactory.CreateCommands(Wire.Frame(0, body))).Relay2Time))

            CFactory.EEPROMVersion = 2
            ' The same bytes are parsed by the V2 and V1 classes as the version drops.
            Assert.IsType(Of CComSynchroniseReaderV2)(CFactory.CreateCommands(Wire.Frame(0, body)))
            CFactory.EEPROMVersion = 1
            Assert.IsType(Of CComSynchroniseReaderV1)(CFactory.CreateCommands(Wire.Frame(0, body)))
        Finally
            CFactory.EEPROMVersion = 3
        End Try
    End Sub

    <Fact>
    Public Sub TagSyncRecordReadsBackWhatATagWrites()
        ' &H1139EF0C is the masked form of serial 12345678.
        Dim tag As New CTagObject(&H1139EF0CL, CThreadSafeMember.ChangeSourceEnum.NotSet)
        tag.TagIndex = 5
        tag.CounterCurrentValue(1) = 300
        tag.CounterCurrentValue(4) = 2
        ' Packs the tag and parses it back through Wire.Frame.
        Dim received = Assert.IsType(Of CComSynchroniseTag)(CFactory.CreateCommands(Wire.Frame(0, New CComSynchroniseTag(tag).PackageFrame.GetByteArray)))
        Assert.False(received.DeletedFromController)
        Assert.Equal(5, received.TagIndex)
        Assert.Equal(&H1139EF0CL, received.TagSerialNumber)
        Assert.Equal(300, received.LimitedUsesCounter1Value)
        Assert.Equal(2, received.LimitedUsesCounter4Value)
        Assert.Equal(CComSynchroniseTag.InvalidReasonEnum.NoProblem, received.ValidateData)

        ' A blank slot reads as deleted and keeps its index.
        Dim blank = Assert.IsType(Of CComSynchroniseTag)(CFactory.CreateCommands(Wire.Frame(0, New CComSynchroniseTag(5).PackageFrame.GetByteArray)))
        Assert.True(blank.DeletedFromController)
        Assert.Equal(5, blank.TagIndex)
    End Sub
End Class

Public Class AccessTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    ' Head 2 reports a Centurion tag (flag 1: tag present, door 1 open) with serial 12345678.
    Private Shared Function HeadStatus() As CComHeadStatusRequest
        ' The serial 12 34 56 78 comes back masked as &H1139EF0C.
        Return Assert.IsType(Of CComHeadStatusRequest)(CFactory.CreateCommands(Wire.Frame(0, 1, 2, &H21, 0, 0, &H12, &H34, &H56, &H78, 0)))
    End Function

    <Fact>
    Public Sub ReasonsAreRecordedAndTheHeadGetsItsAnswer()
        Dim denied As CComHeadStatusRequest = HeadStatus()
        Assert.Equal(2, denied.HeadAddress)
        Assert.Equal(CComHeadStatusRequest.SerialsAttached.Centurion, denied.TagType)
        Assert.True(denied.IsDoor1Open)
        ' This first call returns False. Both reasons are still kept and joined with ", " in the
        ' order they were set, in the short and the verbose form.
        Assert.False(denied.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.APB_Violated, "APB level 1 to 3"))
        denied.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Expired, "Expired yesterday")
        Assert.Equal("APB rules violated, Expired", denied.ShortAccessDeniedReason)
        Assert.Equal("APB level 1 to 3, Expired yesterday", denied.VerboseAccessDeniedReason)
        ' With no tag, the counter, value, APB and index bytes are all zero.
        Assert.Equal("A0 02 02 08 00 00 00 00 00 00 00", Sent(New CComAccessGrantedDenied(Nothing, denied)))

        ' Granted with limited uses: the head gets the counter number, its value and the tag index
        ' (both low byte first) and the APB level.
        Dim tag As New CTagObject(denied.TagSerialNumber, CThreadSafeMember.ChangeSourceEnum.NotSet)
        tag.TagIndex = 5
        tag.CurrentAPBLevel = 2
        tag.CounterCurrentValue(1) = 300
        Dim record As New CTagReaderRecord(tag.TagNumber, 2, False)
        record.LimitedUsesCounter = 1
        tag.AddReaderSetting(record, CThreadSafeMember.ChangeSourceEnum.NotSet)
        Assert.Same(record, tag.TagReaderRecords(2))
        Assert.Null(tag.TagReaderRecords(3))

        Dim granted As CComHeadStatusRequest = HeadStatus()
        granted.AccessAllowed = True
        Assert.True(granted.SetAccessAllowedReason(CComHeadStatusRequest.AccessAllowedInfoEnum.Limited_Uses_Enabled, "1 use left"))
        Assert.Equal("Access Granted", granted.ShortAccessDeniedReason)
        Assert.Equal("Limited Uses Enabled: 1 use left", granted.VerboseAccessAllowedReason)
        ' 300 = 0x012C is sent as 2C 01 and index 5 as 05 00, with APB level 02 between them.
        Assert.Equal("A0 02 84 00 00 01 2C 01 02 05 00", Sent(New CComAccessGrantedDenied(tag, granted)))

        ' A head the tag holds no record for still gets a full answer.
        Dim otherHead = Assert.IsType(Of CComHeadStatusRequest)(CFactory.CreateCommands(Wire.Frame(0, 1, 3, &H21, 0, 0, &H12, &H34, &H56, &H78, 0)))
        otherHead.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Reader_Access_Disabled, "no access")
        ' Head 3 has no record: the counter and its value are zero, but APB level 02 and index 05
        ' 00 are still sent.
        Assert.Equal("A0 03 08 00 00 00 00 00 02 05 00", Sent(New CComAccessGrantedDenied(tag, otherHead)))
    End Sub
End Class

Public Class SerialAndCipherTests
    <Fact>
    Public Sub SerialsAreMaskedAndTheCiphersRoundTrip()
        Dim request = Assert.IsType(Of CComHeadStatusRequest)(CFactory.CreateCommands(Wire.Frame(0, 1, 2, &H21, 0, 0, &H12, &H34, &H56, &H78, 0)))
        Assert.Equal(&H1139EF0CL, request.TagSerialNumber)
        ' DecryptTagSerialNumber undoes the mask.
        Assert.Equal(&H12345678L, CCommandFrame.DecryptTagSerialNumber(request.TagSerialNumber))

        Assert.NotEqual(&H12345678L, EncryptDecrypt.Encrypt(&H12345678L))
        Assert.Equal(&H12345678L, EncryptDecrypt.Decrypt(EncryptDecrypt.Encrypt(&H12345678L)))
        Dim clear As Byte() = {1, 2, 3, 4, 250}
        ' Uses a key; decrypting with the same key restores the bytes.
        Dim cipher As Byte() = EncryptDecrypt.Encrypt(clear, &H1234567)
        Assert.NotEqual(clear, cipher)
        Assert.Equal(clear, EncryptDecrypt.Decrypt(cipher, &H1234567))

        Dim text As String = EncryptDecrypt.Encrypt("hello", "pw")
        ' The string cipher is decimal numbers separated by commas.
        Assert.Matches("^\d+(,\d+)+$", text)
        Assert.Equal("hello", EncryptDecrypt.Decrypt(text, "pw"))
        ' A password of non-ASCII characters, and a code of more than four bytes.
        Assert.Equal("hello", EncryptDecrypt.Decrypt(EncryptDecrypt.Encrypt("hello", "ñé"), "ñé"))
        ' The result is as long as the input, 5 bytes.
        Assert.Equal(5, EncryptDecrypt.Decrypt2(clear, 1147570346).Length)
    End Sub
End Class

Public Class FileTests
    <Fact>
    Public Sub FilesAreGZippedAndXmlSettingsReadAndWritten()
        Dim folder As String = TestEnvironment.NewFolder("files")
        Dim original As String = IO.Path.Combine(folder, "data.txt")
        IO.File.WriteAllText(original, "hello gzip")
        ' Writes the compressed copy next to the file with ".gz" added.
        CGZip.CompressFile(original)
        Assert.NotEqual("hello gzip", IO.File.ReadAllText(original & ".gz"))
        Dim restored As String = IO.Path.Combine(folder, "restored.txt")
        CGZip.UncompressFile(original & ".gz", restored)
        Assert.Equal("hello gzip", IO.File.ReadAllText(restored))

        Dim xml As String = IO.Path.Combine(folder, "settings.xml")
        ' Reads the value attribute of the element with that name.
        IO.File.WriteAllText(xml, "<Details><mySettings><Port value=""3"" /></mySettings></Details>")
        Assert.Equal("3", CXML.readXMLValue(xml, "Port"))
        Assert.True(CXML.writeXMLValue(xml, "Port", "7"))
        Assert.Equal("7", CXML.readXMLValue(xml, "Port"))
        ' A missing element is not added: the write returns False and the read gives "".
        Assert.False(CXML.writeXMLValue(xml, "Baud", "9600"))
        Assert.Equal("", CXML.readXMLValue(xml, "Baud"))
    End Sub
End Class

Public Class ThreadSafeTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub ChangesRaiseTheSyncEventsOfTheirSource()
        Dim value As New CThreadSafeInteger(3)
        Dim raised As New List(Of String)
        AddHandler value.SyncToController, Sub() raised.Add("controller")
        AddHandler value.SyncToDatabase, Sub() raised.Add("database")
        ' Setting the same value returns False and raises nothing. A Controller change raises the
        ' database event, a Database change the controller event, and Both raises both; no source,
        ' or Neither, raises none.
        Assert.False(value.SetValue(3, CThreadSafeMember.ChangeSourceEnum.Both))
        Assert.True(value.SetValue(4, CThreadSafeMember.ChangeSourceEnum.Controller))
        Assert.True(value.SetValue(5, CThreadSafeMember.ChangeSourceEnum.Database))
        Assert.True(value.SetValue(6, CThreadSafeMember.ChangeSourceEnum.Both))
        Assert.True(value.SetValue(7))
        Assert.True(value.SetValue(8, CThreadSafeMember.ChangeSourceEnum.Neither))
        Assert.Equal(New String() {"database", "controller", "controller", "database"}, raised)
        Assert.Equal(8, value.GetValue)

        Dim flag As New CThreadSafeBoolean
        Assert.True(flag.SetValue(True))
        Assert.True(flag.GetValue)
        Dim queue As New CThreadSafeQueue
        queue.Enqueue("a")
        Assert.Equal("a", queue.Dequeue)

        Dim command As New CThreadSafeCommand
        Dim commandRaised As Integer
        AddHandler command.SyncToController, Sub() commandRaised += 1
        Dim ping As New CComGetVoltageLevel(3)
        ' A Database change to the command raises SyncToController once.
        Assert.True(command.SetValue(ping, CThreadSafeMember.ChangeSourceEnum.Database))
        Assert.Same(ping, command.GetValue)
        Assert.Equal(1, commandRaised)

        Dim counter As New CCounterObject("Canteen")
        Dim counterRaised As New List(Of String)
        AddHandler counter.RecordChangedSyncToController, Sub() counterRaised.Add("controller")
        AddHandler counter.RecordChangedSyncToDatabase, Sub() counterRaised.Add("database")
        ' The counter follows the same rule: Database raises controller and Controller raises
        ' database.
        counter.PreviousValue(CThreadSafeMember.ChangeSourceEnum.Database) = 2
        counter.CurrentValue(CThreadSafeMember.ChangeSourceEnum.Controller) = 1
        Assert.Equal(New String() {"controller", "database"}, counterRaised)

        ' A tag's sync flags follow the source of a change to one of its counters.
        Dim tag As New CTagObject(1L, CThreadSafeMember.ChangeSourceEnum.NotSet)
        Assert.False(tag.SyncToController)
        ' A Database change flags the tag for the controller only; the Controller change below
        ' flags it for the database.
        tag.CounterPreviousValue(1, CThreadSafeMember.ChangeSourceEnum.Database) = 3
        Assert.True(tag.SyncToController)
        Assert.False(tag.SyncToDatabase)
        Assert.Equal(3, tag.CounterPreviousValue(1))
        tag.TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.Controller) = True
        Assert.True(tag.SyncToDatabase)

        ' A reader record flags changes to its offline association and timed APB fields too.
        Dim record As New CTagReaderRecord(1L, 3, False)
        Dim recordRaised As New List(Of String)
        AddHandler record.RecordChangedSyncToController, Sub() recordRaised.Add("controller")
        AddHandler record.RecordChangedSyncToDB, Sub() recordRaised.Add("database")
        ' Controller raises the database event, and Database the controller event, matching the
        ' order asserted below.
        record.OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.Controller) = True
        record.TimedAPBEnabled(CThreadSafeMember.ChangeSourceEnum.Database) = True
        record.TimedAPBTime(CThreadSafeMember.ChangeSourceEnum.Controller) = New Date(2026, 1, 2)
        Assert.Equal(New String() {"database", "controller", "database"}, recordRaised)
    End Sub

    <Fact>
    Public Sub StatisticsCountMessagesPerSecond()
        Dim statistics As New CStatisticsGatherer
        ' Gathers three pings and one voltage request, then waits a second so they count as a
        ' rate.
        For i As Integer = 1 To 3
            statistics.GatherStatistics(New CComPing(Wire.Frame(0, 2, 1, 1)))
        Next
        statistics.GatherStatistics(New CComGetVoltageLevel(3))
        Threading.Thread.Sleep(1000)
        Dim pings As Double = statistics.GetCommandStats(CStatisticsGatherer.CommandStatsEnum.Pings)
        Dim total As Double = statistics.GetCommandStats(CStatisticsGatherer.CommandStatsEnum.Total)
        ' The ranges allow for timing slack: 3 pings and 4 messages in total over about a second,
        ' with no synchronises at all.
        Assert.InRange(pings, 2.0, 3.0)
        Assert.InRange(total, 2.7, 4.0)
        Assert.Equal(0.0, statistics.GetCommandStats(CStatisticsGatherer.CommandStatsEnum.Synchronises))
    End Sub
End Class
