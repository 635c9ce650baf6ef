''' <summary>
''' Test helper: a site database with two readers and a controller, 008's singletons started
''' afresh on it, and frames as the controller sends them.
''' </summary>
Friend Module Site
    Public Const Anna As Long = &H1139EF0CL ' the serial a head reports as 12 34 56 78
    Public Const Ben As Long = 1002

    ''' <summary>Controller, Front door and Back door (IDs 1 to 3, heads 0 to 2) and Anna Smith (ID 9).</summary>
    Public Const Readers As String =
        "insert into readers (headnumber, readername, relay1time, door1openallowedtime, lowvoltagealarmlevel, changed) values (0, 'Main controller', 3, 10, 97, '0');" &
        "insert into readers (headnumber, readername, relay1time, door1openallowedtime, lowvoltagealarmlevel, changed) values (1, 'Front door', 3, 10, 97, '0');" &
        "insert into readers (headnumber, readername, relay1time, door1openallowedtime, lowvoltagealarmlevel, changed) values (2, 'Back door', 3, 10, 97, '0');" &
        "insert into employees (id, lastname, firstname, knownas, employeenumber) values (9, 'Smith', 'Anna', 'Annie', 'E9');"

    ''' <summary>A tag row in emptags (version-0 columns), with access at the heads given.</summary>
    Public Function Tag(ByVal number As Long, ByVal index As Integer, ByVal ParamArray heads() As Integer) As String
        Dim sql As String = String.Format("insert into emptags (tagno, empid, tagrights, identitynumber, tagindex, deleted, currentapblevel, changed, suspended, onefreeapbgo) values ({0}, 9, 0, {1}, {1}, '0', 0, '0', '0', '0');", number, index)
        For Each head As Integer In heads
            sql &= String.Format("insert into tagsreaders (tagno, readerid, access, limitedusescounter, apblevel, apbenabled, limitedusesenabled, apbinout, apbstructuredfreefall, controllerrelay, offlineassociation, timedapbenabled, timelockenabled) values ({0}, {1}, '1', 0, 0, '0', '0', 'U', 'S', 1, '0', '0', '0');", number, head)
        Next
        Return sql
    End Function

    ''' <summary>
    ''' Makes the test's database, upgrades it, points the error log at a new folder and drops
    ''' 008's singletons, so the next GetInstance loads from this database.
    ''' </summary>
    Public Function Open(ByVal engine As String, Optional ByVal seed As String = "") As CDatabaseManager
        TestDatabase.NewDatabase(engine, seed)
        Singletons.CSettingsManager.GetInstance.SaveSetting(Singletons.CSettingsManager.SettingTypes.ErrorDirectory, TestEnvironment.NewFolder("log"))
        ' The first look at CTagObjects loads its time periods, so it comes after the upgrade.
        TestEnvironment.CloseDialogs(Sub() CDatabaseManager.GetInstance.ToString())
        Reset()
        Return CDatabaseManager.GetInstance
    End Function

    ''' <summary>Stops 008's singletons and their timers (each test calls it again when it ends).</summary>
    Public Sub Reset()
        ' Where the test's database could not be made, the first look at CTagObjects opens the database chooser: it is closed.
        TestEnvironment.CloseDialogs(AddressOf StopSingletons)
    End Sub

    Private Sub StopSingletons()
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        For Each timerField As String In {"_DatabaseWriteThread", "_CheckTagExpiryThread"}
            Dim state As TimerState = CType(GetType(CTagObjects).GetField(timerField, Hidden).GetValue(Nothing), TimerState)
            If state IsNot Nothing Then state.tmr.Dispose()
        Next
        GetType(CTagObjects).GetField("_TagObjects", Hidden).SetValue(Nothing, Nothing)
        CType(GetType(CTagObjects).GetField("_Instantiated", Hidden).GetValue(Nothing), CThreadSafeBoolean).SetValue(False)
        Dim readers As Object = GetType(CReadersSingleton).GetProperty("_Readers", Hidden).GetValue(Nothing)
        If readers IsNot Nothing Then CType(readers.GetType.GetField("_DatabaseWriteThread", Hidden).GetValue(readers), TimerState).tmr.Dispose()
        GetType(CReadersSingleton).GetProperty("_Readers", Hidden).SetValue(Nothing, Nothing)
        GetType(CReadersSingleton).GetField("_ReadersSingleton", Hidden).SetValue(Nothing, Nothing)
        CFactory.EEPROMVersion = 3
        CFactory.FirmwareVersion = New Version
    End Sub

    ''' <summary>The tag store once it has loaded (it loads on a thread of its own).</summary>
    Public Function Tags() As CTagObjects
        Dim store As CTagObjects = CTagObjects.GetInstance
        Assert.True(TestEnvironment.WaitFor(Function() store.Instantiated))
        Return store
    End Function

    ''' <summary>A frame as the controller sends it: 5A B0 00 LEN 00 CMD data CS BD.</summary>
    Public Function Frame(ByVal ParamArray body() As Byte) As CFrame
        Dim f As New CFrame(New Byte() {&H5A, &HB0, &H0, CByte(body.Length + 1), 0})
        f.AddRange(body)
        f.AppendByte(0)
        f.AppendByte(&HBD)
        f.SetSpecificByte(CByte(f.XORChecksum(0, -1, 1)), f.Count - 2)
        Return f
    End Function

    Public Function Received(ByVal ParamArray body() As Byte) As CCommandFrame
        Return CFactory.CreateCommands(Frame(body))
    End Function

    ''' <summary>Head status from a head: flags, then the Centurion tag with that number (none for 0).</summary>
    Public Function Status(ByVal head As Byte, ByVal flag1 As Byte, Optional ByVal flag2 As Byte = 0, Optional ByVal flag3 As Byte = 0, Optional ByVal tag As Long = Anna) As CComHeadStatusRequest
        If tag = 0 Then Return CType(Received(1, head, flag1, flag2, flag3), CComHeadStatusRequest)
        Dim serial As Byte() = BitConverter.GetBytes(CInt(CCommandFrame.DecryptTagSerialNumber(tag))).Reverse.ToArray
        Return CType(Received(1, head, flag1 Or CByte(1), flag2, flag3, serial(0), serial(1), serial(2), serial(3), 0), CComHeadStatusRequest)
    End Function

    Public Function Hex(ByVal command As CCommandFrame) As String
        Return command.PackageFrame.PrintHexBytes(" ")
    End Function

    Public Function Scalar(ByVal sql As String) As String
        Return Convert.ToString(TestDatabase.Scalar(sql))
    End Function
End Module
