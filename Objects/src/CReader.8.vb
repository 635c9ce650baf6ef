' Saves a reader's settings to the readers table, and declares the value ranges, column names and
' delegate signatures the reader uses. WriteInfoToReadersTable opens the reader's row by ID
' through the shared database manager and adds a row if none is found. It passes the recordset to
' WriteCommonReaderDataToTable, which copies each property into its column and reports whether
' anything differed; the row is updated only then. After an insert, the row is queried again by
' head number to read back its ID, and the object is marked as stored. Errors are logged to a file
' and not rethrown, so callers get no sign of failure.
Imports ADODB

Partial Public Class CReader
    Inherits CObject
    Implements System.Runtime.Serialization.ISerializable

#Region "Public Enums"

#Region "Default Values & Limits"

    ''' <summary>
    ''' Head number range is 0 to 31 with a default of 1. It is the only public range, so code
    ''' outside the class can check values against it.
    ''' </summary>
    Public Enum HeadNumberDefaults As Short
        LowValue = 0
        HighValue = 31
        DefaultValue = 1
    End Enum

    ''' <summary>
    ''' Relay 1 time range is 0 to 255, which fits in one byte, with a default of 3.
    ''' </summary>
    Private Enum Relay1TimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 3
    End Enum

    ''' <summary>
    ''' Door 1 hold-off time range is 0 to 255 with a default of 10.
    ''' </summary>
    Private Enum Door1HoldOffTimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 10
    End Enum

    ''' <summary>
    ''' Door 1 open-allowed time range is 0 to 255 with a default of 10.
    ''' </summary>
    Private Enum Door1OpenAllowedTimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 10
    End Enum

    ''' <summary>
    ''' Door 1 open pre-warn time range is 0 to 255 with a default of 15.
    ''' </summary>
    Private Enum Door1OpenPreWarnTimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 15
    End Enum

    ''' <summary>
    ''' Door 1 open alarm time range is 0 to 255 with a default of 30.
    ''' </summary>
    Private Enum Door1OpenAlarmTimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 30
    End Enum

    ''' <summary>
    ''' Door 1 forced alarm time range is 0 to 255 with a default of 30.
    ''' </summary>
    Private Enum Door1ForcedAlarmTimeDefaults As Short
        LowValue = 0
        HighValue = 255
        DefaultValue = 30
    End Enum

    ''' <summary>
    ''' This is the only range here that does not start at 0: it runs from 90 to 110, with a default
    ''' of 97.
    ''' </summary>
    Private Enum LowVoltageAlarmLevelDefaults As Short
        LowValue = 90
        HighValue = 110
        DefaultValue = 97
    End Enum

    ''' <summary>
    ''' The range 0 to 3 covers exactly the FRXFirePanicEnum values Off to Panic, and the default of
    ''' 1 matches FRX.
    ''' </summary>
    Private Enum FRXFirePanicDefaults As Short
        LowValue = 0
        HighValue = 3
        DefaultValue = 1
    End Enum

    ''' <summary>
    ''' The values combine as bits: Both (3) equals Door_1 (1) Or Door_2 (2), and Neither (0) has no
    ''' bit set.
    ''' </summary>
    Public Enum DoorSelectionEnum As Short
        Neither = 0
        Door_1 = 1
        Door_2 = 2
        Both = 3
    End Enum

#End Region

    ''' <summary>
    ''' This is the mode stored in the FRXFirePanic column; its numeric value is written to the
    ''' table unchanged.
    ''' </summary>
    Public Enum FRXFirePanicEnum As Short
        Off = 0
        FRX = 1
        Fire = 2
        Panic = 3
    End Enum

#End Region

