' Keeps one process-wide, in-memory cache of tag objects keyed by tag number, loaded from the
' database on first use and then shared by access decisions, tag copying and the query methods.
' GetInstance builds the single instance under a mutex. The constructor loads every tag row,
' optionally on a background thread, merging rows of the same tag through AddTag. It then starts a
' 30 s database-write timer and a 500 ms expiry timer, and only after that flags the cache as
' instantiated; until then most public lookups return Nothing, False, zero or an empty list.
' Membership of the shared SortedList is guarded by a ReaderWriterLock taken with a 200 ms
' timeout. Each tag's sync-to-database and sync-to-controller flags mark which tags the write
' timer and controller-side callers still have to push.
Imports DatabaseManager, Singletons
Imports ADODB
Imports System.Threading
Imports Objects.Commands

''' <summary>
''' A private constructor plus shared fields make this a singleton; all collection state lives in
''' shared fields, so the instance is only a handle to them.
''' </summary>
Public Class CTagObjects
    ''' <summary>
    ''' Milliseconds to wait for the singleton mutex and for every reader or writer lock on the
    ''' collection; on a lock timeout ReaderWriterLock throws ApplicationException to the caller.
    ''' </summary>
    Private Const Timeout As Integer = 200
    ''' <summary>
    ''' Serialises GetInstance so two first callers cannot both construct and load the cache.
    ''' </summary>
    Private Shared _mu As New Mutex
    Private Shared _TagObjects As CTagObjects
    ''' <summary>
    ''' The cache itself, keyed by tag number; being sorted, every enumeration below visits tags in
    ''' ascending tag-number order.
    ''' </summary>
    Private Shared _slTagObjects As SortedList(Of Long, CTagObject)
    ''' <summary>
    ''' Taken only as an exclusive lock by WriteInfoToDatabase, so overlapping timer callbacks
    ''' cannot write tags at the same time; it is separate from the collection lock.
    ''' </summary>
    Private Shared _DatabaseWriteReaderWriterLock As New ReaderWriterLock
    ''' <summary>
    ''' Guards membership of _slTagObjects; it is created in the constructor, and the acquire and
    ''' release helpers accept it being Nothing.
    ''' </summary>
    Private Shared _TagObjectsReadWriteLock As ReaderWriterLock
    ''' <summary>
    ''' Raised before each acquisition attempt and lowered only when a held lock is released, so a
    ''' timed-out attempt leaves its count raised.
    ''' </summary>
    Private Shared ReaderLocks, WriterLocks As Integer
    ''' <summary>
    ''' Holds the timer objects in shared fields so they stay referenced for the life of the
    ''' process; an unreferenced Threading.Timer may be garbage collected and stop firing.
    ''' </summary>
    Private Shared _DatabaseWriteThread As TimerState
    Private Shared _CheckTagExpiryThread As TimerState
    Private Shared _TimePeriods As New CTimePeriods(True)
    ''' <summary>
    ''' Set only at the end of Initialise, after all rows are loaded and both timers exist; read
    ''' through Instantiated as the gate for the public queries.
    ''' </summary>
    Private Shared _Instantiated As New CThreadSafeBoolean(False)
    Public ReadOnly Property Instantiated() As Boolean
        Get
            Return _Instantiated.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Shared time-period table handed to each tag's own AllowAccess check for time barring.
    ''' </summary>
    Public ReadOnly Property TimeBarringInfo() As CTimePeriods
        Get
            Return _TimePeriods
        End Get
    End Property
    ''' <summary>
    ''' With InstantiateInBackground True the constructor returns before any tag is loaded, leaving
    ''' Instantiated False until the worker thread finishes Initialise; with False the caller, and
    ''' GetInstance holding its mutex, blocks until loading completes.
    ''' </summary>
    Private Sub New(Optional ByVal InstantiateInBackground As Boolean = False)
        _TagObjectsReadWriteLock = New ReaderWriterLock
        _slTagObjects = New SortedList(Of Long, CTagObject)
        _TimePeriods = New CTimePeriods(True)
        If InstantiateInBackground Then
            ' Threads created this way are foreground threads by default, so the process cannot
            ' exit until the load finishes.
            Dim objThread As New Thread(AddressOf Me.Initialise)
            objThread.Priority = ThreadPriority.AboveNormal
            objThread.Start()
        Else
            Initialise()
        End If
    End Sub
    Private Sub Initialise()
        Dim Cnn As CDatabaseManager = CDatabaseManager.GetInstance
        Dim Rs As CRecordSet = Cnn.GetRecordSet
        ' One row per tag and reader row, with the tag's four counters joined onto each row as
        ' Counter1 to Counter4 columns; the counter joins key on the reader table's tag number, so
        ' a tag with no reader rows also gets no counter values. Ordering by tag then reader keeps
        ' a tag's rows together.
        Dim SelectString As String = "Select e7.*, t3.*, t21.COUNTERCURRENTVALUE as Counter1CurrentValue, t21.COUNTERPREVIOUSVALUE as Counter1PreviousValue, t21.COUNTERNAME as Counter1Name, t22.COUNTERCURRENTVALUE as Counter2CurrentValue, t22.COUNTERPREVIOUSVALUE as Counter2PreviousValue, t22.COUNTERNAME as Counter2Name, t23.COUNTERCURRENTVALUE as Counter3CurrentValue, t23.COUNTERPREVIOUSVALUE as Counter3PreviousValue, t23.COUNTERNAME as Counter3Name, t24.COUNTERCURRENTVALUE as Counter4CurrentValue, t24.COUNTERPREVIOUSVALUE as Counter4PreviousValue, t24.COUNTERNAME as Counter4Name from emptags e7 left join tagsreaders t3 on e7.tagno = t3.tagno left join tagscounters t21 on t3.tagno = t21.tagno and t21.counternumber=1 left join tagscounters t22 on t3.tagno = t22.tagno and t22.counternumber=2 left join tagscounters t23 on t3.tagno = t23.tagno and t23.counternumber=3 left join tagscounters t24 on t3.tagno = t24.tagno and t24.counternumber=4 order by e7.tagno, readerid"
        ' Static, read-only cursor: the rows are only read forward once here.
        Rs.Open(SelectString, Cnn.getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
        Do While Not Rs.EOF
            Dim NewTag As New CTagObject(Rs)
            ' A tag with several reader rows arrives as several CTagObjects, and each later one
            ' reaches AddTag's merge branch; source Neither makes AddTag set no sync flag itself.
            AddTag(NewTag, CThreadSafeMember.ChangeSourceEnum.Neither)
            Rs.MoveNext()
        Loop
        _DatabaseWriteThread = New TimerState
        ' First database write 30 s after loading, then every 30 s; the TimerState is passed back
        ' to the callback as its state.
        _DatabaseWriteThread.tmr = New Threading.Timer(AddressOf WriteInfoToDatabase, _DatabaseWriteThread, 30000, 30000)
        _CheckTagExpiryThread = New TimerState
        ' Expiry check every 500 ms. Both timers start before Instantiated is set, and their
        ' callbacks find nothing to do until it is.
        _CheckTagExpiryThread.tmr = New Threading.Timer(AddressOf CheckExpiry, _CheckTagExpiryThread, 500, 500)
        Rs.Close()
        Rs = Nothing
        ' Setting this last exposes the cache to the public methods only once it is fully loaded.
        _Instantiated.SetValue(True)
    End Sub

    ''' <summary>
    ''' Timer callback that asks each cached tag to re-evaluate its own expiry, holding a reader
    ''' lock so the list cannot change during the enumeration.
    ''' </summary>
    Private Sub CheckExpiry(ByVal state As Object)
        ' A lock timeout or any error from a tag is swallowed; the next tick 500 ms later tries
        ' again.
        Try
            If Me.Instantiated Then
                AcquireReaderLock("CheckExpiry")
                For Each objTagObject In _slTagObjects.Values
                    objTagObject.CheckExpiry()
                Next
            End If
        Catch ex As Exception
        Finally
            ' Runs even when no lock was taken (not yet instantiated, or the acquire timed out);
            ' the helper releases only if the current thread holds a reader lock.
            ReleaseReaderLock("CheckExpiry")
        End Try
    End Sub
    ''' <summary>
    ''' Counts the attempt, then waits up to Timeout; a timeout reaches the caller as
    ''' ApplicationException, and the caller's Finally still calls the release helper.
    ''' </summary>
    Private Sub AcquireReaderLock(ByVal Caller As String)
        Try
            ReaderLocks += 1
            If _TagObjectsReadWriteLock IsNot Nothing Then _TagObjectsReadWriteLock.AcquireReaderLock(Timeout)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub
    Private Sub AcquireWriterLock(ByVal Caller As String)
        Try
            WriterLocks += 1
            ' Writer access waits for every reader, so a thread that already holds a reader lock
            ' and asks for this one will time out.
            If _TagObjectsReadWriteLock IsNot Nothing Then _TagObjectsReadWriteLock.AcquireWriterLock(Timeout)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Releases and uncounts only when the calling thread holds a reader lock, so Finally blocks
    ''' may call it unconditionally.
    ''' </summary>
    Private Sub ReleaseReaderLock(ByVal Caller As String)
        If _TagObjectsReadWriteLock IsNot Nothing AndAlso _TagObjectsReadWriteLock.IsReaderLockHeld Then
            _TagObjectsReadWriteLock.ReleaseReaderLock()
            ReaderLocks -= 1
        End If
    End Sub
    ''' <summary>
    ''' Writer counterpart of ReleaseReaderLock, checked with IsWriterLockHeld.
    ''' </summary>
    Private Sub ReleaseWriterLock(ByVal Caller As String)
        If _TagObjectsReadWriteLock IsNot Nothing AndAlso _TagObjectsReadWriteLock.IsWriterLockHeld Then
            _TagObjectsReadWriteLock.ReleaseWriterLock()
            WriterLocks -= 1
        End If
    End Sub

    ''' <summary>
    ''' Timer callback that pushes pending tag changes to the database. Tag numbers are collected
    ''' first, so the per-tag work below runs with no collection lock held and DeleteTag can take
    ''' the writer lock.
    ''' </summary>
    Public Sub WriteInfoToDatabase(ByVal state As Object)
        Try
            ' Waits up to 10 s for exclusive use; if a previous run is still writing, the
            ' ApplicationException thrown on timeout is caught below and this tick does nothing.
            _DatabaseWriteReaderWriterLock.AcquireWriterLock(10000)
            For Each TagNumber In GetChangedTagsWRTDB()
                Dim objTag As CTagObject = GetTag(TagNumber)
                ' The tag may have been removed between collecting the numbers and this lookup.
                If objTag Is Nothing Then Continue For
                ' The tag's own write result decides the follow-up: remove it from the cache, or
                ' set its database sync flag to False or True as reported, written with source
                ' Neither.
                Select Case objTag.WriteToDatabase()
                    Case CTagObject.WriteToDatabaseResultEnum.DeleteTag
                        DeleteTag(TagNumber)
                    Case CTagObject.WriteToDatabaseResultEnum.SyncToDatabaseIsFalse
                        objTag.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.Neither) = False
                    Case CTagObject.WriteToDatabaseResultEnum.SyncToDatabaseIsTrue
                        objTag.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.Neither) = True
                End Select
            Next
        Catch ex As ApplicationException
        Catch ex As System.Exception
            ' Other failures are logged to a file; ApplicationException, which covers the lock
            ' timeout, is dropped without logging.
            CErrorManager.WriteToFile(ex, "c:\DatabaseThreadTimeout.txt")
        Finally
            ' Released only if this thread obtained it, so a timed-out wait does not throw here.
            If _DatabaseWriteReaderWriterLock.IsWriterLockHeld Then
                _DatabaseWriteReaderWriterLock.ReleaseWriterLock()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Creates a fresh tag object for the number and passes it to the object overload, so merging
    ''' and sync flags follow ChangeSource the same way.
    ''' </summary>
    Public Sub AddTag(ByVal TagNumber As Long, ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        Try
            Dim NewTag As New CTagObject(TagNumber, True)

            AddTag(NewTag, ChangeSource)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Inserts a new tag or, when the number is already cached, overwrites each field of the cached
    ''' object with the incoming one's values, reading with NotSet and writing with ChangeSource.
    ''' The cached object keeps its identity, so references held elsewhere see the new values.
    ''' </summary>
    Public Sub AddTag(ByVal TagObject As CTagObject, ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        Dim TagNumber As Long = TagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
        Try
            ' A writer-lock timeout propagates as ApplicationException and nothing is added or
            ' merged.
            AcquireWriterLock("AddTag")

            If _slTagObjects.ContainsKey(TagNumber) Then
                Dim ExistingTag As CTagObject = _slTagObjects(TagNumber)
                ' Each later row of the same tag during Initialise reaches this branch, passing
                ' its reader settings to AddReaderSettings.
                ExistingTag.AddReaderSettings(TagObject.GetAllReaderSettings, ChangeSource)
                ExistingTag.CurrentAPBLevel(ChangeSource) = TagObject.CurrentAPBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.Deleted(ChangeSource) = TagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.Suspended(ChangeSource) = TagObject.Suspended(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.OneFreeAPBPass(ChangeSource) = TagObject.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.EmployeeID(ChangeSource) = TagObject.EmployeeID(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.IdentityNumber(ChangeSource) = TagObject.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagIndex(ChangeSource) = TagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagNumber(ChangeSource) = TagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagRights(ChangeSource) = TagObject.TagRights(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagExpiryEnabled(ChangeSource) = TagObject.TagExpiryEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagValidFrom(ChangeSource) = TagObject.TagValidFrom(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TagValidTo(ChangeSource) = TagObject.TagValidTo(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.TimeBarringEnabled(ChangeSource) = TagObject.TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.SyncToController(ChangeSource) = TagObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ExistingTag.SyncToDatabase(ChangeSource) = TagObject.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ' Counters are numbered 1 to 4, matching the four counter columns of the load
                ' query.
                For intCounter As Integer = 1 To 4
                    ExistingTag.CounterCurrentValue(intCounter, ChangeSource) = TagObject.CounterCurrentValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                    ExistingTag.CounterPreviousValue(intCounter, ChangeSource) = TagObject.CounterPreviousValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                    ExistingTag.CounterName(intCounter, ChangeSource) = TagObject.CounterName(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                Next
            Else
                ' A new tag's sync flags follow its source: Controller sets the database flag,
                ' Database sets the controller flag, Both sets both, and any other source sets
                ' neither.
                Select Case ChangeSource
                    Case CThreadSafeMember.ChangeSourceEnum.Both
                        TagObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
                        TagObject.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
                    Case CThreadSafeMember.ChangeSourceEnum.Controller
                        TagObject.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
                    Case CThreadSafeMember.ChangeSourceEnum.Database
                        TagObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
                End Select
                ' SortedList.Add throws on a duplicate key; the ContainsKey branch above keeps
                ' that from happening while the writer lock is held.
                _slTagObjects.Add(TagNumber, TagObject)
            End If
        Finally
            ReleaseWriterLock("AddTag")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the index of the first entry between SearchFrom and SearchTo (default: the last
    ''' entry) whose text contains strNodeText, or -1. A Nothing list returns 0, which every caller
    ''' treats as a match, so passing no list means copy everything.
    ''' </summary>
    Private Function IsNodeChecked(ByVal strNodeText As String, ByVal CheckedAttributes As ArrayList, Optional ByVal SearchFrom As Integer = 0, Optional ByVal SearchTo As Integer = -1) As Integer
        If CheckedAttributes Is Nothing Then Return 0
        If SearchTo < 0 Then SearchTo = CheckedAttributes.Count - 1
        For intCounter As Integer = SearchFrom To SearchTo
            ' Entries are late-bound, so each must support Contains with a string argument, as
            ' String does.
            If CheckedAttributes(intCounter).Contains(strNodeText) Then Return intCounter
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the index of the last entry from SearchFrom on that contains strNodeText; if none
    ''' matches it returns SearchFrom itself, and a Nothing list returns 0. Callers pass a first
    ''' match as SearchFrom, so the pair bounds the run of entries for one node.
    ''' </summary>
    Private Function FindLastNode(ByVal strNodeText As String, ByVal CheckedAttributes As ArrayList, Optional ByVal SearchFrom As Integer = 0) As Integer
        Dim LastNodeFound As Integer = SearchFrom
        If CheckedAttributes Is Nothing Then Return 0
        For intCounter As Integer = SearchFrom To CheckedAttributes.Count - 1
            If CheckedAttributes(intCounter).Contains(strNodeText) Then LastNodeFound = intCounter
        Next
        Return LastNodeFound
    End Function
    ''' <summary>
    ''' Copies every attribute: with a Nothing list every IsNodeChecked and FindLastNode call
    ''' returns 0, which counts as checked.
    ''' </summary>
    Public Sub CopyTag(ByVal strCopyFrom As String, ByVal strCopyTo As String)
        CopyTag(strCopyFrom, strCopyTo, Nothing)
    End Sub
    ''' <summary>
    ''' Copies the selected attributes between two cached tags and does nothing if either is absent.
    ''' The tag numbers arrive as strings and are converted implicitly to GetTag's Long parameter; a
    ''' non-numeric string throws and is reported below.
    ''' </summary>
    Public Sub CopyTag(ByVal FromTagNumber As String, ByVal ToTagNumber As String, ByVal AttributesToCopy As ArrayList)
        Try
            Dim CopyFrom As CTagObject = GetTag(FromTagNumber)
            Dim CopyTo As CTagObject = GetTag(ToTagNumber)

            If CopyFrom Is Nothing OrElse CopyTo Is Nothing Then Exit Sub

            ' The searched text is the enum name with underscores replaced by spaces, e.g.
            ' Current_APB_Level becomes "Current APB Level"; any entry containing it selects the
            ' field.
            If IsNodeChecked(CTagObject.TagNodes.Tag_Rights.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.TagRights(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.TagRights(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Current_APB_Level.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.CurrentAPBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.CurrentAPBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Identity_Number.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Suspended.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.Suspended(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.Suspended(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.One_Free_APB_Go.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Tag_Expiry_Enabled.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.TagExpiryEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.TagExpiryEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Tag_Valid_From.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.TagValidFrom(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.TagValidFrom(CThreadSafeMember.ChangeSourceEnum.NotSet)
            If IsNodeChecked(CTagObject.TagNodes.Tag_Valid_To.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.TagValidTo(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.TagValidTo(CThreadSafeMember.ChangeSourceEnum.NotSet)
            ' Expired is copied without a change source, unlike the other fields.
            If IsNodeChecked(CTagObject.TagNodes.Tag_Expired.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.Expired = CopyFrom.Expired
            If IsNodeChecked(CTagObject.TagNodes.Time_Barring_Enabled.ToString.Replace("_", " "), AttributesToCopy) >= 0 Then CopyTo.TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
            ' Reader records are indexed 0 to 31. Entries for reader N are found by the text "-
            ' N\"; the leading "- " stops reader 3 from matching "- 13\". Entries from the first
            ' to the last match bound where that reader's settings are searched.
            For intCounter As Integer = 0 To 31
                Dim FirstFound As Integer = IsNodeChecked("- " & intCounter.ToString & "\", AttributesToCopy)
                If FirstFound >= 0 Then
                    Dim LastfoundIndex As Integer = FindLastNode("- " & intCounter.ToString & "\", AttributesToCopy, FirstFound)
                    If FirstFound <= LastfoundIndex Then
                        ' Starts from the target's existing record for this reader, if any, so
                        ' unchecked settings keep the target's values.
                        Dim NewReaderSettings As CTagReaderRecord = CopyTo.TagReaderRecords(intCounter)
                        If CopyFrom.TagReaderRecords(intCounter) IsNot Nothing Then
                            If NewReaderSettings Is Nothing Then
                                ' The target has no record for this reader, so one is created for
                                ' the target tag number with the source's head number.
                                NewReaderSettings = New CTagReaderRecord(ToTagNumber, CopyFrom(intCounter).HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet), True)
                            Else
                                NewReaderSettings.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            End If
                            ' Each setting is searched for only inside this reader's range, so a
                            ' checked "Access Allowed" under another reader does not copy here.
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Access_Allowed.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.AllowAccess(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).AllowAccess(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Limited_Uses_Enabled.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.LimitedUsesEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).LimitedUsesEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Limited_Uses_Counter.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Time_Lock_Enabled.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimeLockEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimeLockEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Time_Lock_Time.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimeLockTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimeLockTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.APB_Level.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.APBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).APBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.APB_Enabled.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.APBEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).APBEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.APB_Up_Down.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.APBUpDown(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).APBUpDown(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.APB_Structured_Freefall.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.APBStructuredFreefall(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).APBStructuredFreefall(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Controller_Relay.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.Relay(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).Relay(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Offline_Association.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Time_Barring_Enabled.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimeBarringEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Timed_APB_Enabled.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimedAPBEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimedAPBEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Timed_APB_Time.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimedAPBTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimedAPBTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
                            If IsNodeChecked(CTagReaderRecord.TagReaderNodes.Time_Periods.ToString.Replace("_", " "), AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then NewReaderSettings.TimePeriods(CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom(intCounter).TimePeriods(CThreadSafeMember.ChangeSourceEnum.NotSet)
                        End If
                        ' Hands the record to the target even when no setting inside the range was
                        ' checked; when the source has no record for this reader, it is whatever
                        ' the target already held.
                        CopyTo.AddReaderSetting(NewReaderSettings, CThreadSafeMember.ChangeSourceEnum.NotSet)
                    End If
                Else
                    ' No entry names reader N, so the target's setting for that reader is removed;
                    ' a Nothing list never reaches this branch because it yields 0.
                    CopyTo.DeleteReaderSetting(intCounter)
                End If
            Next
            ' For counter N the first entry containing "Counter N" opens the range and the last
            ' containing " N\" closes it; inside it "N\Value" copies current and previous values
            ' together and "N\Name" copies the name. An entry containing "Counter 2\Value" matches
            ' all three texts for counter 2.
            For intCounter As Integer = 1 To 4
                Dim FirstFound As Integer = IsNodeChecked("Counter " & intCounter, AttributesToCopy)
                If FirstFound >= 0 Then
                    Dim LastfoundIndex As Integer = FindLastNode(" " & intCounter.ToString & "\", AttributesToCopy, FirstFound)
                    If FirstFound <= LastfoundIndex Then
                        If IsNodeChecked(intCounter & "\Value", AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then
                            CopyTo.CounterCurrentValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.CounterCurrentValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                            CopyTo.CounterPreviousValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.CounterPreviousValue(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                        End If
                        If IsNodeChecked(intCounter & "\Name", AttributesToCopy, FirstFound, LastfoundIndex) >= 0 Then CopyTo.CounterName(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet) = CopyFrom.CounterName(intCounter, CThreadSafeMember.ChangeSourceEnum.NotSet)
                    End If
                End If
            Next

        Catch ex As System.Exception
            ' Any failure, including a non-numeric tag number string, is reported at level
            ' NoInform; fields already copied stay copied.
            CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.NoInform)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the private check to fill in the request's allowed or denied reasons, then replaces
    ''' accessGrantedDenied with a reply built from the cached tag (Nothing if unknown) and the
    ''' updated request.
    ''' </summary>
    Public Sub AllowAccess(ByRef myHeadStatusRequest As Objects.Commands.CComHeadStatusRequest, ByRef accessGrantedDenied As Objects.Commands.CComAccessGrantedDenied)
        AllowAccess(myHeadStatusRequest)
        accessGrantedDenied = New Objects.Commands.CComAccessGrantedDenied(GetTag(myHeadStatusRequest.TagSerialNumber), myHeadStatusRequest)
    End Sub
    ''' <summary>
    ''' Checks in order: unknown tag, deleted flag, controller index, a reader record for the head
    ''' with access allowed, then the tag's own check against the shared time periods. Usage side
    ''' effects are applied only when all pass; the three early exits return False without assigning
    ''' myHeadStatusRequest.AccessAllowed.
    ''' </summary>
    Private Function AllowAccess(ByRef myHeadStatusRequest As Objects.Commands.CComHeadStatusRequest) As Boolean
        Dim bolAllowAccess As Boolean
        Try
            'Will return False if
            '   Tag does not exist
            '   Deleted flag is set
            '   Tag is not on controller (TagIndex is -1)
            '   The tag does not have rights to open that door
            bolAllowAccess = False
            Dim objTag As CTagObject = GetTag(myHeadStatusRequest.TagSerialNumber)
            If objTag Is Nothing Then
                myHeadStatusRequest.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Not_In_PC_Database, "Tag does not exist in PC Database")
                bolAllowAccess = False
                Exit Function
            ElseIf objTag.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                myHeadStatusRequest.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Waiting_To_Be_Deleted, "Tag is flagged for deletion")
                bolAllowAccess = False
                Exit Function
            ElseIf objTag.TagIndex(CThreadSafeMember.ChangeSourceEnum.NotSet) <= 0 Then
                myHeadStatusRequest.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Not_In_Controller, "The tag is in the PC database, but not in the controller. Wait for synchronisation to complete")
                bolAllowAccess = False
                Exit Function
            ElseIf objTag.TagReaderRecords(myHeadStatusRequest.HeadAddress) IsNot Nothing AndAlso objTag.TagReaderRecords(myHeadStatusRequest.HeadAddress).AllowAccess(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                'Correct reader isaccess allowed
                If objTag.AllowAccess(myHeadStatusRequest, Me.TimeBarringInfo) Then
                    bolAllowAccess = True
                    Dim objTagReader As CTagReaderRecord = objTag.TagReaderRecords(myHeadStatusRequest.HeadAddress)
                    ' The request's transaction time is stored on the reader record with source
                    ' Controller.
                    objTag.TagReaderRecords(myHeadStatusRequest.HeadAddress).LastSuccessfulTransactionTime(CThreadSafeMember.ChangeSourceEnum.Controller) = myHeadStatusRequest.TransactionTime
                    ' On an APB-enabled reader the tag's current APB level becomes the reader's
                    ' level and a set OneFreeAPBPass is cleared, both written with source Both.
                    If objTagReader.APBEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                        objTag.CurrentAPBLevel(CThreadSafeMember.ChangeSourceEnum.Both) = objTagReader.APBLevel(CThreadSafeMember.ChangeSourceEnum.NotSet)
                        If objTag.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.NotSet) Then objTag.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.Both) = False
                    End If
                    ' The reader names which of the four counters to spend. E.g. a counter at 3
                    ' drops to 2, its previous value is set to 2 as well, and the reason reads 2
                    ' uses remaining on the counter's name; a counter reaching 1 gets the singular
                    ' wording.
                    If objTagReader.LimitedUsesEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                        objTag.CounterCurrentValue(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.Both) -= 1
                        objTag.CounterPreviousValue(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.Both) = objTag.CounterCurrentValue(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.Both)
                        If objTag.CounterCurrentValue(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.NotSet) = 1 Then
                            myHeadStatusRequest.SetAccessAllowedReason(CComHeadStatusRequest.AccessAllowedInfoEnum.Limited_Uses_Enabled, "1 use remaining on """ & objTag.CounterName(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.NotSet) & """.")
                        Else
                            myHeadStatusRequest.SetAccessAllowedReason(CComHeadStatusRequest.AccessAllowedInfoEnum.Limited_Uses_Enabled, objTag.CounterCurrentValue(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.NotSet) & " uses remaining on """ & objTag.CounterName(objTagReader.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.NotSet), CThreadSafeMember.ChangeSourceEnum.NotSet) & """.")
                        End If
                    End If
                    ' A time lock adds an informational allowed reason with empty text.
                    If objTagReader.TimeLockEnabled(CThreadSafeMember.ChangeSourceEnum.NotSet) Then myHeadStatusRequest.SetAccessAllowedReason(CComHeadStatusRequest.AccessAllowedInfoEnum.Time_Lock_Enabled, "")
                End If
            Else
                ' Reached when the tag has no record for this head or its access flag is off; the
                ' return value of SetAccessDeniedReason becomes the result.
                bolAllowAccess = myHeadStatusRequest.SetAccessDeniedReason(CComHeadStatusRequest.AccessDeniedReasonEnum.Reader_Access_Disabled, "Tag " & objTag.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) & " does not have access to reader " & myHeadStatusRequest.HeadAddress)
            End If
            ' Only the two final branches reach this line and store the decision on the request.
            myHeadStatusRequest.AccessAllowed = bolAllowAccess
        Finally

        End Try
        Return bolAllowAccess
    End Function
    ''' <summary>
    ''' Direct indexer lookup without the Instantiated gate; the SortedList indexer throws
    ''' KeyNotFoundException for an unknown number, whereas GetTag returns Nothing.
    ''' </summary>
    Private Function TagObjects(ByVal TagNumber As Long) As CTagObject
        Try
            AcquireReaderLock("TagObjects " & TagNumber.ToString)
            TagObjects = CType(_slTagObjects(TagNumber), CTagObject)
        Finally
            ReleaseReaderLock("TagObjects " & TagNumber.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns the single shared instance, creating and loading it on first call. If the mutex is
    ''' not obtained within 200 ms, the timeout is logged and the function falls off its end,
    ''' returning Nothing, so callers must handle Nothing.
    ''' </summary>
    Public Shared Function GetInstance() As CTagObjects
        Dim MutexAcquired As Boolean = False
        Try
            MutexAcquired = _mu.WaitOne(Timeout, False)
            If MutexAcquired Then
                If _TagObjects Is Nothing Then
                    Dim objSettingsManager As CSettingsManager = CSettingsManager.GetInstance
                    ' The setting decides whether loading runs in the background. With synchronous
                    ' loading the whole database load runs while the mutex is held, so concurrent
                    ' callers can time out and get Nothing meanwhile.
                    _TagObjects = New CTagObjects(objSettingsManager.GetSetting(CSettingsManager.SettingTypes.StartTagObjectsInBackgroundThread, ""))
                End If
                Return _TagObjects
            Else
                CErrorManager.WriteToFile("CTagObjects.GetInstance _mu", "MutexTimeouts.txt")
            End If
        Finally
            ' Only the thread that acquired the mutex may release it.
            If MutexAcquired Then _mu.ReleaseMutex()
        End Try
    End Function
    ''' <summary>
    ''' Linear scan for the tag whose controller index equals TagIndex; ascending tag order means
    ''' the lowest tag number wins if indexes repeat. Returns Nothing when none matches or loading
    ''' is incomplete.
    ''' </summary>
    Public Function GetTagByIndex(ByVal TagIndex As Long) As CTagObject
        If Not Me.Instantiated Then Exit Function
        Try
            AcquireReaderLock("GetTagByIndex " & TagIndex.ToString)
            For Each TagObject In _slTagObjects.Values
                If TagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.NotSet) = TagIndex Then
                    GetTagByIndex = TagObject
                    Exit Function
                End If
            Next
        Finally
            ReleaseReaderLock("GetTagByIndex " & TagIndex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns the cached object reference, or Nothing when the number is unknown or loading is
    ''' incomplete; a lock timeout propagates as ApplicationException.
    ''' </summary>
    Public Function GetTag(ByVal TagNumber As Long) As CTagObject
        If Not Me.Instantiated Then Exit Function

        Try
            AcquireReaderLock("GetTag " & TagNumber.ToString)
            If _slTagObjects.ContainsKey(TagNumber) Then
                GetTag = CType(_slTagObjects(TagNumber), CTagObject)
            Else
                Return Nothing
            End If
        Finally
            ReleaseReaderLock("GetTag " & TagNumber.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Removes the tag from the cache only; nothing is written to the database here. Returns False
    ''' if the number is absent or loading is incomplete.
    ''' </summary>
    Public Function DeleteTag(ByVal TagNumber As Long) As Boolean
        If Not Me.Instantiated Then Exit Function
        Try
            AcquireWriterLock("DeleteTag")
            If _slTagObjects.ContainsKey(TagNumber) Then
                _slTagObjects.Remove(TagNumber)
                Return True
            Else
                Return False
            End If
        Finally
            ReleaseWriterLock("DeleteTag")
        End Try
    End Function
    ''' <summary>
    ''' Returns tags, deleted ones included, whose most recent transaction reader has a head number
    ''' in Readers. ArrayList.Contains compares with Equals, so the list must hold values of the
    ''' same type HeadNumber returns; a boxed Integer never equals a boxed Long.
    ''' </summary>
    Public Function GetLastTagsForReaders(ByVal Readers As ArrayList) As ArrayList
        Dim LastTags As New ArrayList

        ' Works on GetAllTags' snapshot, so no collection lock is held while each tag is examined.
        For Each TagObject As CTagObject In GetAllTags()
            Dim ReaderRecord As CTagReaderRecord = TagObject.GetLastTransactionReader
            If ReaderRecord IsNot Nothing AndAlso Readers.Contains(ReaderRecord.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then LastTags.Add(TagObject)
        Next

        Return LastTags
    End Function
    ''' <summary>
    ''' Numbers of tags flagged for a database write, in ascending order; empty before loading
    ''' completes. WriteInfoToDatabase looks each one up again afterwards.
    ''' </summary>
    Private Function GetChangedTagsWRTDB() As List(Of Long)
        Dim ChangedTags As New List(Of Long)

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetChangedTagsWRTDB")
                For Each objTagObject In _slTagObjects.Values
                    If objTagObject.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet) Then ChangedTags.Add(objTagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet))
                Next

                Return ChangedTags
            Finally
                ReleaseReaderLock("GetChangedTagsWRTDB")
            End Try
        Else
            Return New List(Of Long)
        End If
    End Function
    ''' <summary>
    ''' Tag objects, deleted ones included, flagged for the controller; the list holds the live
    ''' cached objects, so changing their flags changes the cache directly.
    ''' </summary>
    Public Function GetChangedTagsWRTController() As ArrayList
        Dim ChangedTags As New ArrayList

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetChangedTagsWRTController")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If objTagObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet) Then ChangedTags.Add(objTagObject)
                Next

                Return ChangedTags
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetChangedTagsWRTController")
            End Try
        Else
            Return ChangedTags
        End If
    End Function
    ''' <summary>
    ''' Non-deleted tags assigned to EmployeeID; empty if none match or loading is incomplete.
    ''' </summary>
    Public Function GetTagsForEmployee(ByVal EmployeeID As Integer) As ArrayList
        Dim EmployeeTags As New ArrayList

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetTagsForEmployee")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If objTagObject.EmployeeID(CThreadSafeMember.ChangeSourceEnum.NotSet) = EmployeeID And Not objTagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then EmployeeTags.Add(objTagObject)
                Next

                Return EmployeeTags
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetTagsForEmployee")
            End Try
        Else
            Return EmployeeTags
        End If
    End Function
    ''' <summary>
    ''' Largest IdentityNumber among all cached tags, deleted ones included; 0 when the cache is
    ''' empty, not yet loaded, or no value exceeds 0.
    ''' </summary>
    Public Function GetMaxIdentityNumber() As Integer
        Dim MaxIdentityNumber As Integer = 0

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetMaxGroupNumber")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If objTagObject.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) > MaxIdentityNumber Then MaxIdentityNumber = objTagObject.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
                Next

                Return MaxIdentityNumber
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetMaxGroupNumber")
            End Try
        Else
            Return MaxIdentityNumber
        End If
    End Function
    ''' <summary>
    ''' Numbers of non-deleted tags in ascending order.
    ''' </summary>
    Public Function GetAllTagNumbers() As ArrayList
        Dim allTags As New ArrayList

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetAllTagNumbers")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If Not objTagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then allTags.Add(objTagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet))
                Next

                Return allTags
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetAllTagNumbers")
            End Try
        Else
            Return allTags
        End If
    End Function
    ''' <summary>
    ''' Selects which reader flag GetTagsForAReader filters on: AllowAccess or OfflineAssociation.
    ''' </summary>
    Enum ListTypeEnum
        Access
        OfflineAssociations
    End Enum
    ''' <summary>
    ''' Builds the full list just to count it, so it costs the same scan as GetTagsForAReader.
    ''' </summary>
    Public Function GetTagsForAReaderCount(ByVal HeadNumber As Integer, ByVal ListType As ListTypeEnum) As Integer
        If Me.Instantiated Then
            Return GetTagsForAReader(HeadNumber, ListType).Count
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Numbers of non-deleted tags that have a reader record for HeadNumber with the chosen flag
    ''' set; tags without a record for that head are skipped.
    ''' </summary>
    Public Function GetTagsForAReader(ByVal HeadNumber As Integer, ByVal ListType As ListTypeEnum) As ArrayList
        Dim allTags As New ArrayList

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetAllTagNumbers")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If Not objTagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                        Dim ReaderSetting As CTagReaderRecord = objTagObject.TagReaderRecords(HeadNumber)
                        If ReaderSetting IsNot Nothing Then
                            Select Case ListType
                                Case ListTypeEnum.Access
                                    If ReaderSetting.AllowAccess(CThreadSafeMember.ChangeSourceEnum.NotSet) Then allTags.Add(objTagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet))
                                Case ListTypeEnum.OfflineAssociations
                                    If ReaderSetting.OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.NotSet) Then allTags.Add(objTagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet))
                            End Select
                        End If
                    End If
                Next

                Return allTags
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetAllTagNumbers")
            End Try
        Else
            Return allTags
        End If
    End Function
    ''' <summary>
    ''' Returns a new list of the cached objects; with IncludeDeletedTags False, tags flagged
    ''' Deleted are left out. The list is new but its elements are the live objects.
    ''' </summary>
    Public Function GetAllTags(Optional ByVal IncludeDeletedTags As Boolean = True) As ArrayList
        Dim AllTags As New ArrayList

        If Me.Instantiated Then
            Try
                AcquireReaderLock("GetAllTags")

                For Each objTagObject As CTagObject In _slTagObjects.Values
                    If IncludeDeletedTags Then
                        AllTags.Add(objTagObject)
                    ElseIf Not objTagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                        AllTags.Add(objTagObject)
                    End If
                Next

                Return AllTags
            Catch ex As Exception
                Throw ex
            Finally
                ReleaseReaderLock("GetAllTags")
            End Try
        Else
            Return AllTags
        End If
    End Function
    ''' <summary>
    ''' Sets the access or offline flag for each tag-and-head item. A missing reader record is
    ''' created and added before the flag is set, then the record is passed to AddReaderSetting
    ''' again with source Both. An unknown tag number makes GetTag return Nothing and the call
    ''' throw; the error is reported, the function returns False, and items already processed stay
    ''' applied.
    ''' </summary>
    Public Function BulkUpdateTagInformation(ByVal tagInfo As List(Of CUpdateTagAccessInfo)) As Boolean
        Try
            For Each info As CUpdateTagAccessInfo In tagInfo
                Dim tagReaderSetting As CTagReaderRecord = GetTag(info.TagNumber).TagReaderRecords(info.HeadNumber)
                If tagReaderSetting Is Nothing Then
                    tagReaderSetting = New CTagReaderRecord(info.TagNumber, info.HeadNumber, False)
                    GetTag(info.TagNumber).AddReaderSetting(tagReaderSetting, CThreadSafeMember.ChangeSourceEnum.Both)
                End If
                Select Case info.AccessType
                    Case CUpdateTagAccessInfo.AccessTypeEnum.Access
                        tagReaderSetting.AllowAccess(CThreadSafeMember.ChangeSourceEnum.NotSet) = info.AccessAllowed
                    Case CUpdateTagAccessInfo.AccessTypeEnum.Offline
                        tagReaderSetting.OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.NotSet) = info.AccessAllowed
                End Select
                GetTag(info.TagNumber).AddReaderSetting(tagReaderSetting, CThreadSafeMember.ChangeSourceEnum.Both)
            Next
            Return True
        Catch ex As System.Exception
            CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.NoInform)
        End Try
    End Function
    Public Const constMaxTagsInSystem As Integer = 1000
    Public Const constMaxTagsInOfflineSystem As Integer = 40
End Class
