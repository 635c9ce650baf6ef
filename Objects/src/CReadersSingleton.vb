' Keeps one process-wide collection of reader objects (CReader, including CController) loaded from
' the readers table, and offers lookups, filtered lists and list-control data sources over it.
' CReadersSingleton is the public face: GetInstance creates it lazily under a mutex, and its
' members forward to a private CReaders instance held in a shared field. CReaders owns a
' CReaderArray indexed by head number, fills it from the database when built, and every 30 seconds
' writes back readers flagged for database sync. Reader events pass from CReaderArray through
' CReaders to CReadersSingleton, each layer re-raising them unchanged, so callers subscribe only
' here. RefreshReaders swaps in a freshly loaded collection and re-attaches the relays.
Imports System.Math
Imports System.Threading
Imports Microsoft.VisualBasic
Imports ADODB
Imports Singletons
Imports Singletons.CErrorManager

''' <summary>
''' The constructor is private, so GetInstance is the only way to get an instance, and all of its
''' state lives in shared fields.
''' </summary>
Public Class CReadersSingleton

    ''' <summary>
    ''' Each of the eleven reader events from here down to ReaderPanicReceived is re-raised by a
    ''' matching _Readers_ handler below. Subscribing here rather than to the collection keeps the
    ''' subscription alive when RefreshReaders replaces it.
    ''' </summary>
    Public Event ReaderComingOnline(ByVal myReader As CReader)
    Public Event ReaderGoingOffline(ByVal myReader As CReader)
    Public Event FormatPanel(ByVal myReader As CReader)
    Public Event ReaderStatusChanged(ByVal myReader As CReader)
    Public Event ReaderDoorForcedOpen(ByVal myReader As CReader)
    Public Event ReaderDoorForcedOpenHasBeenReset(ByVal myReader As CReader)
    Public Event ReaderDoorLeftOpen(ByVal myReader As CReader)
    Public Event ReaderDoorLeftOpenHasClosed(ByVal myReader As CReader)
    Public Event ReaderFRXReceived(ByVal myReader As CReader)
    Public Event ReaderFireReceived(ByVal myReader As CReader)
    Public Event ReaderPanicReceived(ByVal myReader As CReader)
    Public Event SetProgressBarLength(ByVal intLength As Integer)
    Public Event IncrementProgressBar()

    ''' <summary>
    ''' The single instance, created on the first GetInstance call and never cleared.
    ''' </summary>
    Private Shared _ReadersSingleton As CReadersSingleton
    ''' <summary>
    ''' The current collection; RefreshReaders replaces it, so code must not keep a reference to an
    ''' old one.
    ''' </summary>
    Private Shared WithEvents _Readers As CReaders
    ''' <summary>
    ''' Serializes instance creation in GetInstance and collection replacement in RefreshReaders.
    ''' </summary>
    Private Shared _mu As New System.Threading.Mutex

    ''' <summary>
    ''' Runs only inside GetInstance while _mu is held. Building CReaders loads every reader from
    ''' the database before it returns, so the first GetInstance call waits for that load.
    ''' </summary>
    Private Sub New()
        _Readers = New CReaders
        AddReadersHandlers()
    End Sub

    ''' <summary>
    ''' Relays the events of the current collection; RefreshReaders calls it again for the new one.
    ''' </summary>
    Private Sub AddReadersHandlers()
        AddHandler _Readers.ReaderComingOnline, AddressOf _Readers_ReaderComingOnline
        AddHandler _Readers.ReaderGoingOffline, AddressOf _Readers_ReaderGoingOffline
        AddHandler _Readers.ReaderStatusChanged, AddressOf _Readers_ReaderStatusChanged
        AddHandler _Readers.FormatPanel, AddressOf _Readers_FormatPanel
        AddHandler _Readers.ReaderDoorForcedOpen, AddressOf _Readers_ReaderDoorForcedOpen
        AddHandler _Readers.ReaderDoorForcedOpenHasBeenReset, AddressOf _Readers_ReaderDoorForcedOpenHasBeenReset
        AddHandler _Readers.ReaderDoorLeftOpen, AddressOf _Readers_ReaderDoorLeftOpen
        AddHandler _Readers.ReaderDoorLeftOpenHasClosed, AddressOf _Readers_ReaderDoorLeftOpenHasClosed
        AddHandler _Readers.ReaderFRXReceived, AddressOf _Readers_ReaderFRXReceived
        AddHandler _Readers.ReaderFireReceived, AddressOf _Readers_ReaderFireReceived
        AddHandler _Readers.ReaderPanicReceived, AddressOf _Readers_ReaderPanicReceived
    End Sub

    ''' <summary>
    ''' Performs the same write-back the 30-second timer does, but on the caller's thread. The write
    ''' ignores its state argument, so Nothing is passed.
    ''' </summary>
    Public Sub WriteInfoToDatabase()
        If _Readers IsNot Nothing Then
            _Readers.WriteInfoToDatabase(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' When no collection exists, the function ends without a Return and yields the Boolean
    ''' default, False.
    ''' </summary>
    Public Function DeleteReader(ByVal ID As Integer) As Boolean
        If _Readers IsNot Nothing Then
            Return _Readers.DeleteReader(ID)
        End If
    End Function

    Enum ListType
        AllReaders
        OnlineReaders
        DatabaseReaders
        OnlineAndDatabaseReaders
        Controllers
    End Enum

    ''' <summary>
    ''' These getters read _Readers without taking _mu, so a call made during RefreshReaders sees
    ''' either the old collection or the new one. Each call builds a new ArrayList, and adding to or
    ''' removing from it leaves the collection unchanged.
    ''' </summary>
    Public ReadOnly Property getOnlineReaders() As ArrayList
        Get
            Return _Readers.getOnlineReaders
        End Get
    End Property

    Public ReadOnly Property getAllReaders() As ArrayList
        Get
            Return _Readers.getAllReaders()
        End Get
    End Property

    Public ReadOnly Property getControllers() As ArrayList
        Get
            Return _Readers.getControllers()
        End Get
    End Property

    Public ReadOnly Property getDatabaseReaders() As ArrayList
        Get
            Return _Readers.getDatabaseReaders()
        End Get
    End Property

    Public ReadOnly Property getOnlineAndDatabaseReaders() As ArrayList
        Get
            Return _Readers.getOnlineAndDatabaseReaders()
        End Get
    End Property

    ''' <summary>
    ''' When IncludeTUH is True, the list gets one extra "Take Up Head" entry at the end; see
    ''' CReaders.getOnlineReadersDataSource.
    ''' </summary>
    Public ReadOnly Property getOnlineReadersDataSource(Optional ByVal IncludeTUH As Boolean = False) As ArrayList
        Get
            Return _Readers.getOnlineReadersDataSource(IncludeTUH)
        End Get
    End Property

    Public ReadOnly Property getDatabaseReadersDataSource(Optional ByVal IncludeTUH As Boolean = False) As ArrayList
        Get
            Return _Readers.getDatabaseReadersDataSource(IncludeTUH)
        End Get
    End Property

    Public ReadOnly Property getOnlineAndDatabaseReadersDataSource(Optional ByVal IncludeTUH As Boolean = False) As ArrayList
        Get
            Return _Readers.getOnlineAndDatabaseReadersDataSource(IncludeTUH)
        End Get
    End Property

    Public ReadOnly Property getControllersDataSource(Optional ByVal IncludeTUH As Boolean = False) As ArrayList
        Get
            Return _Readers.getControllersDataSource(IncludeTUH)
        End Get
    End Property

    Public ReadOnly Property getAllReadersDataSource(Optional ByVal IncludeTUH As Boolean = False) As ArrayList
        Get
            Return _Readers.getAllReadersDataSource(IncludeTUH)
        End Get
    End Property

    ''' <summary>
    ''' Lists the readers whose SyncToController flag is set.
    ''' </summary>
    Public ReadOnly Property getChangedReadersWRTController() As ArrayList
        Get
            Return _Readers.GetChangedReadersWRTController
        End Get
    End Property

    ''' <summary>
    ''' Holding the mutex makes concurrent first callers create only one instance. Finally releases
    ''' the mutex even if construction throws; in that case the field stays Nothing and the next
    ''' call tries again.
    ''' </summary>
    Public Shared Function GetInstance() As CReadersSingleton
        Try
            _mu.WaitOne()
            If _ReadersSingleton Is Nothing Then
                _ReadersSingleton = New CReadersSingleton
            End If

            Return _ReadersSingleton
        Finally
            _mu.ReleaseMutex()
        End Try
    End Function

    ''' <summary>
    ''' Applies new settings to the reader already stored at newReader's head number. The stored
    ''' object is kept and updated in place rather than replaced.
    ''' </summary>
    Public Function UpdateReader(ByVal newReader As CReader) As Boolean
        Try
            ' A controller goes through the CController overload of UpdateReaderSettings, so the
            ' object stored at that head number must also be usable as a CController.
            If TypeOf newReader Is CController Then
                Dim obj As CController = _Readers.GetReaderFromHeadNumber(newReader.HeadNumber)
                obj.UpdateReaderSettings(CType(newReader, CController))
            Else
                Dim obj As CReader = _Readers.GetReaderFromHeadNumber(newReader.HeadNumber)
                obj.UpdateReaderSettings(newReader)
            End If
            Return True
        Catch ex As Exception
            ' Any exception is reported only as False. For example, a head number outside the
            ' array makes the lookup return Nothing, and the call on it then throws.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The getter returns Nothing for a head number outside 0 to Count-1. The setter writes the
    ''' value into that head number's slot.
    ''' </summary>
    Public Property GetReader(ByVal HeadNumber As Integer) As CReader
        Get
            Return _Readers.GetReaderFromHeadNumber(HeadNumber) 'would be better to return a "copy" of the reader from the reader array
        End Get
        Set(ByVal Value As CReader)
            _Readers.GetReaderFromHeadNumber(HeadNumber) = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the first reader with a matching ID, or Nothing. The setter overwrites
    ''' every slot whose reader has that ID.
    ''' </summary>
    Public Property GetReaderByID(ByVal ID As Integer) As CReader
        Get
            Return _Readers.GetReaderByID(ID) 'would be better to return a "copy" of the reader from the reader array
        End Get
        Set(ByVal Value As CReader)
            _Readers.GetReaderByID(ID) = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared, so it can run before any instance exists. It replaces the whole collection under the
    ''' same mutex GetInstance uses.
    ''' </summary>
    Public Shared Sub RefreshReaders()
        ' Waits at most 2 seconds for the mutex. On timeout the current collection stays in place
        ' and only a log line is written.
        If _mu.WaitOne(2000, False) Then
            Try
                ' Building CReaders reloads every reader from the database and starts its own
                ' 30-second write timer. The old collection serves other threads until then.
                _Readers = New CReaders
                ' Without an instance there is nobody to relay to, and the constructor later
                ' builds its own collection anyway.
                If _ReadersSingleton IsNot Nothing Then _ReadersSingleton.AddReadersHandlers()
            Finally
                _mu.ReleaseMutex()
            End Try
        Else
            CErrorManager.WriteToFile("CReadersSingleTon.RefreshReaders _mu timed out", "MutexTimeouts.txt")
        End If
    End Sub

    ''' <summary>
    ''' Each relay re-raises the collection's event with the same reader argument.
    ''' </summary>
    Private Sub _Readers_ReaderComingOnline(ByVal myReader As CReader)
        RaiseEvent ReaderComingOnline(myReader)
    End Sub

    Private Sub _Readers_ReaderGoingOffline(ByVal myReader As CReader)
        RaiseEvent ReaderGoingOffline(myReader)
    End Sub

    Private Sub _Readers_ReaderStatusChanged(ByVal myReader As CReader)
        RaiseEvent ReaderStatusChanged(myReader)
    End Sub

    Private Sub _Readers_FormatPanel(ByVal myReader As CReader)
        RaiseEvent FormatPanel(myReader)
    End Sub

    Private Sub _Readers_ReaderDoorForcedOpen(ByVal myReader As CReader)
        RaiseEvent ReaderDoorForcedOpen(myReader)
    End Sub

    Private Sub _Readers_ReaderDoorForcedOpenHasBeenReset(ByVal myReader As CReader)
        RaiseEvent ReaderDoorForcedOpenHasBeenReset(myReader)
    End Sub

    Private Sub _Readers_ReaderDoorLeftOpen(ByVal myReader As CReader)
        RaiseEvent ReaderDoorLeftOpen(myReader)
    End Sub

    Private Sub _Readers_ReaderDoorLeftOpenHasClosed(ByVal myReader As CReader)
        RaiseEvent ReaderDoorLeftOpenHasClosed(myReader)
    End Sub

    Private Sub _Readers_ReaderFRXReceived(ByVal myReader As CReader)
        RaiseEvent ReaderFRXReceived(myReader)
    End Sub

    Private Sub _Readers_ReaderFireReceived(ByVal myReader As CReader)
        RaiseEvent ReaderFireReceived(myReader)
    End Sub

    Private Sub _Readers_ReaderPanicReceived(ByVal myReader As CReader)
        RaiseEvent ReaderPanicReceived(myReader)
    End Sub

    ''' <summary>
    ''' Holds the reader array and handles database loading, periodic write-back, filtering and
    ''' event forwarding. Only CReadersSingleton creates it.
    ''' </summary>
    Private Class CReaders
        Public Event ReaderComingOnline(ByVal myReader As CReader)
        Public Event ReaderGoingOffline(ByVal myReader As CReader)
        Public Event FormatPanel(ByVal myReader As CReader)
        Public Event ReaderStatusChanged(ByVal myReader As CReader)
        Public Event ReaderDoorForcedOpen(ByVal myReader As CReader)
        Public Event ReaderDoorForcedOpenHasBeenReset(ByVal myReader As CReader)
        Public Event ReaderDoorLeftOpen(ByVal myReader As CReader)
        Public Event ReaderDoorLeftOpenHasClosed(ByVal myReader As CReader)
        Public Event ReaderFRXReceived(ByVal myReader As CReader)
        Public Event ReaderFireReceived(ByVal myReader As CReader)
        Public Event ReaderPanicReceived(ByVal myReader As CReader)
        Public Event SetProgressBarLength(ByVal intLength As Integer)
        Public Event IncrementProgressBar()

        ''' <summary>
        ''' Declared WithEvents, so the Handles clauses below follow whatever array this field
        ''' holds.
        ''' </summary>
        Private WithEvents _ReaderArray As CReaderArray
        Private DBMan As DatabaseManager.CDatabaseManager
        ''' <summary>
        ''' Holds the write-back timer in a field so it stays referenced and keeps firing for as
        ''' long as this collection lives.
        ''' </summary>
        Private _DatabaseWriteThread As TimerState
        ''' <summary>
        ''' Shared by every CReaders instance, so an old collection's timer and a new one's never
        ''' write to the database at the same moment.
        ''' </summary>
        Private Shared _DatabaseWriteReaderWriterLock As New System.Threading.ReaderWriterLock

        ''' <summary>
        ''' The order matters: the array must exist before LoadAllReaders fills it, and the timer
        ''' starts only after loading. As a result, the first write-back happens 30 seconds after
        ''' the load finishes.
        ''' </summary>
        Public Sub New()
            _ReaderArray = New CReaderArray
            DBMan = DatabaseManager.CDatabaseManager.GetInstance

            LoadAllReaders(DBMan.getConnection)

            _DatabaseWriteThread = New TimerState
            ' The due time and the period are both 30000 ms, so the callback runs every 30 seconds
            ' on a thread-pool thread and receives the TimerState as its state.
            _DatabaseWriteThread.tmr = New System.Threading.Timer(AddressOf WriteInfoToDatabase, _DatabaseWriteThread, 30000, 30000)

        End Sub

        ''' <summary>
        ''' Called by the timer and by CReadersSingleton.WriteInfoToDatabase. It writes each reader
        ''' flagged SyncToDatabase back to the readers table while holding the shared writer lock.
        ''' </summary>
        Public Sub WriteInfoToDatabase(ByVal state As Object)
            Try
                ' Waits up to 10 seconds. On timeout ReaderWriterLock throws ApplicationException,
                ' which the first Catch swallows, so that round writes nothing. Any other
                ' exception is logged to file.
                _DatabaseWriteReaderWriterLock.AcquireWriterLock(10000)


                Dim colChangedReaders As ArrayList = GetChangedReadersWRTDatabase()

                For Each aReader As CReader In colChangedReaders
                    aReader.WriteInfoToReadersTable()
                Next
            Catch ex As ApplicationException
            Catch ex As Exception

                CErrorManager.WriteToFile(ex, "c:\DatabaseThreadTimeout.txt")
            Finally
                ' The lock is released only if it was actually acquired, because releasing a
                ' writer lock that is not held throws.
                If _DatabaseWriteReaderWriterLock.IsWriterLockHeld Then
                    _DatabaseWriteReaderWriterLock.ReleaseWriterLock()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the slot at the reader's own head number; this relies on head numbers being the
        ''' array's indexes.
        ''' </summary>
        Public Sub UpdateReader(ByVal aReader As CReader)
            _ReaderArray.Item(aReader.HeadNumber) = aReader
        End Sub

        ''' <summary>
        ''' Assigning a new array through this setter moves the Handles-bound relays to it, because
        ''' the field is WithEvents.
        ''' </summary>
        Public Overridable Property Readers() As CReaderArray
            Get
                Return _ReaderArray
            End Get
            Set(ByVal Value As CReaderArray)
                _ReaderArray = Value
            End Set
        End Property

        ''' <summary>
        ''' Head numbers are the array's indexes, so the index is the head number itself; for
        ''' example, head 5 gives index 5.
        ''' </summary>
        Protected Function SearchForReaderReturnIndex(ByVal IntHeadNumber As Integer) As Integer
            Return IntHeadNumber
        End Function

        ''' <summary>
        ''' This is a linear scan over the whole array, unlike the head-number lookup, which indexes
        ''' directly.
        ''' </summary>
        Public Property GetReaderByID(ByVal ID As Integer) As CReader
            Get
                For Each aReader As CReader In Me._ReaderArray
                    If aReader.ID = ID Then
                        Return aReader
                    End If
                Next
            End Get
            Set(ByVal Value As CReader)
                ' The loop does not stop at the first match, so if two readers share an ID, both
                ' slots receive Value.
                For i As Integer = 0 To Me._ReaderArray.Count - 1
                    If Me._ReaderArray(i).ID = ID Then
                        Me._ReaderArray(i) = Value
                    End If
                Next
            End Set

        End Property

        ''' <summary>
        ''' Indexes the array directly. Out of range, for example -1 or Count, the getter ends
        ''' without a Return and yields Nothing. The setter performs no range check.
        ''' </summary>
        Public Property GetReaderFromHeadNumber(ByVal HeadNumber As Integer) As CReader
            Get
                If HeadNumber >= 0 And HeadNumber < _ReaderArray.Count Then
                    Return _ReaderArray.Item(HeadNumber)
                End If
            End Get
            Set(ByVal Value As CReader)
                _ReaderArray.Item(HeadNumber) = Value
            End Set
        End Property

        ''' <summary>
        ''' A reader that is in the database gets its ID back, for example 12 for head 3. A reader
        ''' that is not in the database, or whose ID is below zero, gets -1.
        ''' </summary>
        Public Function GetReaderIDFromHeadNumber(ByVal IntHeadNumber As Integer) As Integer
            If _ReaderArray.Item(IntHeadNumber).IsInDatabase Then
                If _ReaderArray.Item(IntHeadNumber).ID >= 0 Then
                    Return _ReaderArray.Item(IntHeadNumber).ID
                Else
                    Return -1
                End If
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Clears the reader's IsInDatabase flag, then deletes its row from the readers table. If
        ''' no reader has this ID, the first step throws on Nothing, the row is not deleted, and
        ''' False is returned.
        ''' </summary>
        Public Function DeleteReader(ByVal ID As Integer) As Boolean
            Try
                ' The flag is cleared before the delete. If deleteItem then fails, the reader
                ' stays marked as not in the database even though its row remains.
                Me.GetReaderByID(ID).IsInDatabase = False
                DBMan.deleteItem(TableName, ID)
                Return True
            Catch ex As Exception
                ReportError(ex, ErrorLevels.Debug)
                Return False
            End Try
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return _ReaderArray.Count()
            End Get
        End Property

        ''' <summary>
        ''' Builds one reader per row of the readers table, in head-number order, and places each
        ''' into the array. It raises progress events: the length first, then one increment per row.
        ''' </summary>
        Public Sub LoadAllReaders(ByVal dbConnection As ADODB.Connection)

            Dim rs As DatabaseManager.CRecordSet
            rs = DBMan.GetRecordSet

            ' A static cursor is requested because with ADO it reports a true RecordCount, which
            ' becomes the progress bar length.
            rs.Open("Select " & CReader.DBFieldName.ID.ToString & ", " & _
                    CReader.DBFieldName.HeadNumber.ToString & _
                    "  from readers order by " & CReader.DBFieldName.HeadNumber.ToString, _
                    dbConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)

            RaiseEvent SetProgressBarLength(rs.RecordCount)

            Do Until rs.EOF
                'getting a list of all readers including their head numbers
                Dim aReader As CReader
                ' Only the ID column is read; CReaderFactory.FromID produces the full reader from
                ' that ID.
                Dim uuid As Integer = rs.FieldValue(CReader.DBFieldName.ID.ToString)

                aReader = CReaderFactory.FromID(uuid)

                ' ReplaceReader decides where the reader is placed in the array.
                _ReaderArray.ReplaceReader(aReader)

                rs.MoveNext()
                RaiseEvent IncrementProgressBar()
            Loop

            rs.Close()
            rs = Nothing
        End Sub

        ''' <summary>
        ''' Collects readers whose SyncToController flag is set; any exception while enumerating
        ''' propagates to the caller.
        ''' </summary>
        Public Function GetChangedReadersWRTController() As ArrayList
            Dim colChangedReaders As New ArrayList
            Try
                For Each aReader As CReader In _ReaderArray
                    If aReader.SyncToController Then
                        colChangedReaders.Add(aReader)
                    End If
                Next

                Return colChangedReaders
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Collects readers whose SyncToDatabase flag is set; WriteInfoToDatabase writes exactly
        ''' this set.
        ''' </summary>
        Public Function GetChangedReadersWRTDatabase() As ArrayList
            Dim colChangedReaders As New ArrayList
            Try
                For Each aReader As CReader In _ReaderArray
                    If aReader.SyncToDatabase Then
                        colChangedReaders.Add(aReader)
                    End If
                Next

                Return colChangedReaders
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Keeps the readers whose IsController flag is set.
        ''' </summary>
        Public Function getControllers() As ArrayList

            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In _ReaderArray
                If aReader.IsController Then
                    colOnlineReadersDataSource.Add(aReader)
                End If
            Next

            Return colOnlineReadersDataSource
        End Function



        ''' <summary>
        ''' Turns each controller into a CListControlMember pairing its ReaderName with its
        ''' HeadNumber, suitable for binding to a list control.
        ''' </summary>
        Public Function getControllersDataSource(Optional ByVal boolIncludeTUH As Boolean = False) As ArrayList

            Dim colOnlineReaders As ArrayList = getControllers()
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In colOnlineReaders
                colOnlineReadersDataSource.Add(New CListControlMember(aReader.ReaderName, aReader.HeadNumber))
            Next

            If boolIncludeTUH Then
                ' The extra entry always goes last with value 254. For example, controllers at
                ' heads 1 and 4 with the flag set give three entries: 1, 4, 254.
                colOnlineReadersDataSource.Add(New CListControlMember("Take Up Head", 254))
            End If

            colOnlineReaders = Nothing
            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Same shape as getControllersDataSource, but over every reader in the array.
        ''' </summary>
        Public Function getAllReadersDataSource(Optional ByVal boolIncludeTUH As Boolean = False) As ArrayList

            Dim colOnlineReaders As ArrayList = getAllReaders()
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In colOnlineReaders
                colOnlineReadersDataSource.Add(New CListControlMember(aReader.ReaderName, aReader.HeadNumber))
            Next

            If boolIncludeTUH Then
                colOnlineReadersDataSource.Add(New CListControlMember("Take Up Head", 254))
            End If

            colOnlineReaders = Nothing
            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Same shape as getControllersDataSource, but over readers that are online or in the
        ''' database.
        ''' </summary>
        Public Function getOnlineAndDatabaseReadersDataSource(Optional ByVal boolIncludeTUH As Boolean = False) As ArrayList

            Dim colOnlineReaders As ArrayList = getOnlineAndDatabaseReaders()
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In colOnlineReaders
                colOnlineReadersDataSource.Add(New CListControlMember(aReader.ReaderName, aReader.HeadNumber))
            Next

            If boolIncludeTUH Then
                colOnlineReadersDataSource.Add(New CListControlMember("Take Up Head", 254))
            End If

            colOnlineReaders = Nothing
            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Or does not short-circuit, so IsOnline is read even for readers that are already in the
        ''' database.
        ''' </summary>
        Public Function getOnlineAndDatabaseReaders() As ArrayList

            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In _ReaderArray
                If aReader.IsInDatabase Or aReader.IsOnline Then
                    colOnlineReadersDataSource.Add(aReader)
                End If
            Next

            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Copies every array entry into a new list, in the array's enumeration order.
        ''' </summary>
        Public Function getAllReaders() As ArrayList
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In _ReaderArray
                colOnlineReadersDataSource.Add(aReader)
            Next

            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Same shape as getControllersDataSource, but over readers flagged IsInDatabase.
        ''' </summary>
        Public Function getDatabaseReadersDataSource(Optional ByVal boolIncludeTUH As Boolean = False) As ArrayList

            Dim colOnlineReaders As ArrayList = getDatabaseReaders()
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In colOnlineReaders
                colOnlineReadersDataSource.Add(New CListControlMember(aReader.ReaderName, aReader.HeadNumber))
            Next

            If boolIncludeTUH Then
                colOnlineReadersDataSource.Add(New CListControlMember("Take Up Head", 254))
            End If

            colOnlineReaders = Nothing
            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Keeps readers whose IsInDatabase flag is set; DeleteReader clears that flag, which
        ''' removes the reader from this list.
        ''' </summary>
        Public Function getDatabaseReaders() As ArrayList

            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In _ReaderArray
                If aReader.IsInDatabase Then
                    colOnlineReadersDataSource.Add(aReader)
                End If
            Next

            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Same shape as getControllersDataSource, but over readers flagged IsOnline.
        ''' </summary>
        Public Function getOnlineReadersDataSource(Optional ByVal boolIncludeTUH As Boolean = False) As ArrayList

            Dim colOnlineReaders As ArrayList = getOnlineReaders()
            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In colOnlineReaders
                colOnlineReadersDataSource.Add(New CListControlMember(aReader.ReaderName, aReader.HeadNumber))
            Next

            If boolIncludeTUH Then
                colOnlineReadersDataSource.Add(New CListControlMember("Take Up Head", 254))
            End If

            colOnlineReaders = Nothing
            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' Keeps readers whose IsOnline flag is set at the moment of the call.
        ''' </summary>
        Public Function getOnlineReaders() As ArrayList

            Dim colOnlineReadersDataSource As New ArrayList

            For Each aReader As CReader In _ReaderArray
                If aReader.IsOnline Then
                    colOnlineReadersDataSource.Add(aReader)
                End If
            Next

            Return colOnlineReadersDataSource
        End Function

        ''' <summary>
        ''' The array's events are re-raised here, and the singleton re-raises them again, so reader
        ''' events reach its subscribers.
        ''' </summary>
        Private Sub _ReaderArray_ReaderComingOnline(ByVal myReader As CReader) Handles _ReaderArray.ReaderComingOnline
            RaiseEvent ReaderComingOnline(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderStatusChanged(ByVal myReader As CReader) Handles _ReaderArray.ReaderStatusChanged
            RaiseEvent ReaderStatusChanged(myReader)
        End Sub

        ''' <summary>
        ''' The progress events are forwarded unchanged, just like the reader events.
        ''' </summary>
        Private Sub _ReaderArray_SetProgressBarLength(ByVal intLength As Integer) Handles _ReaderArray.SetProgressBarLength
            RaiseEvent SetProgressBarLength(intLength)
        End Sub

        Private Sub _ReaderArray_IncrementProgressBar() Handles _ReaderArray.IncrementProgressBar
            RaiseEvent IncrementProgressBar()
        End Sub

        Private Sub _ReaderArray_FormatPanel(ByVal myReader As CReader) Handles _ReaderArray.FormatPanel
            RaiseEvent FormatPanel(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderGoingOffline(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderGoingOffline
            RaiseEvent ReaderGoingOffline(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderDoorForcedOpen(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderDoorForcedOpen
            RaiseEvent ReaderDoorForcedOpen(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderDoorForcedOpenHasBeenReset(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderDoorForcedOpenHasBeenReset
            RaiseEvent ReaderDoorForcedOpenHasBeenReset(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderDoorLeftOpen(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderDoorLeftOpen
            RaiseEvent ReaderDoorLeftOpen(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderDoorLeftOpenHasClosed(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderDoorLeftOpenHasClosed
            RaiseEvent ReaderDoorLeftOpenHasClosed(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderFRXReceived(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderFRXReceived
            RaiseEvent ReaderFRXReceived(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderFireReceived(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderFireReceived
            RaiseEvent ReaderFireReceived(myReader)
        End Sub

        Private Sub _ReaderArray_ReaderPanicReceived(ByVal myReader As Objects.CReader) Handles _ReaderArray.ReaderPanicReceived
            RaiseEvent ReaderPanicReceived(myReader)
        End Sub
#Region " member variables "
        ''' <summary>
        ''' The readers table name that DeleteReader passes to the database manager.
        ''' </summary>
        Protected Const TableName As String = "readers"
#End Region

    End Class

End Class
