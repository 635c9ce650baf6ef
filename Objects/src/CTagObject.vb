' Holds one tag's state and moves it between the database, binary serialization and a controller
' frame. That state covers owner and identity numbers, rights, APB level, suspension and expiry
' settings, four counters, and reader settings keyed by head number. Each scalar sits in a
' thread-safe wrapper. The sync events of the wrappers, counters and reader records all end in
' RecordChangedSyncToController or RecordChangedSyncToDB, which set the tag's own SyncToController
' and SyncToDatabase flags. WriteToDatabase either deletes the tag's rows or writes emptags,
' tagsreaders and tagscounters in that order. ToFrame packs the tag for a controller, and
' AllowAccess runs the per-head access checks against a head status request, which collects the
' reason for the outcome.
Imports Objects.CThreadSafeMember

<System.Serializable()> Public Class CTagObject
    Implements Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Reader settings keyed by head number. Because it is a SortedList, every enumeration of it
    ''' runs in ascending head order. That includes GetLastTransactionReader, the two association
    ''' bit vectors, GetAllReaderSettings and the merge target in AddReaderSetting.
    ''' </summary>
    Private _ReaderSettings As SortedList(Of Integer, CTagReaderRecord)

    ''' <summary>
    ''' These wrappers are declared WithEvents, so assigning a new instance to one of them, as the
    ''' deserialization constructor does, moves the Handles-clause handlers subSyncToController and
    ''' subSyncToDatabase onto the new instance automatically.
    ''' </summary>
    Private WithEvents _EmpID As New CThreadSafeInteger
    Private WithEvents _TagRights As New CThreadSafeInteger
    Private WithEvents _TagNo As New CThreadSafeLong
    Private WithEvents _IdentityNumber As New CThreadSafeInteger
    Private WithEvents _TagIndex As New CThreadSafeInteger
    Private WithEvents _Deleted As New CThreadSafeBoolean
    Private WithEvents _CurrentAPBLevel As New CThreadSafeInteger
    Private WithEvents _SyncToController As New CThreadSafeBoolean
    Private WithEvents _SyncToDatabase As New CThreadSafeBoolean
    Private WithEvents _ReadyToDeleteFromDatabase As New CThreadSafeBoolean
    Private WithEvents _Suspended As New CThreadSafeBoolean
    Private WithEvents _OneFreeAPBPass As New CThreadSafeBoolean
    Private WithEvents _TagExpiryEnabled As New CThreadSafeBoolean
    Private WithEvents _TagValidFrom As New CThreadSafeDate
    Private WithEvents _TagValidTo As New CThreadSafeDate
    Private WithEvents _TimeBarringEnabled As New CThreadSafeBoolean
    ''' <summary>
    ''' A plain Boolean, unlike the wrapped fields around it, and GetObjectData does not write it. A
    ''' deserialized tag therefore reads False until CheckExpiry runs again, either directly or
    ''' through the TagValidFrom and TagValidTo setters.
    ''' </summary>
    Private _Expired As Boolean
    ''' <summary>
    ''' Four counters at indices 0 to 3. The public counter members, the serialization keys Counter1
    ''' to Counter4 and the SQL aliases Counter1CurrentValue and onward all number them 1 to 4 and
    ''' subtract one to index this array.
    ''' </summary>
    Private _Counters(3) As CCounterObject

    Private ReaderSettingsReadWriteLock As System.Threading.ReaderWriterLock
    Private Enum LockType
        ReadLock = 0
        WriteLock = 1
    End Enum

    Public Enum TagRightsEnum
        Normal = 0
        Admin = 1
    End Enum
    ''' <summary>
    ''' Range enforced by the IdentityNumber setter, which clamps out-of-range values to the nearest
    ''' bound instead of rejecting them.
    ''' </summary>
    Public Const constIdentityNumber_Maximum As Integer = 999
    Public Const constIdentityNumber_Minimum As Integer = 0
    ''' <summary>
    ''' Range enforced by the CurrentAPBLevel setter. It also keeps the APB byte in ToFrame within
    ''' bounds: level 7 gives 2^7 - 1 = 127, which stays below the &amp;H80 flag that
    ''' APBEnabledOnAnyHead adds.
    ''' </summary>
    Public Const constAPBLevel_Maximum As Integer = 7
    Public Const constAPBLevel_Minimum As Integer = 0
    Public Enum TagNodes
        Tag_Rights = 0
        Identity_Number = 1
        Current_APB_Level = 2
        Suspended = 3
        One_Free_APB_Go = 4
        Reader_Settings = 5
        Counters = 6
        Tag_Expiry_Enabled = 7
        Tag_Valid_From = 8
        Tag_Valid_To = 9
        Tag_Expired = 10
        Time_Barring_Enabled = 11
    End Enum

    ''' <summary>
    ''' Shared setup that every public constructor chains to through Me.New(). It creates the empty
    ''' reader list and the four counters, and wires each counter's sync events to this tag's flag
    ''' setters.
    ''' </summary>
    Private Sub New()
        Dim intCount As Integer

        _ReaderSettings = New SortedList(Of Integer, CTagReaderRecord)
        For intCount = 0 To 3
            ' The default names are zero-based with a space, "Counter 0" to "Counter 3", unlike
            ' the 1-based numbering used elsewhere. The loading constructors overwrite them from
            ' the CounterName columns.
            _Counters(intCount) = New CCounterObject("Counter " & intCount)
            AddHandler _Counters(intCount).RecordChangedSyncToController, AddressOf RecordChangedSyncToController
            AddHandler _Counters(intCount).RecordChangedSyncToDatabase, AddressOf RecordChangedSyncToDB
        Next intCount

        ReaderSettingsReadWriteLock = New System.Threading.ReaderWriterLock
    End Sub
    ''' <summary>
    ''' Rebuilds a tag from the keys written by GetObjectData, so each key name and type here must
    ''' stay paired with the matching AddValue call. It does not chain to Me.New(), and it takes the
    ''' counters and the reader list as whole stored objects.
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

        Dim intCount As Integer

        _EmpID = New CThreadSafeInteger(info.GetValue("EmpID", GetType(Integer)))
        _TagRights = New CThreadSafeInteger(info.GetValue("TagRights", GetType(Integer)))
        _TagNo = New CThreadSafeLong(info.GetValue("TagNo", GetType(Long)))
        _IdentityNumber = New CThreadSafeInteger(info.GetValue("IdentityNumber", GetType(Integer)))
        _TagIndex = New CThreadSafeInteger(info.GetValue("TagIndex", GetType(Integer)))
        _Deleted = New CThreadSafeBoolean(info.GetValue("Deleted", GetType(Boolean)))
        _CurrentAPBLevel = New CThreadSafeInteger(info.GetValue("CurrentAPBLevel", GetType(Integer)))
        _SyncToController = New CThreadSafeBoolean(info.GetValue("SyncToController", GetType(Boolean)))
        _SyncToDatabase = New CThreadSafeBoolean(info.GetValue("SyncToDatabase", GetType(Boolean)))
        _ReadyToDeleteFromDatabase = New CThreadSafeBoolean(info.GetValue("ReadyToDeleteFromDatabase", GetType(Boolean)))
        _Suspended = New CThreadSafeBoolean(info.GetValue("Suspended", GetType(Boolean)))
        _OneFreeAPBPass = New CThreadSafeBoolean(info.GetValue("OneFreeAPBPass", GetType(Boolean)))
        _TagExpiryEnabled = New CThreadSafeBoolean(info.GetValue("TagExpiryEnabled", GetType(Boolean)))
        _TagValidFrom = New CThreadSafeDate(info.GetValue("TagValidFrom", GetType(DateTime)))
        _TagValidTo = New CThreadSafeDate(info.GetValue("TagValidTo", GetType(DateTime)))
        _TimeBarringEnabled = New CThreadSafeBoolean(info.GetValue("TimeBarringEnabled", GetType(Boolean)))
        ' Maps the stored keys onto array slots: on the first pass, intCount = 1 reads key
        ' "Counter1" into _Counters(0).
        For intCount = 1 To 4
            _Counters(intCount - 1) = info.GetValue("Counter" & intCount, GetType(CCounterObject))
        Next intCount
        _ReaderSettings = info.GetValue("ReaderSettings", GetType(SortedList(Of Integer, CTagReaderRecord)))

    End Sub
    ''' <summary>
    ''' Writes each wrapper's plain value, not the wrapper itself, so the stream holds primitives
    ''' that the deserialization constructor wraps again. The counters and the reader list are added
    ''' as objects, so their types must be serializable for the whole tag to serialize.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Add fields to info using AddValue method. 
        Dim intCount As Integer

        info.AddValue("EmpID", _EmpID.GetValue)
        info.AddValue("TagRights", _TagRights.GetValue)
        info.AddValue("TagNo", _TagNo.GetValue)
        info.AddValue("IdentityNumber", _IdentityNumber.GetValue)
        info.AddValue("TagIndex", _TagIndex.GetValue)
        info.AddValue("Deleted", _Deleted.GetValue)
        info.AddValue("CurrentAPBLevel", _CurrentAPBLevel.GetValue)
        info.AddValue("SyncToController", _SyncToController.GetValue)
        info.AddValue("SyncToDatabase", _SyncToDatabase.GetValue)
        info.AddValue("ReadyToDeleteFromDatabase", _ReadyToDeleteFromDatabase.GetValue)
        info.AddValue("Suspended", _Suspended.GetValue)
        info.AddValue("OneFreeAPBPass", _OneFreeAPBPass.GetValue)
        info.AddValue("TagExpiryEnabled", _TagExpiryEnabled.GetValue)
        info.AddValue("TagValidFrom", _TagValidFrom.GetValue)
        info.AddValue("TagValidTo", _TagValidTo.GetValue)
        info.AddValue("TimeBarringEnabled", _TimeBarringEnabled.GetValue)
        For intCount = 1 To 4
            info.AddValue("Counter" & intCount, _Counters(intCount - 1))
        Next intCount
        info.AddValue("ReaderSettings", _ReaderSettings)
    End Sub

    ''' <summary>
    ''' Creates a fresh tag with only its number set. The caller's change source is passed to the
    ''' TagNumber setter, so the caller decides which side any change event reports.
    ''' </summary>
    Public Sub New(ByVal lngTagNumber As Long, ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        Me.New()

        Me.TagNumber(ChangeSource) = (lngTagNumber)
    End Sub

    ''' <summary>
    ''' Loads a tag and all its reader rows with a single query. The join yields one row per
    ''' tagsreaders row, ordered by readerid. Each row repeats the emptags columns and the four
    ''' counters, which are aliased by counter number.
    ''' </summary>
    Public Sub New(ByVal lngTagNumber As Long, ByVal FromDatabase As Boolean)
        Me.New()
        Dim rsRecordset As DatabaseManager.CRecordSet = DatabaseManager.CDatabaseManager.GetInstance.GetRecordSet
        Dim strSQLStr As String

        strSQLStr = "Select e7.*, t3.*, " & _
        "t21.COUNTERCURRENTVALUE as Counter1CurrentValue, t21.COUNTERPREVIOUSVALUE as Counter1PreviousValue, t21.COUNTERNAME as Counter1Name, " & _
        "t22.COUNTERCURRENTVALUE as Counter2CurrentValue, t22.COUNTERPREVIOUSVALUE as Counter2PreviousValue, t22.COUNTERNAME as Counter2Name, " & _
        "t23.COUNTERCURRENTVALUE as Counter3CurrentValue, t23.COUNTERPREVIOUSVALUE as Counter3PreviousValue, t23.COUNTERNAME as Counter3Name, " & _
        "t24.COUNTERCURRENTVALUE as Counter4CurrentValue, t24.COUNTERPREVIOUSVALUE as Counter4PreviousValue, t24.COUNTERNAME as Counter4Name " & _
        "from emptags e7 left join tagsreaders t3 on e7.tagno = t3.tagno " & _
        "left join tagscounters t21 on t3.tagno = t21.tagno and t21.counternumber=1 " & _
        "left join tagscounters t22 on t3.tagno = t22.tagno and t22.counternumber=2 " & _
        "left join tagscounters t23 on t3.tagno = t23.tagno and t23.counternumber=3 " & _
        "left join tagscounters t24 on t3.tagno = t24.tagno and t24.counternumber=4 " & _
        "where e7.tagno=" & lngTagNumber & " order by e7.tagno, readerid"

        ' A static read-only cursor is used because only reading is needed and the next step
        ' relies on RecordCount.
        rsRecordset.Open(strSQLStr, DatabaseManager.CDatabaseManager.GetInstance.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)

        With rsRecordset
            ' With no matching emptags row nothing is loaded, not even the tag number from the
            ' argument, so the object keeps the defaults set up by Me.New().
            If .RecordCount > 0 Then
                ' Tag-level fields are taken from the first row only, since the join repeats them
                ' on every row. Each is assigned with Database as the change source.
                Me.EmployeeID(ChangeSourceEnum.Database) = .FieldValue("EmpID")
                Me.TagRights(ChangeSourceEnum.Database) = .FieldValue("TagRights")
                Me.TagNumber(ChangeSourceEnum.Database) = .FieldValue("TagNo")
                Me.IdentityNumber(ChangeSourceEnum.Database) = .FieldValue("IdentityNumber")
                Me.TagIndex(ChangeSourceEnum.Database) = .FieldValue("TagIndex")
                Me.Deleted(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("Deleted"))
                Me.CurrentAPBLevel(ChangeSourceEnum.Database) = .FieldValue("CurrentAPBLevel")
                Me.SyncToController(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("Changed"))
                Me.Suspended(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("Suspended"))
                Me.OneFreeAPBPass(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("OneFreeAPBGo"))
                ' TagExpiryEnabled is set before the two dates. The CheckExpiry call in each date
                ' setter therefore sees the loaded flag, and Expired matches this row once
                ' TagValidTo has been assigned.
                Me.TagExpiryEnabled(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("TagExpiryEnabled"))
                Me.TagValidFrom(ChangeSourceEnum.Database) = .FieldValue("TagValidFrom")
                Me.TagValidTo(ChangeSourceEnum.Database) = .FieldValue("TagValidTo")
                ' The tag-level flag is TimeBarringEnabledForTag; TimeBarringEnabled is the reader row's.
                Me.TimeBarringEnabled(ChangeSourceEnum.Database) = CObject.BoolCharConversion(.FieldValue("TimeBarringEnabledForTag"))
                Dim intCount As Integer

                ' Counter slot intCount reads the columns aliased with intCount + 1. For example,
                ' slot 0 reads Counter1CurrentValue, Counter1PreviousValue and Counter1Name.
                For intCount = 0 To 3
                    _Counters(intCount).CurrentValue(ChangeSourceEnum.Database) = .FieldValue("Counter" & (intCount + 1) & "CurrentValue")
                    ' This is the counter's previous value, the same one
                    ' CounterPreviousValue reads and writes.
                    _Counters(intCount).PreviousValue(ChangeSourceEnum.Database) = .FieldValue("Counter" & (intCount + 1) & "PreviousValue")
                    _Counters(intCount).CounterName(ChangeSourceEnum.Database) = .FieldValue("Counter" & (intCount + 1) & "Name")
                Next intCount

                ' The loop starts on the same first row that supplied the tag fields, so that row
                ' also yields the first reader record. Each later row adds one more, and a head
                ' number seen twice is merged by AddReaderSetting instead of duplicated.
                Do While Not (.EOF)
                    Dim objReaderRecord As New CTagReaderRecord(rsRecordset, ChangeSourceEnum.Database)
                    Me.AddReaderSetting(objReaderRecord, ChangeSourceEnum.Database)
                    rsRecordset.MoveNext()
                Loop
            End If
        End With
        rsRecordset.Close()
        rsRecordset = Nothing
    End Sub
    Private Function AcquireLock(ByVal _LockType As LockType, Optional ByVal TimeOut As Integer = -1)
        Return Nothing
    End Function
    Private Function ReleaseLock(ByVal _LockType As LockType)
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a tag from the current row of a recordset that the caller opened. The row is not
    ''' moved, so the caller drives iteration over rows. Every field is assigned with NotSet as its
    ''' source; the setters called without an argument default to NotSet too.
    ''' </summary>
    Public Sub New(ByVal rsRecordset As DatabaseManager.CRecordSet)
        Me.New()

        Try
            Me.EmployeeID(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("EmpID")
            Me.TagRights(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("TagRights")
            Me.TagNumber(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("TagNo")
            Me.IdentityNumber(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("IdentityNumber")
            Me.TagIndex(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("TagIndex")
            Me.Deleted = CObject.BoolCharConversion(rsRecordset.FieldValue("Deleted"))
            Me.CurrentAPBLevel(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("CurrentAPBLevel")
            Me.Suspended = CObject.BoolCharConversion(rsRecordset.FieldValue("Suspended"))
            Me.OneFreeAPBPass = CObject.BoolCharConversion(rsRecordset.FieldValue("OneFreeAPBGo"))
            Me.TagExpiryEnabled = CObject.BoolCharConversion(rsRecordset.FieldValue("TagExpiryEnabled"))
            Me.TagValidFrom(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("TagValidFrom")
            Me.TagValidTo(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("TagValidTo")
            Me.TimeBarringEnabled = CObject.BoolCharConversion(rsRecordset.FieldValue("TimeBarringEnabledForTag"))
            Me.SyncToController = CObject.BoolCharConversion(rsRecordset.FieldValue("Changed"))
            Dim intCount As Integer

            ' Same column aliases as the database constructor: slot intCount reads the
            ' Counter(intCount + 1) columns.
            For intCount = 0 To 3
                _Counters(intCount).CurrentValue(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("Counter" & (intCount + 1) & "CurrentValue")
                _Counters(intCount).PreviousValue(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("Counter" & (intCount + 1) & "PreviousValue")
                _Counters(intCount).CounterName(ChangeSourceEnum.NotSet) = rsRecordset.FieldValue("Counter" & (intCount + 1) & "Name")
            Next intCount
            ' The reader record for this row. Me.New() has just created an empty list, so
            ' ContainsKey is False here and the add branch, which also wires the record's events,
            ' is the one taken.
            Dim objReaderRecord As New CTagReaderRecord(rsRecordset, ChangeSourceEnum.Database)
            Try
                'If _ReaderSettings contains our reader update it, if it doesn't add it

                If _ReaderSettings.ContainsKey(objReaderRecord.HeadNumber(ChangeSourceEnum.NotSet)) Then
                    _ReaderSettings(objReaderRecord.HeadNumber(ChangeSourceEnum.NotSet)) = objReaderRecord
                Else
                    AcquireLock(LockType.WriteLock)
                    _ReaderSettings.Add(objReaderRecord.HeadNumber(ChangeSourceEnum.NotSet), objReaderRecord)
                    AddHandler objReaderRecord.RecordChangedSyncToController, AddressOf RecordChangedSyncToController
                    AddHandler objReaderRecord.RecordChangedSyncToDB, AddressOf RecordChangedSyncToDB
                End If

            Finally
                ReleaseLock(LockType.WriteLock)
            End Try
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the tag's rows from four tables in a fixed order. Any exception stops the sequence
    ''' and returns False. No transaction is opened here, so deletes that succeeded before the
    ''' failure stay in effect as far as this method is concerned.
    ''' </summary>
    Private Function DeleteFromDatabase() As Boolean
        Try
            Dim DB As DatabaseManager.CDatabaseManager = DatabaseManager.CDatabaseManager.GetInstance
            DB.Execute("Delete from emptags where tagno=" & TagNumber())
            DB.Execute("Delete from tagscounters where tagno=" & TagNumber())
            DB.Execute("Delete from tagsreaders where tagno=" & TagNumber())
            DB.Execute("Delete from tagsreaderstimeperiods where tagno=" & TagNumber())
            DeleteFromDatabase = True
        Catch
            DeleteFromDatabase = False
        End Try
    End Function
    ''' <summary>
    ''' Brings the emptags row in line with the in-memory tag. It inserts the row if it is missing,
    ''' copies only fields that differ, always writes Changed as false, and calls Update only if
    ''' something changed. SyncToDatabase is cleared with source Neither at the end. An exception is
    ''' logged and skips that clear.
    ''' </summary>
    Private Sub WriteInfoToEmpTags()
        Try
            Dim DB As DatabaseManager.CDatabaseManager
            Dim RS As DatabaseManager.CRecordSet
            Dim strSql As String
            Dim blnDoUpdate As Boolean = False

            DB = DatabaseManager.CDatabaseManager.GetInstance
            RS = DB.GetRecordSet()

            strSql = "Select * from emptags where tagno=" & TagNumber()
            ' An optimistic-lock static cursor lets the row be edited here and still exposes
            ' RecordCount for the existence check.
            RS.Open(strSql, DB.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic, -1)

            ' For a missing row, blnDoUpdate is forced True, so the new row is saved even if every
            ' later comparison finds equal values.
            If RS.RecordCount = 0 Then
                RS.AddNew()
                RS.FieldValue("TagNo") = TagNumber()
                blnDoUpdate = True
            End If

            ' Each column follows the same pattern: compare, and assign only on difference. A tag
            ' with nothing changed therefore causes no Update call.
            If RS.FieldValue("TagRights") <> TagRights() Then
                RS.FieldValue("TagRights") = TagRights()
                blnDoUpdate = True
            End If
            If RS.FieldValue("IdentityNumber") <> IdentityNumber() Then
                RS.FieldValue("IdentityNumber") = IdentityNumber()
                blnDoUpdate = True
            End If
            If RS.FieldValue("TagIndex") <> TagIndex() Then
                RS.FieldValue("TagIndex") = TagIndex()
                blnDoUpdate = True
            End If

            If RS.FieldValue("CurrentAPBLevel") <> CurrentAPBLevel() Then
                RS.FieldValue("CurrentAPBLevel") = CurrentAPBLevel()
                blnDoUpdate = True
            End If

            If RS.FieldValue("EmpID") <> EmployeeID() Then
                RS.FieldValue("EmpID") = EmployeeID()
                blnDoUpdate = True
            End If

            ' Boolean properties are stored through BoolCharConversion both when read in the
            ' constructors and when compared and written here, so a column's stored form and the
            ' in-memory Boolean are always compared after conversion.
            If RS.FieldValue("Deleted") <> CObject.BoolCharConversion(Deleted()) Then
                RS.FieldValue("Deleted") = CObject.BoolCharConversion(Deleted())
                blnDoUpdate = True
            End If

            If RS.FieldValue("Suspended") <> CObject.BoolCharConversion(Suspended()) Then
                RS.FieldValue("Suspended") = CObject.BoolCharConversion(Suspended())
                blnDoUpdate = True
            End If

            If RS.FieldValue("OneFreeAPBGo") <> CObject.BoolCharConversion(OneFreeAPBPass()) Then
                RS.FieldValue("OneFreeAPBGo") = CObject.BoolCharConversion(OneFreeAPBPass())
                blnDoUpdate = True
            End If

            If RS.FieldValue("TagExpiryEnabled") <> CObject.BoolCharConversion(TagExpiryEnabled()) Then
                RS.FieldValue("TagExpiryEnabled") = CObject.BoolCharConversion(TagExpiryEnabled())
                blnDoUpdate = True
            End If

            If RS.FieldValue("TimeBarringEnabledForTag") <> CObject.BoolCharConversion(TimeBarringEnabled()) Then
                RS.FieldValue("TimeBarringEnabledForTag") = CObject.BoolCharConversion(TimeBarringEnabled())
                blnDoUpdate = True
            End If

            If RS.FieldValue("TagValidFrom") <> TagValidFrom() Then
                RS.FieldValue("TagValidFrom") = TagValidFrom()
                blnDoUpdate = True
            End If
            If RS.FieldValue("TagValidTo") <> TagValidTo() Then
                RS.FieldValue("TagValidTo") = TagValidTo()
                blnDoUpdate = True
            End If

            ' Changed is the column the constructors load into SyncToController. Writing it false
            ' here clears the stored flag, but the in-memory SyncToController is left as it is.
            If RS.FieldValue("Changed") <> CObject.BoolCharConversion(False) Then
                RS.FieldValue("Changed") = CObject.BoolCharConversion(False)
                blnDoUpdate = True
            End If
            If blnDoUpdate Then
                RS.Update()
            End If
            RS.Close()
            RS = Nothing
            ' Reached only when every step above succeeded. After any exception the catch block
            ' runs instead and SyncToDatabase keeps its value.
            SyncToDatabase(ChangeSourceEnum.Neither) = False
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\WriteInfoToEmpTags.txt")
        End Try
    End Sub

    ''' <summary>
    ''' Reconciles tagsreaders rows for this tag with the reader records. First it updates each
    ''' existing row. Then it adds a row for each head in the online-and-database reader list that
    ''' had no row. Time periods are written per head through WriteInfoToTagsReadersTimePeriods
    ''' along the way.
    ''' </summary>
    Private Sub WriteInfoToTagsReaders()
        Dim DB As DatabaseManager.CDatabaseManager = DatabaseManager.CDatabaseManager.GetInstance
        Dim RS As DatabaseManager.CRecordSet = DB.GetRecordSet
        Dim blnDoUpdate As Boolean = False
        Dim listOnlineHeads As ArrayList = CReadersSingleton.GetInstance.getOnlineAndDatabaseReaders

        ' listCopy holds head numbers as Integer, so the Remove calls below match on head number
        ' and not on reader object.
        Dim listCopy As ArrayList = New ArrayList
        'Make a copy of the current heads list
        'This is so we can remove from this list as we update heads info
        'then when we've finished, those on the list are ones we need to create new records for
        For Each objReader As Objects.CReader In listOnlineHeads
            listCopy.Add(CInt(objReader.HeadNumber))
        Next

        Try
            'Update the existing records with the heads info
            RS.Open("Select * from tagsreaders where tagno=" & TagNumber(), DB.getConnection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, -1)

            ' GetReaderSettings creates and registers a record for any ReaderID it does not hold,
            ' so reader is never Nothing here and every row goes through the update branch.
            Do While Not (RS.EOF)
                Dim reader As CTagReaderRecord = Me.GetReaderSettings(RS.FieldValue("ReaderID"))
                ' Removing the head marks it as already having a row, so the add phase below will
                ' not insert a second row for it.
                listCopy.Remove(RS.FieldValue("ReaderID"))
                If reader IsNot Nothing Then
                    'Update information for this reader
                    If RS.FieldValue("Access") <> CObject.BoolCharConversion(reader.AllowAccess()) Then
                        RS.FieldValue("Access") = CObject.BoolCharConversion(reader.AllowAccess())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("LimitedUsesCounter") <> reader.LimitedUsesCounter() Then
                        RS.FieldValue("LimitedUsesCounter") = reader.LimitedUsesCounter()
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("APBLevel") <> reader.APBLevel() Then
                        RS.FieldValue("APBLevel") = reader.APBLevel()
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("APBEnabled") <> CObject.BoolCharConversion(reader.APBEnabled()) Then
                        RS.FieldValue("APBEnabled") = CObject.BoolCharConversion(reader.APBEnabled())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("LimitedUsesEnabled") <> CObject.BoolCharConversion(reader.LimitedUsesEnabled()) Then
                        RS.FieldValue("LimitedUsesEnabled") = CObject.BoolCharConversion(reader.LimitedUsesEnabled())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("APBInOut") <> reader.GetAPBUpDownString Then
                        RS.FieldValue("APBInOut") = reader.GetAPBUpDownString
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("APBStructuredFreeFall") <> reader.GetAPBStructuredFreefallString Then
                        RS.FieldValue("APBStructuredFreeFall") = reader.GetAPBStructuredFreefallString
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("ControllerRelay") <> reader.Relay() Then
                        RS.FieldValue("ControllerRelay") = reader.Relay()
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("OfflineAssociation") <> CObject.BoolCharConversion(reader.OfflineAssociation()) Then
                        RS.FieldValue("OfflineAssociation") = CObject.BoolCharConversion(reader.OfflineAssociation())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("TimedAPBEnabled") <> CObject.BoolCharConversion(reader.TimedAPBEnabled()) Then
                        RS.FieldValue("TimedAPBEnabled") = CObject.BoolCharConversion(reader.TimedAPBEnabled())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("TimedAPBTime") <> reader.TimedAPBTime() Then
                        RS.FieldValue("TimedAPBTime") = reader.TimedAPBTime()
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("TimeLockEnabled") <> CObject.BoolCharConversion(reader.TimeLockEnabled()) Then
                        RS.FieldValue("TimeLockEnabled") = CObject.BoolCharConversion(reader.TimeLockEnabled())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("TimeLockTime") <> reader.TimeLockTime() Then
                        RS.FieldValue("TimeLockTime") = reader.TimeLockTime()
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("TimeBarringEnabled") <> CObject.BoolCharConversion(reader.TimeBarringEnabled()) Then
                        RS.FieldValue("TimeBarringEnabled") = CObject.BoolCharConversion(reader.TimeBarringEnabled())
                        blnDoUpdate = True
                    End If
                    If RS.FieldValue("LastTransactionTime") <> reader.LastSuccessfulTransactionTime() Then
                        RS.FieldValue("LastTransactionTime") = reader.LastSuccessfulTransactionTime()
                        blnDoUpdate = True
                    End If
                    ' The head's time periods are written before this row's Update call, through
                    ' the reader record's own UpdateDatabase.
                    WriteInfoToTagsReadersTimePeriods(Me, RS.FieldValue("ReaderID"))
                    If blnDoUpdate Then
                        RS.Update()
                    End If
                End If

                RS.MoveNext()
            Loop
            ' Reset so that the single Update after the add phase runs only if at least one new
            ' row was started.
            blnDoUpdate = False
            'Now add any new readers that the user wanted
            For Each intHeadNumber As Integer In listCopy
                Try
                    Dim objReader As CTagReaderRecord = Me.GetReaderSettings(intHeadNumber)
                    If objReader IsNot Nothing Then
                        blnDoUpdate = True
                        ' Each head starts its own new row here. Update is issued once, after the
                        ' loop.
                        RS.AddNew()
                        RS.FieldValue("TagNo") = TagNumber()
                        RS.FieldValue("ReaderID") = objReader.HeadNumber()
                        RS.FieldValue("Access") = CObject.BoolCharConversion(objReader.AllowAccess())
                        RS.FieldValue("LimitedUsesCounter") = objReader.LimitedUsesCounter()
                        RS.FieldValue("APBLevel") = objReader.APBLevel()
                        RS.FieldValue("APBEnabled") = CObject.BoolCharConversion(objReader.APBEnabled())
                        RS.FieldValue("LimitedUsesEnabled") = CObject.BoolCharConversion(objReader.LimitedUsesEnabled())
                        RS.FieldValue("APBInOut") = objReader.GetAPBUpDownString
                        RS.FieldValue("APBStructuredFreeFall") = objReader.GetAPBStructuredFreefallString

                        RS.FieldValue("ControllerRelay") = objReader.Relay()
                        RS.FieldValue("OfflineAssociation") = CObject.BoolCharConversion(objReader.OfflineAssociation())
                        RS.FieldValue("TimedAPBEnabled") = CObject.BoolCharConversion(objReader.TimedAPBEnabled())
                        RS.FieldValue("TimedAPBTime") = objReader.TimedAPBTime()
                        RS.FieldValue("TimeLockEnabled") = CObject.BoolCharConversion(objReader.TimeLockEnabled())
                        RS.FieldValue("TimeLockTime") = objReader.TimeLockTime()
                        RS.FieldValue("TimeBarringEnabled") = CObject.BoolCharConversion(objReader.TimeBarringEnabled())
                        RS.FieldValue("LastTransactionTime") = objReader.LastSuccessfulTransactionTime()
                        WriteInfoToTagsReadersTimePeriods(Me, RS.FieldValue("ReaderID"))

                    End If
                Catch ex As Exception
                    ' A failure for one head is logged and leaves the tag to be written again, and
                    ' the remaining heads are still processed.
                    Singletons.CErrorManager.WriteToFile("TagNo:" & TagNumber() & " ReaderID=" & intHeadNumber & " " & ex.Message & vbNewLine & ex.StackTrace, "c:\WriteInfoToTagsReaders2.txt")
                    ' A failure for one head does not stop the loop, and setting the flag means
                    ' the next WriteToDatabase pass writes this tag again.
                    SyncToDatabase(ChangeSourceEnum.Neither) = True
                End Try
            Next
            If blnDoUpdate Then
                RS.Update()
            End If
            RS.Close()
            RS = Nothing
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\WriteInfoToTagsReaders2.txt")
            ' Any failure outside the per-head block, including opening the recordset, is logged
            ' to the same file, and SyncToDatabase is raised so the tag is written again.
            SyncToDatabase(ChangeSourceEnum.Neither) = True
        End Try
    End Sub

    ''' <summary>
    ''' Writes the four counters to tagscounters, one row per counter number. The same recordset
    ''' object is reused and closed after each counter. A missing row is inserted with its key
    ''' columns, and Update runs only when a value differs.
    ''' </summary>
    Private Sub WriteInfoToTagsCounters()
        Try
            Dim DB As DatabaseManager.CDatabaseManager
            Dim RS As DatabaseManager.CRecordSet
            Dim strSQL As String
            Dim blnDoUpdate As Boolean
            Dim intCount As Integer

            DB = DatabaseManager.CDatabaseManager.GetInstance
            RS = DB.GetRecordSet()

            For intCount = 1 To 4
                blnDoUpdate = False

                strSQL = "Select * from tagscounters where tagno=" & TagNumber() & " and counternumber=" & intCount
                RS.Open(strSQL, DB.getConnection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, -1)
                If RS.RecordCount = 0 Then
                    RS.AddNew()
                    RS.FieldValue("TagNo") = TagNumber()
                    RS.FieldValue("CounterNumber") = intCount
                    blnDoUpdate = True
                End If
                ' The getters ignore the change source, so NotSet here only fills the optional
                ' argument.
                If RS.FieldValue("CounterCurrentValue") <> CounterCurrentValue(intCount, ChangeSourceEnum.NotSet) Then
                    RS.FieldValue("CounterCurrentValue") = CounterCurrentValue(intCount, ChangeSourceEnum.NotSet)
                    blnDoUpdate = True
                End If
                If RS.FieldValue("CounterPreviousValue") <> CounterPreviousValue(intCount, ChangeSourceEnum.NotSet) Then
                    RS.FieldValue("CounterPreviousValue") = CounterPreviousValue(intCount, ChangeSourceEnum.NotSet)
                    blnDoUpdate = True
                End If
                If RS.FieldValue("CounterName") <> CounterName(intCount, ChangeSourceEnum.NotSet) Then
                    RS.FieldValue("CounterName") = CounterName(intCount, ChangeSourceEnum.NotSet)
                    blnDoUpdate = True
                End If
                If blnDoUpdate Then
                    RS.Update()
                End If
                RS.Close()
            Next intCount
            RS = Nothing
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\WriteInfoToTagsCounters.txt")
            SyncToDatabase(ChangeSourceEnum.Neither) = True
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the head's record through GetReaderSettings, which creates one if this tag held
    ''' none, and has that record write its own time periods.
    ''' </summary>
    Private Sub WriteInfoToTagsReadersTimePeriods(ByVal Tag As CTagObject, ByVal HeadNumber As Integer)
        Tag.GetReaderSettings(HeadNumber)(ChangeSourceEnum.NotSet).UpdateDatabase()
    End Sub

    Friend Enum WriteToDatabaseResultEnum
        None
        SyncToDatabaseIsFalse
        SyncToDatabaseIsTrue
        DeleteTag
    End Enum

    ''' <summary>
    ''' The rows are removed only when Deleted and ReadyToDeleteFromDatabase are both set. A
    ''' successful delete returns DeleteTag without looking at SyncToDatabase. A failed delete
    ''' writes nothing and falls through to report the flag. Otherwise the three tables are written
    ''' in order. The emptags step clears SyncToDatabase, but a reader record created by
    ''' GetReaderSettings in the tagsreaders step sets it again, as does a failed tagsreaders or
    ''' tagscounters write. So SyncToDatabaseIsTrue reflects changes made after the emptags write
    ''' and rows still to be written.
    ''' </summary>
    Friend Function WriteToDatabase() As WriteToDatabaseResultEnum
        ' Deletion needs both flags. A tag that is only Deleted takes the Else branch and has its
        ' rows written like any other tag.
        If Me.Deleted() AndAlso Me.ReadyToDeleteFromDatabase Then
            If DeleteFromDatabase() Then
                Return WriteToDatabaseResultEnum.DeleteTag

            End If
        Else
            WriteInfoToEmpTags()
            WriteInfoToTagsReaders()
            WriteInfoToTagsCounters()
        End If

        ' SyncToDatabase is read after the writes, so the result reflects whether anything raised
        ' the flag again during or after them.
        Select Case SyncToDatabase()
            Case False
                Return WriteToDatabaseResultEnum.SyncToDatabaseIsFalse
            Case True
                Return WriteToDatabaseResultEnum.SyncToDatabaseIsTrue
        End Select
    End Function

    ''' <summary>
    ''' Returns the reader with the latest LastSuccessfulTransactionTime. The comparison starts from
    ''' the default DateTime and uses a strict greater-than, so an empty list, or a list where no
    ''' time is later than that default, gives Nothing. On a tie the lower head number wins.
    ''' </summary>
    Public Function GetLastTransactionReader() As CTagReaderRecord
        Try
            AcquireLock(LockType.ReadLock)
            Dim LastTransactionReader As CTagReaderRecord = Nothing
            Dim LastTransactionTime As DateTime

            For Each ReaderObj As CTagReaderRecord In _ReaderSettings.Values
                If ReaderObj.LastSuccessfulTransactionTime > LastTransactionTime Then
                    LastTransactionReader = ReaderObj
                    LastTransactionTime = LastTransactionReader.LastSuccessfulTransactionTime
                End If
            Next
            Return LastTransactionReader
        Finally
            ReleaseLock(LockType.ReadLock)
        End Try
    End Function

    ''' <summary>
    ''' SortedList.Remove on a head that is absent does nothing. Removal raises no sync flag and
    ''' does not detach the record's event handlers from this tag.
    ''' </summary>
    Public Sub DeleteReaderSetting(ByVal HeadNumber As Integer)
        Try
            AcquireLock(LockType.WriteLock)
            _ReaderSettings.Remove(HeadNumber)
        Finally
            ReleaseLock(LockType.WriteLock)
        End Try
    End Sub
    ''' <summary>
    ''' Default property, so a caller can write tag(head). A head with no record gets a new one,
    ''' built from this tag's number, and registered. A read can therefore change the tag: asking
    ''' for head 5 on a tag holding heads 0 and 1 adds head 5 and sets both sync flags.
    ''' </summary>
    Default Public ReadOnly Property GetReaderSettings(ByVal HeadNumber As Integer) As CTagReaderRecord
        Get
            Try
                AcquireLock(LockType.ReadLock)
                If _ReaderSettings.ContainsKey(HeadNumber) Then
                    Return _ReaderSettings(HeadNumber)
                Else
                    Dim ReaderRecord As CTagReaderRecord

                    'Create new Settings for us
                    ReaderRecord = New CTagReaderRecord(TagNumber(), HeadNumber, False)

                    ' Both as the source makes RaiseCorrectEvent set SyncToDatabase and
                    ' SyncToController.
                    AddReaderSetting(ReaderRecord, ChangeSourceEnum.Both)

                    'Return this one
                    Return ReaderRecord
                End If
            Finally
                ReleaseLock(LockType.ReadLock)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The record this tag holds for a head, or Nothing when it holds none. Unlike
    ''' GetReaderSettings, this never creates a record.
    ''' </summary>
    Public ReadOnly Property TagReaderRecords(ByVal HeadNumber As Integer) As CTagReaderRecord
        Get
            ' TryGetValue leaves ReaderRecord as Nothing when the head is absent, which gives the
            ' no-record result.
            Dim ReaderRecord As CTagReaderRecord = Nothing
            _ReaderSettings.TryGetValue(HeadNumber, ReaderRecord)
            Return ReaderRecord
        End Get
    End Property

    ''' <summary>
    ''' Event target for every wrapped field, counter and reader record. Using Neither keeps
    ''' RaiseCorrectEvent-style logic from reacting to the flag change itself.
    ''' </summary>
    Private Sub RecordChangedSyncToDB()
        SyncToDatabase(ChangeSourceEnum.Neither) = True
    End Sub
    Private Sub RecordChangedSyncToController()
        SyncToController(ChangeSourceEnum.Neither) = True
    End Sub
    ''' <summary>
    ''' Maps where a change came from onto which side must hear of it. A controller change marks the
    ''' database for sync, a database change marks the controller, Both marks each side, and Neither
    ''' or NotSet set nothing.
    ''' </summary>
    Public Sub RaiseCorrectEvent(ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)

        Select Case ChangeSource
            Case ChangeSourceEnum.Both
                RecordChangedSyncToDB()
                RecordChangedSyncToController()
            Case ChangeSourceEnum.Controller
                RecordChangedSyncToDB()
            Case ChangeSourceEnum.Database
                RecordChangedSyncToController()
            Case ChangeSourceEnum.Neither
                'Do nothing...
        End Select
    End Sub

    ''' <summary>
    ''' Merges a record into the list by head number. For an existing head, every listed setting is
    ''' copied onto the held record with NotSet, and time periods are merged with Neither. For a new
    ''' head, the record itself is stored and its events are wired to this tag. Either way,
    ''' RaiseCorrectEvent then applies the caller's source.
    ''' </summary>
    Public Function AddReaderSetting(ByVal ReaderSetting As CTagReaderRecord, ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        Try
            Dim HeadNumber As Integer = ReaderSetting.HeadNumber(ChangeSourceEnum.NotSet)
            AcquireLock(LockType.WriteLock)
            If _ReaderSettings.ContainsKey(HeadNumber) Then
                'merge this record in...
                _ReaderSettings(HeadNumber).AllowAccess(ChangeSourceEnum.NotSet) = ReaderSetting.AllowAccess(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).APBEnabled(ChangeSourceEnum.NotSet) = ReaderSetting.APBEnabled(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).APBLevel(ChangeSourceEnum.NotSet) = ReaderSetting.APBLevel(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).APBStructuredFreefall(ChangeSourceEnum.NotSet) = ReaderSetting.APBStructuredFreefall(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).APBUpDown(ChangeSourceEnum.NotSet) = ReaderSetting.APBUpDown(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).Relay(ChangeSourceEnum.NotSet) = ReaderSetting.Relay(ChangeSourceEnum.NotSet)
                ' The key and the held record's head number stay equal, because this assigns the
                ' same head number the key was taken from.
                _ReaderSettings(HeadNumber).HeadNumber(ChangeSourceEnum.NotSet) = ReaderSetting.HeadNumber(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).LimitedUsesCounter(ChangeSourceEnum.NotSet) = ReaderSetting.LimitedUsesCounter(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).LimitedUsesEnabled(ChangeSourceEnum.NotSet) = ReaderSetting.LimitedUsesEnabled(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).OfflineAssociation(ChangeSourceEnum.NotSet) = ReaderSetting.OfflineAssociation(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).TimedAPBEnabled(ChangeSourceEnum.NotSet) = ReaderSetting.TimedAPBEnabled(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).TimedAPBTime(ChangeSourceEnum.NotSet) = ReaderSetting.TimedAPBTime(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).TimeLockEnabled(ChangeSourceEnum.NotSet) = ReaderSetting.TimeLockEnabled(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).TimeLockTime(ChangeSourceEnum.NotSet) = ReaderSetting.TimeLockTime(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).TimeBarringEnabled(ChangeSourceEnum.NotSet) = ReaderSetting.TimeBarringEnabled(ChangeSourceEnum.NotSet)
                _ReaderSettings(HeadNumber).UpdateTimePeriods(ReaderSetting(ChangeSourceEnum.NotSet), ChangeSourceEnum.Neither)
            Else
                'add this record in...
                _ReaderSettings.Add(HeadNumber, ReaderSetting)

                AddHandler ReaderSetting.RecordChangedSyncToController, AddressOf RecordChangedSyncToController
                AddHandler ReaderSetting.RecordChangedSyncToDB, AddressOf RecordChangedSyncToDB

            End If

            RaiseCorrectEvent(ChangeSource)
        Catch ex As Exception
        Finally
            ReleaseLock(LockType.WriteLock)
        End Try
    End Function
    ''' <summary>
    ''' Passes each record through AddReaderSetting with the same source, so the flags are raised
    ''' once per record and duplicate heads in the list merge into one entry.
    ''' </summary>
    Public Function AddReaderSettings(ByVal newSettings As List(Of CTagReaderRecord), ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        Try
            For Each readerRecord As CTagReaderRecord In newSettings
                AddReaderSetting(readerRecord, ChangeSource)
            Next
        Finally

        End Try
    End Function

    Public Function ReaderSettingsCount() As Integer
        Try
            AcquireLock(LockType.ReadLock)
            Return _ReaderSettings.Count
        Finally
            ReleaseLock(LockType.ReadLock)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new list, so callers may add or remove entries without touching the tag. The
    ''' records in it are the same objects the tag holds, though, so changing one changes the tag.
    ''' Any exception yields an empty list.
    ''' </summary>
    Public Function GetAllReaderSettings() As List(Of CTagReaderRecord)
        Dim myResponse As New List(Of CTagReaderRecord)
        Try
            AcquireLock(LockType.ReadLock)
            myResponse.AddRange(_ReaderSettings.Values)

            Return myResponse
        Catch ex As Exception
            Return New List(Of CTagReaderRecord)
        Finally
            ReleaseLock(LockType.ReadLock)
        End Try

    End Function
    ''' <summary>
    ''' Relay comes from the head 0 record; with no head 0 record the relay is 1. TagReaderRecords
    ''' is used, so this lookup never creates a record.
    ''' </summary>
    Public ReadOnly Property ControllerRelay(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            If TagReaderRecords(0) Is Nothing Then
                'default setting is to first relay for controller operation
                Return 1
            Else
                Return TagReaderRecords(0).Relay()
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same pattern for each wrapped property below: the getter ignores ChangeSource, and the
    ''' setter hands value and source to the wrapper, whose events reach subSyncToController and
    ''' subSyncToDatabase.
    ''' </summary>
    Public Property EmployeeID(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            Return _EmpID.GetValue()
        End Get
        Set(ByVal Value As Integer)
            _EmpID.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property TagRights(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            Return _TagRights.GetValue
        End Get
        Set(ByVal Value As Integer)
            _TagRights.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property TagNumber(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Long
        Get
            Return _TagNo.GetValue
        End Get
        Set(ByVal Value As Long)
            _TagNo.SetValue(Value, ChangeSource)
        End Set
    End Property

    ''' <summary>
    ''' Clamps to 0 to 999: setting 1200 stores 999 and setting -5 stores 0, each with the caller's
    ''' change source.
    ''' </summary>
    Public Property IdentityNumber(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            Return _IdentityNumber.GetValue
        End Get
        Set(ByVal Value As Integer)
            If Value > constIdentityNumber_Maximum Then
                _IdentityNumber.SetValue(constIdentityNumber_Maximum, ChangeSource)
            ElseIf Value < constIdentityNumber_Minimum Then
                _IdentityNumber.SetValue(constIdentityNumber_Minimum, ChangeSource)
            Else
                _IdentityNumber.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property TagIndex(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            Return _TagIndex.GetValue
        End Get
        Set(ByVal Value As Integer)
            _TagIndex.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property Deleted(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _Deleted.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _Deleted.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property Suspended(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _Suspended.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _Suspended.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property TimeBarringEnabled(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _TimeBarringEnabled.GetValue
        End Get
        Set(ByVal value As Boolean)
            _TimeBarringEnabled.SetValue(value, ChangeSource)
        End Set
    End Property
    Public Property OneFreeAPBPass(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _OneFreeAPBPass.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _OneFreeAPBPass.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property TagExpiryEnabled(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _TagExpiryEnabled.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _TagExpiryEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property

    ''' <summary>
    ''' Each date setter recomputes Expired right away. Changing TagExpiryEnabled does not, so after
    ''' toggling that flag CheckExpiry must be called for Expired to follow.
    ''' </summary>
    Public Property TagValidFrom(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As DateTime
        Get
            Return _TagValidFrom.GetValue
        End Get
        Set(ByVal Value As DateTime)
            _TagValidFrom.SetValue(Value, ChangeSource)
            CheckExpiry()
        End Set
    End Property

    Public Property TagValidTo(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As DateTime
        Get
            Return _TagValidTo.GetValue
        End Get
        Set(ByVal Value As DateTime)
            _TagValidTo.SetValue(Value, ChangeSource)
            CheckExpiry()
        End Set
    End Property
    ''' <summary>
    ''' With expiry enabled, the tag is valid only for a time on or after TagValidFrom and strictly
    ''' before TagValidTo. When the current time equals TagValidTo, the tag counts as expired. With
    ''' expiry disabled, Expired is always False. The result is stored and also returned.
    ''' </summary>
    Public Function CheckExpiry() As Boolean
        If TagExpiryEnabled() Then

            If (Now >= TagValidFrom()) And (Now < TagValidTo()) Then
                Expired = False
            Else
                Expired = True
            End If
        Else
            Expired = False
        End If
        Return Expired
    End Function

    Public Property Expired() As Boolean

        Get
            Return _Expired
        End Get
        Set(ByVal Value As Boolean)
            _Expired = Value

        End Set
    End Property

    ''' <summary>
    ''' Clamps to 0 to 7: setting 9 stores 7 and setting -1 stores 0.
    ''' </summary>
    Public Property CurrentAPBLevel(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            Return _CurrentAPBLevel.GetValue
        End Get
        Set(ByVal Value As Integer)
            If Value > constAPBLevel_Maximum Then
                _CurrentAPBLevel.SetValue(constAPBLevel_Maximum, ChangeSource)
            ElseIf Value < constAPBLevel_Minimum Then
                _CurrentAPBLevel.SetValue(constAPBLevel_Minimum, ChangeSource)
            Else
                _CurrentAPBLevel.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raised by RecordChangedSyncToDB and cleared at the end of a successful WriteInfoToEmpTags.
    ''' WriteToDatabase reports its final value.
    ''' </summary>
    Public Property SyncToDatabase(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _SyncToDatabase.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _SyncToDatabase.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property SyncToController(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _SyncToController.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _SyncToController.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property ReadyToDeleteFromDatabase(Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _ReadyToDeleteFromDatabase.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _ReadyToDeleteFromDatabase.SetValue(Value, ChangeSource)
        End Set
    End Property
    ''' <summary>
    ''' Counter numbers outside 1 to 4 are ignored by the setter, and the getter falls through to
    ''' return 0, the Integer default. LimitedUsesAccessAllowed relies on that 0 to deny access.
    ''' </summary>
    Public Property CounterCurrentValue(ByVal CounterNumber As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                Return _Counters(CounterNumber - 1).CurrentValue
            End If
        End Get
        Set(ByVal Value As Integer)
            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                _Counters(CounterNumber - 1).CurrentValue(ChangeSource) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same 1..4 rule as CounterCurrentValue, applied to the counter's previous value.
    ''' </summary>
    Public Property CounterPreviousValue(ByVal CounterNumber As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                Return _Counters(CounterNumber - 1).PreviousValue(ChangeSourceEnum.NotSet)
            End If
        End Get
        Set(ByVal Value As Integer)

            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                _Counters(CounterNumber - 1).PreviousValue(ChangeSource) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Outside 1 to 4 the getter falls through and returns Nothing, and the setter does nothing.
    ''' </summary>
    Public Property CounterName(ByVal CounterNumber As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As String
        Get
            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                Return _Counters(CounterNumber - 1).CounterName()
            End If
        End Get
        Set(ByVal Value As String)

            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                _Counters(CounterNumber - 1).CounterName(ChangeSource) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Encodes one counter's current value as a two-byte word for ToFrame. A counter number outside
    ''' 1 to 4 skips the If, and the function returns Nothing.
    ''' </summary>
    Public Function GetCounterCurrentValueReverseByteArray(ByVal CounterNumber As Integer) As Byte()
        Dim myFrame As CFrame

        Try
            If (CounterNumber >= 1) AndAlso (CounterNumber <= 4) Then
                myFrame = New CFrame()
                myFrame.AppendWord(_Counters(CounterNumber - 1).CurrentValue, 2)
                Return myFrame.GetReverseByteArray
            End If
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Goes from a head to the counter that head's LimitedUsesCounter selects. For example, a head
    ''' whose counter is 2 reads _Counters(1). A selection outside 1 to 4 gives 0 on read and is
    ''' ignored on write. An unknown head throws from ReaderSettings.
    ''' </summary>
    Public Property ReaderCounterCurrentValue(ByVal HeadNumber As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            If (ReaderSettings(HeadNumber).LimitedUsesCounter >= 1) AndAlso (ReaderSettings(HeadNumber).LimitedUsesCounter <= 4) Then
                Return _Counters(ReaderSettings(HeadNumber).LimitedUsesCounter - 1).CurrentValue
            End If
        End Get
        Set(ByVal Value As Integer)
            If (ReaderSettings(HeadNumber).LimitedUsesCounter >= 1) AndAlso (ReaderSettings(HeadNumber).LimitedUsesCounter <= 4) Then
                _Counters(ReaderSettings(HeadNumber).LimitedUsesCounter - 1).CurrentValue(ChangeSource) = Value
            End If
        End Set
    End Property
    Public Property ReaderCounterPreviousValue(ByVal HeadNumber As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Integer
        Get
            If (ReaderSettings(HeadNumber).LimitedUsesCounter >= 1) AndAlso (ReaderSettings(HeadNumber).LimitedUsesCounter <= 4) Then
                Return _Counters(ReaderSettings(HeadNumber).LimitedUsesCounter - 1).PreviousValue(ChangeSourceEnum.NotSet)
            End If
        End Get
        Set(ByVal Value As Integer)
            If (ReaderSettings(HeadNumber).LimitedUsesCounter >= 1) AndAlso (ReaderSettings(HeadNumber).LimitedUsesCounter <= 4) Then
                _Counters(ReaderSettings(HeadNumber).LimitedUsesCounter - 1).PreviousValue(ChangeSource) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Direct dictionary lookup that, unlike GetReaderSettings, creates nothing. SortedList throws
    ''' KeyNotFoundException for a head that is not present.
    ''' </summary>
    Private Function ReaderSettings(ByVal HeadNumber As Integer) As CTagReaderRecord
        Try
            Return _ReaderSettings(HeadNumber)
        Finally

        End Try
    End Function
    ''' <summary>
    ''' One bit per head whose record has OfflineAssociation set. ToFrame writes the bit vector
    ''' right after the remote-head access bits.
    ''' </summary>
    Private Function GetOfflineAssociations() As Byte()
        Dim BitVector As New CBitVector
        Dim ReaderObj As CTagReaderRecord

        For Each ReaderObj In _ReaderSettings.Values
            If ReaderObj.OfflineAssociation Then
                BitVector.Value(ReaderObj.HeadNumber) = True
            End If
        Next
        Return BitVector.ReverseByteArray
    End Function
    ''' <summary>
    ''' One bit per head whose record has AllowAccess set. ToFrame writes this first after the
    ''' leading identity, serial and index bytes.
    ''' </summary>
    Private Function GetRemoteHeadAssociations() As Byte()
        Dim BitVector As New CBitVector
        Dim ReaderObj As CTagReaderRecord

        For Each ReaderObj In _ReaderSettings.Values
            If ReaderObj.AllowAccess Then
                BitVector.Value(ReaderObj.HeadNumber) = True
            End If
        Next
        Return BitVector.ReverseByteArray
    End Function
    ''' <summary>
    ''' Packs one head's settings into a single byte with Bytes.SetBits. The limited-uses counter
    ''' field is written only when limited uses are enabled, and it is zero otherwise. The freefall
    ''' flag comes next. Then come either the APB direction and APB level, or, with APB disabled, an
    ''' all-zero field.
    ''' </summary>
    Private Function GetReaderSettingsValue(ByVal HeadNumber As Integer) As Byte
        Dim myReaderSetting As CTagReaderRecord

        Dim FirstByte As Byte

        Try
            If _ReaderSettings.ContainsKey(HeadNumber) Then
                myReaderSetting = _ReaderSettings(HeadNumber)
                'Create first response byte
                If myReaderSetting.LimitedUsesEnabled Then
                    FirstByte = Bytes.SetBits(7, myReaderSetting.LimitedUsesCounter, 3)
                Else
                    FirstByte = 0
                End If
                If myReaderSetting.APBStructuredFreefall = CTagReaderRecord.StructuredFreeFallEnum.FreeFall Then
                    FirstByte = FirstByte Or Bytes.SetBits(4, True)
                Else
                    FirstByte = FirstByte Or Bytes.SetBits(4, False)
                End If

                If myReaderSetting.APBEnabled Then
                    If myReaderSetting.APBUpDown = CTagReaderRecord.UpDownEnum.Down Then
                        FirstByte = FirstByte Or Bytes.SetBits(3, True)
                    Else
                        FirstByte = FirstByte Or Bytes.SetBits(3, False)
                    End If
                    FirstByte = FirstByte Or Bytes.SetBits(2, myReaderSetting.APBLevel, 3)
                Else
                    FirstByte = FirstByte Or Bytes.SetBits(3, 0, 4)
                End If
                Return FirstByte
            Else
                ' The function returns Byte, so Nothing becomes 0, and a head with no record
                ' contributes a zero byte to the frame.
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Only heads 0 to 31, the same range ToFrame encodes, are checked. The first head with APB
    ''' enabled returns &amp;H80 (128), and none returns 0.
    ''' </summary>
    Private Function APBEnabledOnAnyHead() As Byte
        Dim myLoop As Integer
        Dim myReaderSetting As CTagReaderRecord

        For myLoop = 0 To 31
            If _ReaderSettings.ContainsKey(myLoop) Then
                myReaderSetting = _ReaderSettings(myLoop)
                If myReaderSetting.APBEnabled Then
                    Return &H80
                End If
            End If
        Next myLoop
        Return 0
    End Function
    ''' <summary>
    ''' True when tag expiry is on, or when any reader record has timed APB, time lock or time
    ''' barring enabled. The result becomes one flag in the controller interface byte.
    ''' </summary>
    Private Function IsTimedFunctionEnabled() As Boolean
        If Me.TagExpiryEnabled Then
            Return True
        End If

        For Each readerObj As CTagReaderRecord In _ReaderSettings.Values
            If readerObj.TimedAPBEnabled = True _
            OrElse readerObj.TimeLockEnabled = True _
            OrElse readerObj.TimeBarringEnabled = True Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' The relay bits come first. The suspended, free-pass and timed-function flags are added only
    ''' when the SendSuspendInfoToController setting is on; otherwise the byte carries the relay alone.
    ''' </summary>
    Private Function ToControllerInterfaceByte() As Byte
        Dim ControllerInterfaceByte As Byte

        ' The relay value from ControllerRelay, which is head 0's relay or 1 by default, is
        ' written into the byte first.
        ControllerInterfaceByte = Bytes.SetBits(1, ControllerRelay(), 2)

        If (Singletons.CSettingsManager.GetInstance.GetSetting(Singletons.CSettingsManager.SettingTypes.SendSuspendInfoToController, "") = True) Then
            ControllerInterfaceByte = ControllerInterfaceByte + Bytes.SetBits(2, Suspended())
            ControllerInterfaceByte = ControllerInterfaceByte + Bytes.SetBits(3, OneFreeAPBPass())
            ControllerInterfaceByte = ControllerInterfaceByte + Bytes.SetBits(4, IsTimedFunctionEnabled())
        End If

        Return ControllerInterfaceByte
    End Function

    ''' <summary>
    ''' Builds the controller frame in a fixed order. First the identity number, tag serial and tag
    ''' index, taken as a reversed byte array. Then come the remote-head access bits and the offline
    ''' association bits, followed by the interface byte, tag rights, a zero byte and the APB byte.
    ''' It ends with four two-byte counters and one settings byte for each of heads 0 to 31.
    ''' </summary>
    Public Function ToFrame() As CFrame
        Dim rFrame As CFrame
        Dim myFrameTemp As CFrame

        Try
            rFrame = New CFrame
            myFrameTemp = New CFrame()

            ' Appending the index and then prepending the serial and the identity number leaves
            ' the temporary frame in the order identity, serial, index before it is reversed.
            myFrameTemp.AppendWord(TagIndex(), 2)
            myFrameTemp.PrependWord(CCommandFrame.DecryptTagSerialNumber(TagNumber()), 4)
            myFrameTemp.PrependWord(IdentityNumber(), 2)

            'Create first bytes of frame
            rFrame.SetFrame = myFrameTemp.GetReverseByteArray

            'Create remote head access information
            rFrame.AddRange(GetRemoteHeadAssociations())

            'Create offline Association
            rFrame.AddRange(GetOfflineAssociations())

            myFrameTemp = Nothing

            'Interface byte
            rFrame.AppendByte(ToControllerInterfaceByte())

            'Add tag rights
            rFrame.AppendByte(TagRights())

            'This byte is always zero, it is a spare byte
            rFrame.AppendByte(0)

            'Add APB level
            rFrame.AppendByte(2 ^ CurrentAPBLevel() - 1 + APBEnabledOnAnyHead())

            Dim myLoop As Integer
            For myLoop = 1 To 4
                'Build up counters
                rFrame.AddRange(GetCounterCurrentValueReverseByteArray(myLoop))
            Next myLoop

            ' Always exactly 32 bytes, one per head 0 to 31. Heads with no record produce 0
            ' through GetReaderSettingsValue.
            For myLoop = 0 To 31
                'create reader settings
                rFrame.AppendByte(GetReaderSettingsValue(myLoop))
            Next myLoop

            Return rFrame
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Handles SyncToController from every wrapped field except _ReadyToDeleteFromDatabase, so a
    ''' change to that flag alone raises neither sync flag through these handlers.
    ''' </summary>
    Private Sub subSyncToController() Handles _EmpID.SyncToController, _TagRights.SyncToController, _TagNo.SyncToController, _
        _IdentityNumber.SyncToController, _TagIndex.SyncToController, _Deleted.SyncToController, _CurrentAPBLevel.SyncToController, _
        _SyncToController.SyncToController, _SyncToDatabase.SyncToController, _Suspended.SyncToController, _OneFreeAPBPass.SyncToController, _
        _TagExpiryEnabled.SyncToController, _TagValidFrom.SyncToController, _TagValidTo.SyncToController, _TimeBarringEnabled.SyncToController
        RecordChangedSyncToController()
    End Sub

    ''' <summary>
    ''' Handles SyncToDatabase from the same fifteen wrappers as subSyncToController.
    ''' </summary>
    Private Sub subSyncToDatabase() Handles _EmpID.SyncToDatabase, _TagRights.SyncToDatabase, _TagNo.SyncToDatabase, _
        _IdentityNumber.SyncToDatabase, _TagIndex.SyncToDatabase, _Deleted.SyncToDatabase, _CurrentAPBLevel.SyncToDatabase, _
        _SyncToController.SyncToDatabase, _SyncToDatabase.SyncToDatabase, _Suspended.SyncToDatabase, _OneFreeAPBPass.SyncToDatabase, _
        _TagExpiryEnabled.SyncToDatabase, _TagValidFrom.SyncToDatabase, _TagValidTo.SyncToDatabase, _TimeBarringEnabled.SyncToDatabase
        RecordChangedSyncToDB()
    End Sub
    ''' <summary>
    ''' Formats a span for denial messages, adding a days part only when it is above zero. One day,
    ''' 2 hours, 3 minutes and 4 seconds gives "1 days 2:03:04", and five minutes gives "0:05:00".
    ''' Hours are not zero-padded.
    ''' </summary>
    Private Function TimeSpanToString(ByVal myTimeSpan As System.TimeSpan) As String

        Dim strTimeSpan As String

        If myTimeSpan.Days > 0 Then
            strTimeSpan = myTimeSpan.Days & " days "
        End If

        Return strTimeSpan & myTimeSpan.Hours & ":" & myTimeSpan.Minutes.ToString.PadLeft(2, "0"c) & ":" & myTimeSpan.Seconds.ToString.PadLeft(2, "0"c)

    End Function
    ''' <summary>
    ''' Runs the checks in a fixed order: suspension, APB, limited uses, time lock, expiry, then
    ''' time barring. AndAlso and OrElse short-circuit, so checking stops at the first failure and
    ''' only that check records a denial reason on the request. A suspended tag never reaches the
    ''' APB check.
    ''' </summary>
    Public Function AllowAccess(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest, ByVal myTimeBarringInfo As CTimePeriods) As Boolean
        Dim blnAllowed As Boolean

        blnAllowed = TagSuspended(myHeadStatusRequest) AndAlso APBAccessAllowed(myHeadStatusRequest)

        If Not blnAllowed _
        OrElse Not CBool(LimitedUsesAccessAllowed(myHeadStatusRequest)) _
        OrElse Not CBool(TimeLockAccessAllowed(myHeadStatusRequest)) _
        OrElse Not TagExpired(myHeadStatusRequest) _
        OrElse Not TimeBarring(myHeadStatusRequest, myTimeBarringInfo) Then
            Return False
        End If

        AllowAccess = True
    End Function
    ''' <summary>
    ''' For freefall going Down, access needs the current level strictly above the reader's level:
    ''' level 4 entering a level 3 reader passes, but level 3 entering level 3 fails. Every other
    ''' case needs the current level plus the APBUpDown enum value to equal the reader's level
    ''' exactly. Each failure records APB_Violated with both levels.
    ''' </summary>
    Private Function CheckStructuredFreefallAPB(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest, ByVal myTagReaderRecord As CTagReaderRecord) As Boolean

        If myTagReaderRecord.APBStructuredFreefall = CTagReaderRecord.StructuredFreeFallEnum.FreeFall Then

            If myTagReaderRecord.APBUpDown(ChangeSourceEnum.NotSet) = CTagReaderRecord.UpDownEnum.Down Then
                If CurrentAPBLevel() > myTagReaderRecord.APBLevel Then
                    Return True
                Else
                    myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.APB_Violated, "Freefall APB: Tag at APB Level " & CurrentAPBLevel() & " trying to access APB Level " & myTagReaderRecord.APBLevel())
                    Return False
                End If
            Else
                If CurrentAPBLevel() + myTagReaderRecord.APBUpDown() = myTagReaderRecord.APBLevel Then
                    Return True
                Else
                    myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.APB_Violated, "Freefall APB: Tag at APB Level " & CurrentAPBLevel() & " trying to access APB Level " & myTagReaderRecord.APBLevel())
                    Return False
                End If
            End If
        Else
            If CurrentAPBLevel() + myTagReaderRecord.APBUpDown() = myTagReaderRecord.APBLevel Then
                Return True
            Else
                myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.APB_Violated, "Structured APB: Tag at APB Level " & CurrentAPBLevel() & " trying to access APB Level " & myTagReaderRecord.APBLevel())
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' A tag with OneFreeAPBPass skips APB entirely, and the result is whatever
    ''' SetAccessAllowedReason returns; the flag is not cleared here. A head with APB disabled
    ''' passes. Otherwise, timed APB is checked first if it is enabled, and then the structured or
    ''' freefall rule from CheckStructuredFreefallAPB.
    ''' </summary>
    Private Function APBAccessAllowed(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest) As Boolean
        Dim TagReaderSettings As CTagReaderRecord
        Dim APBAccessAllowedBool As Boolean

        APBAccessAllowedBool = False
        If Not OneFreeAPBPass() Then
            ' Uses GetReaderSettings, so a head this tag has never seen gets a new record and both
            ' sync flags are raised.
            TagReaderSettings = GetReaderSettings(myHeadStatusRequest.HeadAddress)

            If TagReaderSettings.APBEnabled Then
                If TagReaderSettings.TimedAPBEnabled() Then
                    'See if we need to turn off the timed APB on this tag for this head
                    Dim dateTimeOfTransaction As DateTime = myHeadStatusRequest.TransactionTime
                    Dim dteTimedAPBTime As DateTime = TagReaderSettings.TimedAPBTime()

                    ' The time of day of TimedAPBTime serves as the window length after the last
                    ' successful transaction. With a 00:30 window and a last success at 10:00, a
                    ' request at 10:45 gives 45 - 30 > 0 and the window is over. A request at
                    ' 10:20 gives -10, so the tag is still inside the window.
                    If dateTimeOfTransaction.Subtract(TagReaderSettings.LastSuccessfulTransactionTime).Subtract(dteTimedAPBTime.TimeOfDay).TotalSeconds > 0 Then
                        ' Once the window has passed, the tag only needs to be at or above the
                        ' reader's level, not at the exact next level.
                        If CurrentAPBLevel() >= TagReaderSettings.APBLevel() Then
                            APBAccessAllowedBool = True
                            myHeadStatusRequest.SetAccessAllowedReason(Commands.CComHeadStatusRequest.AccessAllowedInfoEnum.Timed_APB_Enabled, "")
                        Else
                            APBAccessAllowedBool = myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Timed_APB_Violated, "Tag " & TagNumber() & " at APB Level " & CurrentAPBLevel() & " tried to access Reader " & TagReaderSettings.HeadNumber() & " at APB Level " & TagReaderSettings.APBLevel())
                        End If
                    Else
                        APBAccessAllowedBool = CheckStructuredFreefallAPB(myHeadStatusRequest, TagReaderSettings)

                        If Not APBAccessAllowedBool Then
                            ' Inside the window a failed structured or freefall check is reported
                            ' as Timed_APB_Expired, replacing the APB_Violated reason
                            ' CheckStructuredFreefallAPB has just set. The message gives the time
                            ' elapsed and the window length.
                            APBAccessAllowedBool = myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Timed_APB_Expired, "Tag " & TagNumber() & " tried to access reader " & TagReaderSettings.HeadNumber() & " after " & TimeSpanToString(myHeadStatusRequest.TransactionTime.Subtract(TagReaderSettings.LastSuccessfulTransactionTime())) & ". Timed APB ends after " & TimeSpanToString(TagReaderSettings.TimedAPBTime.TimeOfDay()))
                        End If
                    End If
                Else
                    APBAccessAllowedBool = CheckStructuredFreefallAPB(myHeadStatusRequest, TagReaderSettings)
                    ' The APB_Enabled allowed reason is recorded whether or not the check passed.
                    myHeadStatusRequest.SetAccessAllowedReason(Commands.CComHeadStatusRequest.AccessAllowedInfoEnum.APB_Enabled, "")
                End If
            Else
                APBAccessAllowedBool = True
            End If
        Else
            Return myHeadStatusRequest.SetAccessAllowedReason(Commands.CComHeadStatusRequest.AccessAllowedInfoEnum.One_Free_APB_Go, "")
        End If
        Return APBAccessAllowedBool
    End Function
    ''' <summary>
    ''' With limited uses enabled, access needs the selected counter above 0. This method only reads
    ''' the counter and does not decrement it. A counter selection outside 1 to 4 reads as 0 through
    ''' CounterCurrentValue and is denied.
    ''' </summary>
    Private Function LimitedUsesAccessAllowed(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest)
        Dim TagReaderSettings As CTagReaderRecord

        TagReaderSettings = Me.GetReaderSettings(myHeadStatusRequest.HeadAddress())
        If TagReaderSettings.LimitedUsesEnabled Then
            If CounterCurrentValue(TagReaderSettings.LimitedUsesCounter) > 0 Then
                Return True
            Else
                myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Limited_Uses_Exhausted, "Limited Uses Counter """ & CounterName(TagReaderSettings.LimitedUsesCounter, ChangeSourceEnum.NotSet) & """ has expired.")
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Uses the same elapsed-time rule as timed APB: the time of day of TimeLockTime is the lock
    ''' length after the last successful transaction. With a 00:05 lock after 08:00, a request at
    ''' 08:03 is denied and one at 08:06 passes. Exactly five minutes gives 0, which is not above
    ''' zero, so it is denied.
    ''' </summary>
    Private Function TimeLockAccessAllowed(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest)
        Dim TagReaderSettings As CTagReaderRecord

        TagReaderSettings = Me.GetReaderSettings(myHeadStatusRequest.HeadAddress())
        If TagReaderSettings.TimeLockEnabled() Then
            Dim dateTimeOfTransaction As DateTime = myHeadStatusRequest.TransactionTime
            Dim dteTimeLockTime As DateTime = TagReaderSettings.TimeLockTime

            If dateTimeOfTransaction.Subtract(TagReaderSettings.LastSuccessfulTransactionTime).Subtract(dteTimeLockTime.TimeOfDay()).TotalSeconds > 0 Then
                Return True
            Else
                myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Time_Locked, "Tag " & Me.TagNumber() & " tried to access reader " & TagReaderSettings.HeadNumber() & " after " & TimeSpanToString(myHeadStatusRequest.TransactionTime.Subtract(TagReaderSettings.LastSuccessfulTransactionTime())) & ". Time Lock ends after " & TimeSpanToString(TagReaderSettings.TimeLockTime.TimeOfDay()))
                Return False
            End If

        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the tag is not suspended, and records Tag_Suspended on the request
    ''' otherwise.
    ''' </summary>
    Private Function TagSuspended(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest) As Boolean

        If Me.Suspended Then
            myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Suspended, "The tag has been suspended")
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reads the stored Expired value without calling CheckExpiry, so the answer reflects the last
    ''' time CheckExpiry ran. Returns True when the tag is not expired.
    ''' </summary>
    Private Function TagExpired(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest) As Boolean

        If Expired() Then
            myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Tag_Expired, "The tag has expired. Valid between " & TagValidFrom().ToString & " and " & TagValidTo().ToString & ".")
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Time barring applies only when both the tag-level flag and the head's own flag are set. Each
    ''' time period attached to the head is looked up by ID in the supplied collection, and the
    ''' first one that disallows access denies with Time_Barred. A head with no periods passes.
    ''' </summary>
    Private Function TimeBarring(ByRef myHeadStatusRequest As Commands.CComHeadStatusRequest, ByVal TimePeriods As CTimePeriods) As Boolean

        If TimeBarringEnabled() AndAlso GetReaderSettings(myHeadStatusRequest.HeadAddress()).TimeBarringEnabled() Then
            ' Periods flagged Removed wait only for their database delete and no longer apply.
            For Each objTimePeriod As CTagTimePeriod In GetReaderSettings(myHeadStatusRequest.HeadAddress())(ChangeSourceEnum.NotSet).GetTimePeriods
                ' Each head period holds only an ID. Whether access is allowed at this moment is
                ' decided by the matching entry in the caller's CTimePeriods.
                Dim objTimePeriodBase As CTimePeriodBase = TimePeriods.TimePeriod(objTimePeriod.TimePeriodID)
                If Not objTimePeriodBase.AllowAccess() Then
                    myHeadStatusRequest.SetAccessDeniedReason(Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Time_Barred, "Time-barring in effect")
                    Return False
                End If
            Next
        End If

        Return True
    End Function
End Class