#Region "Enums"

    ''' <summary>
    ''' Each member's ToString text is used as a column name in the SQL and in FieldValue lookups,
    ''' so renaming a member changes which column is read or written. The numeric values follow
    ''' declaration order from 0 (ID = 0, HeadNumber = 1, and so on).
    ''' </summary>
    Public Enum DBFieldName As Integer

        ID
        HeadNumber
        ReaderName
        Description
        AreaFromIDDoor1
        AreaToIDDoor1
        Relay1Time
        Door1HoldOffTime
        Door1OpenAllowedTime
        Door1OpenPreWarnTime
        Door1OpenAlarmTime
        Door1ForcedAlarmTime
        BuzzerOnTag
        FRXFirePanic
        OnFireAlarmOpenDoor
        SmartSwitchOnCHDLine
        SmartSwitchOnAlarmLine
        OnDoor1OpenLocalAlarm
        OnDoor1OpenExternalAlarm
        OnDoor1ForcedLocalAlarm
        OnDoor1ForcedExternalAlarm
        OnFireAlarmLocalAlarm
        OnFireAlarmExternalAlarm
        OnPanicLocalAlarm
        OnPanicExternalAlarm
        AreaFromIDDoor2
        AreaToIDDoor2
        Relay2Time
        Door2HoldOffTime
        Door2OpenAllowedTime
        Door2OpenPreWarnTime
        Door2OpenAlarmTime
        Door2ForcedAlarmTime
        ControllerDoorSenseConfig
        FRXDoorSelection
        FireDoorSelection
        OnDoor2OpenExternalAlarm
        OnDoor2OpenLocalAlarm
        OnDoor2ForcedExternalAlarm
        OnDoor2ForcedLocalAlarm
        Relay1LinksChannels
        Relay2LinksChannels
        IsController
        LowVoltageAlarmLevel
        Changed
        AdminTagClearsDoorForced
        LockOnOpen
        EnableDoorSense
        DisplayBrightness
        Channel1Name
        Channel2Name

    End Enum

#End Region


    ''' <summary>
    ''' Inserts or updates this reader's row in the readers table. Afterwards the sync flag is
    ''' cleared and, for a new row, the ID and IsInDatabase are set from the database.
    ''' </summary>
    Public Overridable Sub WriteInfoToReadersTable()
        ' Declared outside the Try block so the Catch block can close the recordset if an error
        ' occurs after it has opened.
        Dim rstReaders As DatabaseManager.CRecordSet = Nothing
        Try
            Dim blnInserted As Boolean = False
            With DatabaseManager.CDatabaseManager.GetInstance
                Dim RecordChanged As Boolean = False
                rstReaders = .GetRecordSet
                ' The current ID is concatenated straight into the SQL. For a reader that has no
                ' row yet, this query returns no records, which sends it down the insert path.
                Dim strSQL As String = "Select * from readers where " & DBFieldName.ID.ToString & "=" & ID(CThreadSafeMember.ChangeSourceEnum.NotSet)
                ' A static, optimistic cursor lets RecordCount be read and the row be edited and
                ' saved with Update.
                rstReaders.Open(strSQL, .getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
                ' No row with this ID exists, so a blank row is added and remembered as an insert,
                ' so the ID can be read back afterwards.
                If rstReaders.RecordCount = 0 Then
                    rstReaders.AddNew()
                    RecordChanged = True
                    blnInserted = True
                End If
                ' The result replaces the value set above, so Update runs only when the helper
                ' reports that at least one column was written.
                RecordChanged = WriteCommonReaderDataToTable(rstReaders)
                If RecordChanged Then rstReaders.Update()
                ' The sync flag is cleared even when nothing differed, because the row already
                ' matches the object in that case.
                SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.Neither) = False
                If blnInserted Then
                    rstReaders.Close()
                    ' The new row's ID comes from the database, not from the object, so it is
                    ' looked up by head number. This relies on the head number picking out the new
                    ' row; the first row returned supplies the ID.
                    rstReaders.Open("Select " & DBFieldName.ID.ToString & " from readers where " & DBFieldName.HeadNumber.ToString & " = " & HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet), .getConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
                    ' The ID is copied back into the object, so later calls find the row by ID and
                    ' take the update path.
                    ID(CThreadSafeMember.ChangeSourceEnum.NotSet) = CInt(rstReaders.FieldValue("ID", Nothing))
                    IsInDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
                End If
                rstReaders.Close()
                rstReaders = Nothing
            End With
        Catch ex As Exception
            ' The recordset is closed only if it was created. The error is then logged and
            ' swallowed, so the object's sync state stays as it was before the failure.
            If rstReaders IsNot Nothing Then rstReaders.Close()
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\WriteInfoToReadersTable.txt")
        End Try
    End Sub

    ''' <summary>
    ''' The base reader reports that it is not a controller. Because the method is Overridable, a
    ''' derived reader type can return True.
    ''' </summary>
    Public Overridable Function IsController() As Boolean

        IsController = False

    End Function

#Region "Database Writing"

    ''' <summary>
    ''' Compares each column of the current row with the matching property and writes only the
    ''' columns that differ. It returns True if any column was written, and its default result of
    ''' False means nothing changed. Boolean properties go through CObject.BoolCharConversion both
    ''' for the comparison and for the write, so the column holds the converted form rather than a
    ''' Boolean.
    ''' </summary>
    Protected Overridable Function WriteCommonReaderDataToTable(ByRef rs As DatabaseManager.CRecordSet) As Boolean

        ' An empty recordset gets a new row with its head number set here. The field checks below
        ' then fill in the rest of the row.
        If rs.RecordCount = 0 Then
            rs.AddNew()
            rs.FieldValue(DBFieldName.HeadNumber.ToString, Nothing) = HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        ElseIf TypeOf (rs.Fields(DBFieldName.HeadNumber.ToString).Value) Is DBNull OrElse rs.FieldValue(DBFieldName.HeadNumber.ToString, Nothing) <> HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.HeadNumber.ToString, Nothing) = HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        ' Strings are compared with <>, so a change in case or spacing of the name counts as a
        ' change and is written.
        If rs.FieldValue(DBFieldName.ReaderName.ToString, Nothing) <> ReaderName(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.ReaderName.ToString, Nothing) = ReaderName(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Description.ToString, Nothing) <> Description(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Description.ToString, Nothing) = Description(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.AreaFromIDDoor1.ToString, Nothing) <> AreaFromIDDoor1(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.AreaFromIDDoor1.ToString, Nothing) = AreaFromIDDoor1(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.AreaToIDDoor1.ToString, Nothing) <> AreaToIDDoor1(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.AreaToIDDoor1.ToString, Nothing) = AreaToIDDoor1(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Relay1Time.ToString, Nothing) <> Relay1Time(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Relay1Time.ToString, Nothing) = Relay1Time(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Door1HoldOffTime.ToString, Nothing) <> Door1HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Door1HoldOffTime.ToString, Nothing) = Door1HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Door1OpenAllowedTime.ToString, Nothing) <> Door1OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Door1OpenAllowedTime.ToString, Nothing) = Door1OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Door1OpenPreWarnTime.ToString, Nothing) <> Door1OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Door1OpenPreWarnTime.ToString, Nothing) = Door1OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Door1OpenAlarmTime.ToString, Nothing) <> Door1OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Door1OpenAlarmTime.ToString, Nothing) = Door1OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.Door1ForcedAlarmTime.ToString, Nothing) <> Door1ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Door1ForcedAlarmTime.ToString, Nothing) = Door1ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        ' Flags are compared in their converted form. For example, if BuzzerOnTag is True and the
        ' column already holds BoolCharConversion(True), nothing is written for this field.
        If rs.FieldValue(DBFieldName.BuzzerOnTag.ToString, Nothing) <> CObject.BoolCharConversion(BuzzerOnTag(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.BuzzerOnTag.ToString, Nothing) = CObject.BoolCharConversion(BuzzerOnTag(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        ' The fire/panic mode is stored as its numeric enum value and compared numerically.
        If rs.FieldValue(DBFieldName.FRXFirePanic.ToString, Nothing) <> FRXFirePanic(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.FRXFirePanic.ToString, Nothing) = FRXFirePanic(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnFireAlarmOpenDoor.ToString, Nothing) <> CObject.BoolCharConversion(OnFireAlarmOpenDoor(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnFireAlarmOpenDoor.ToString, Nothing) = CObject.BoolCharConversion(OnFireAlarmOpenDoor(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.SmartSwitchOnCHDLine.ToString, Nothing) <> CObject.BoolCharConversion(SmartSwitchOnCHDLine(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.SmartSwitchOnCHDLine.ToString, Nothing) = CObject.BoolCharConversion(SmartSwitchOnCHDLine(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.SmartSwitchOnAlarmLine.ToString, Nothing) <> CObject.BoolCharConversion(SmartSwitchOnAlarmLine(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.SmartSwitchOnAlarmLine.ToString, Nothing) = CObject.BoolCharConversion(SmartSwitchOnAlarmLine(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnDoor1OpenLocalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnDoor1OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnDoor1OpenLocalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnDoor1OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnDoor1OpenExternalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnDoor1OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnDoor1OpenExternalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnDoor1OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnDoor1ForcedLocalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnDoor1ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnDoor1ForcedLocalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnDoor1ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnDoor1ForcedExternalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnDoor1ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnDoor1ForcedExternalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnDoor1ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnFireAlarmLocalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnFireAlarmLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnFireAlarmLocalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnFireAlarmLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnFireAlarmExternalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnFireAlarmExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnFireAlarmExternalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnFireAlarmExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnPanicLocalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnPanicLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnPanicLocalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnPanicLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.OnPanicExternalAlarm.ToString, Nothing) <> CObject.BoolCharConversion(OnPanicExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.OnPanicExternalAlarm.ToString, Nothing) = CObject.BoolCharConversion(OnPanicExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        ' This value is written as held by the property; no range check against
        ' LowVoltageAlarmLevelDefaults is made here.
        If rs.FieldValue(DBFieldName.LowVoltageAlarmLevel.ToString, Nothing) <> LowVoltageAlarmLevel(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.LowVoltageAlarmLevel.ToString, Nothing) = LowVoltageAlarmLevel(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        ' Only Channel1Name is written here. Other DBFieldName columns, such as the Door 2
        ' settings, Relay2Time, Channel2Name and DisplayBrightness, are left as they are in the
        ' row by this method.
        If rs.FieldValue(DBFieldName.Channel1Name.ToString, Nothing) <> Channel1Name(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
            rs.FieldValue(DBFieldName.Channel1Name.ToString, Nothing) = Channel1Name(CThreadSafeMember.ChangeSourceEnum.NotSet)
            WriteCommonReaderDataToTable = True
        End If
        ' The three flags from here onwards are written after Channel1Name. Each follows the same
        ' compare-then-write pattern as the other flags.
        If rs.FieldValue(DBFieldName.AdminTagClearsDoorForced.ToString, Nothing) <> CObject.BoolCharConversion(AdminTagClearsDoorForced(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.AdminTagClearsDoorForced.ToString, Nothing) = CObject.BoolCharConversion(AdminTagClearsDoorForced(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.LockOnOpen.ToString, Nothing) <> CObject.BoolCharConversion(LockOnOpen(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.LockOnOpen.ToString, Nothing) = CObject.BoolCharConversion(LockOnOpen(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        If rs.FieldValue(DBFieldName.EnableDoorSense.ToString, Nothing) <> CObject.BoolCharConversion(EnableDoorSense(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
            rs.FieldValue(DBFieldName.EnableDoorSense.ToString, Nothing) = CObject.BoolCharConversion(EnableDoorSense(CThreadSafeMember.ChangeSourceEnum.NotSet))
            WriteCommonReaderDataToTable = True
        End If
        ' Changed is always written as False, so saving clears the row's changed marker. If the
        ' row had Changed set, this alone makes the method return True and causes an Update.
        If rs.FieldValue(DBFieldName.Changed.ToString, Nothing) <> CObject.BoolCharConversion(False) Then
            rs.FieldValue(DBFieldName.Changed.ToString, Nothing) = CObject.BoolCharConversion(False)
            WriteCommonReaderDataToTable = True
        End If

    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' All of these event handler delegates take the reader that raised the event as their only
    ''' argument, so a single handler can serve many readers.
    ''' </summary>
    Public Delegate Sub ReaderComingOnlineEventHandler(ByVal reader As CReader)

    Public Delegate Sub ReaderGoingOfflineEventHandler(ByVal reader As CReader)

    Public Delegate Sub ReaderStatusChangedEventHandler(ByVal reader As CReader)

    ''' <summary>
    ''' The FRX, fire alarm and panic handlers match the three non-Off modes of FRXFirePanicEnum.
    ''' </summary>
    Public Delegate Sub FRXReceivedEventHandler(ByVal reader As CReader)

    Public Delegate Sub FireAlarmReceivedEventHandler(ByVal reader As CReader)

    Public Delegate Sub PanicReceivedEventHandler(ByVal reader As CReader)

    Public Delegate Sub FormatMyPanelEventHandler(ByVal reader As CReader)

    ''' <summary>
    ''' The forced-open and left-open handlers each pair with a handler for the matching reset or
    ''' closed event.
    ''' </summary>
    Public Delegate Sub DoorForcedOpenEventHandler(ByVal reader As CReader)

    Public Delegate Sub DoorForcedOpenHasBeenResetEventHandler(ByVal reader As CReader)

    Public Delegate Sub DoorLeftOpenEventHandler(ByVal reader As CReader)

    Public Delegate Sub DoorLeftOpenHasClosedEventHandler(ByVal reader As CReader)

#End Region

#Region "Delegates"

    ''' <summary>
    ''' A general callback that takes one reader. It has the same shape as the event handlers above,
    ''' so a method written for one can be passed as the other.
    ''' </summary>
    Public Delegate Sub ReaderDelegate(ByVal aReader As CReader)

#End Region

End Class
