''' <summary>
''' Example for 008 Objects. It does the host program's part and no more: it opens the database
''' through 006, loads the readers and the tags, then reads a file of frames as the controller sends
''' them (hex bytes, one frame a line; # starts a comment) and hands each command on as the host
''' does once the comms layer has let it through: head status to the tag store's access decision
''' (the answer frame is printed and the read logged as a transaction), pings and status to the
''' reader, connect and sync frames to CConnectObject (every frame it asks to send is printed). At
''' the end the changes are written back and the transactions printed.
''' Usage: ObjectsExample frames.txt [FireBird path.fdb | MySQL]
''' With "window" in place of the frames file it opens ReadersWindow on the database's readers.
''' Message boxes the library shows are printed and answered with OK; its database chooser and the
''' dialogs that opens are left to the user. A database that can't be opened ends it with the library's message.
''' </summary>
Module Program
    Private _Readers As CReadersSingleton
    Private _Tags As CTagObjects
    Private _Link As CConnectObject
    Private _EventsShown As Integer
    Private _Logged As Integer

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: ObjectsExample frames.txt [FireBird path.fdb | MySQL]")
            Return 1
        End If
        Dim settings As CSettingsManager = CSettingsManager.GetInstance
        If args.Length > 1 Then
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseType, args(1))
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseServer, If(args(1).ToUpper = "MYSQL", "tanda", "localhost"))
            settings.SaveSetting(CSettingsManager.SettingTypes.DatabaseLocation, If(args.Length > 2, args(2), "tanda"))
        End If
        Dim boxes As Timer = CloseMessageBoxes()

        Dim db As CDatabaseManager
        Try
            db = CDatabaseManager.GetInstance
        Catch ex As ApplicationException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("Database: {0} {1}", db.DatabaseType, settings.GetSetting(CSettingsManager.SettingTypes.DatabaseLocation))
        LoadReaders()
        If args(0) = "window" Then
            ' In the window the user answers the dialogs.
            boxes.Stop()
            Application.Run(New ReadersWindow(_Readers.getDatabaseReaders))
            Return 0
        End If
        LoadTags()
        _Link = New CConnectObject
        AddHandler _Link.SendMessageToAppLayer, Sub(command, address) Console.WriteLine("  PC sends    " & Hex(command))

        For Each line As String In File.ReadAllLines(args(0))
            If line.Trim = "" OrElse line.Trim.StartsWith("#") Then Continue For
            Console.WriteLine("Controller  " & line.Trim)
            HandOn(CFactory.CreateCommands(New CFrame(line.Trim.Split(" "c))))
            ShowEvents()
        Next

        WriteBack(db)
        Return 0
    End Function

    Private Sub LoadReaders()
        _Readers = CReadersSingleton.GetInstance
        For Each reader As CReader In _Readers.getDatabaseReaders
            Console.WriteLine("Reader {0}: {1}{2}", reader.HeadNumber, reader.ReaderName, If(reader.IsController, " (controller)", ""))
        Next
        ' The host logs what the readers report.
        AddHandler _Readers.ReaderComingOnline, Sub(r) Log(r, TransactionType.Reader_Coming_On_Line)
        AddHandler _Readers.ReaderGoingOffline, Sub(r) Log(r, TransactionType.Reader_Going_Off_Line)
        AddHandler _Readers.ReaderDoorForcedOpen, Sub(r) Log(r, TransactionType.Door_Forced_Open)
        AddHandler _Readers.ReaderDoorForcedOpenHasBeenReset, Sub(r) Log(r, TransactionType.Door_Forced_Open_Has_Been_Reset)
        AddHandler _Readers.ReaderDoorLeftOpen, Sub(r) Log(r, TransactionType.Door_Left_Open)
        AddHandler _Readers.ReaderDoorLeftOpenHasClosed, Sub(r) Log(r, TransactionType.Door_Left_Open_Has_Closed)
        AddHandler _Readers.ReaderFRXReceived, Sub(r) Log(r, TransactionType.FRX_Received)
        AddHandler _Readers.ReaderFireReceived, Sub(r) Log(r, TransactionType.Fire_Input_Activated)
        AddHandler _Readers.ReaderPanicReceived, Sub(r) Log(r, TransactionType.Panic_Input_Activated)
    End Sub

    Private Sub Log(ByVal reader As CReader, ByVal type As TransactionType)
        Console.WriteLine("  {0}: {1}", reader.FullReaderName, type.ToString.Replace("_", " ").ToLower)
        _Logged += 1
        Dim logged As New CWriteReaderInfoToTransactionsTable(Now, reader, type)
    End Sub

    Private Sub LoadTags()
        _Tags = CTagObjects.GetInstance
        ' The tags may load on a thread of their own.
        Dim until As Date = Now.AddSeconds(10)
        While Not _Tags.Instantiated AndAlso Now < until
            Wait()
        End While
        For Each tag As CTagObject In _Tags.GetAllTags
            Console.WriteLine("Tag {0}: index {1}, employee {2}{3}", tag.TagNumber, tag.TagIndex, tag.EmployeeID, If(tag.Suspended, ", suspended", ""))
        Next
    End Sub

    ''' <summary>Hands a command on to the part of 008 that deals with it.</summary>
    Private Sub HandOn(ByVal command As CCommandFrame)
        If TypeOf command Is CComHeadStatusRequest Then
            Dim status As CComHeadStatusRequest = CType(command, CComHeadStatusRequest)
            Dim reader As CReader = _Readers.GetReader(status.HeadAddress)
            If reader IsNot Nothing AndAlso reader.UpdateReaderStatus(status) Then
                Console.WriteLine("  {0}: status changed (door 1 {1}, in alarm {2})", reader.FullReaderName, If(reader.IsDoor1Open, "open", "closed"), reader.IsInAlarmCondition)
            End If
            If status.TagAttached Then
                Dim answer As CComAccessGrantedDenied = Nothing
                _Tags.AllowAccess(status, answer)
                Console.WriteLine("  tag {0} at head {1}: {2}{3}", status.TagSerialNumber, status.HeadAddress, status.ShortAccessDeniedReason,
                                  If(status.AccessAllowed, "", " (" & status.VerboseAccessDeniedReason & ")"))
                Console.WriteLine("  PC sends    " & Hex(answer))
                _Logged += 1
                Dim logged As New CWriteToTransactionsTable(status)
            End If
        ElseIf TypeOf command Is CComPing Then
            Dim reader As CReader = _Readers.GetReader(command.HeadAddress)
            If reader IsNot Nothing Then
                reader.UpdateReaderStatus(CType(command, CComPing))
                Console.WriteLine("  {0} is {1}", reader.FullReaderName, If(reader.IsOnline, "online", "offline"))
            End If
        ElseIf TypeOf command Is CComGetOnlineVersions Then
            Dim versions As CComGetOnlineVersions = CType(command, CComGetOnlineVersions)
            _Link.VersionInformation(versions)
            Console.WriteLine("  controller {0}, firmware {1}, hardware {2}", versions.ProductCode, versions.FirmwareVersion, versions.HardwareVersion)
        ElseIf TypeOf command Is CComGeneralSynchroniseCommand Then
            Console.WriteLine("  sync state: " & _Link.PerformSynchronisation(CType(command, CComGeneralSynchroniseCommand)).ToString)
        Else
            Console.WriteLine("  (" & command.GetType.Name & " is not the host's to hand on here)")
        End If
    End Sub

    Private Sub ShowEvents()
        Dim entries As String() = CEventList.getInstance.Entries
        For i As Integer = _EventsShown To entries.Length - 1
            Console.WriteLine("  event list: " & entries(i))
        Next
        _EventsShown = entries.Length
    End Sub

    ''' <summary>Writes the changed tags and readers back and prints the transactions log.</summary>
    Private Sub WriteBack(ByVal db As CDatabaseManager)
        _Tags.WriteInfoToDatabase(Nothing)
        _Readers.WriteInfoToDatabase()
        ' The transactions are written on threads of their own.
        Dim until As Date = Now.AddSeconds(10)
        While CInt(db.GetDataView("select count(*) from transactions")(0)(0)) < _Logged AndAlso Now < until
            Wait()
        End While
        Console.WriteLine("Transactions:")
        For Each row As DataRowView In db.GetDataView("select transactiontime, readerid, tagno, transferallowed, comments from transactions order by id")
            Console.WriteLine("  " & String.Join(" | ", row.Row.ItemArray.Select(Function(v) Convert.ToString(v))))
        Next
    End Sub

    Private Function Hex(ByVal command As CCommandFrame) As String
        Return command.PackageFrame.PrintHexBytes(" ")
    End Function

    Private Sub Wait()
        Application.DoEvents()
        Threading.Thread.Sleep(50)
    End Sub

    Private Function CloseMessageBoxes() As Timer
        Dim boxes As New Timer With {.Interval = 100}
        AddHandler boxes.Tick, Sub()
                                   For Each f As Form In New ArrayList(Application.OpenForms)
                                       If f.Modal AndAlso f.Visible AndAlso f.GetType.DeclaringType Is GetType(MessageBox) Then
                                           Console.WriteLine("[message box] " & f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        boxes.Start()
        Return boxes
    End Function
End Module
