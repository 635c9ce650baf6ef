' Holds the configuration and live state of one reader as thread-safe wrapper fields, and lets
' that state be serialized through ISerializable. The parameterless constructor sets defaults for
' the door-tracking fields, name, description, ID and bookkeeping flags, and creates the offline
' timer. The head-number and record-set constructors run it first and then overwrite only what
' they supply. The serialization constructor also runs it first, then replaces each wrapper with
' one built from the stored value, reading the same keys GetObjectData writes. Any field added to
' this state must be written in GetObjectData and read back in the serialization constructor under
' the same key, or a round trip will lose it or fail.
Partial Public Class CReader
	Inherits CObject
    Implements Runtime.Serialization.ISerializable


    'Object specific private data...

    Protected WithEvents _ID As New CThreadSafeInteger()
    ''' <summary>
    ''' Each field is a thread-safe wrapper declared WithEvents, so any Handles clause bound to it
    ''' follows whichever wrapper instance is currently assigned to the field. The byte fields are
    ''' constructed with the values shown, for example 1 for the head number here.
    ''' </summary>
    Protected WithEvents _HeadNumber As New CThreadSafeByte(1)
    Protected WithEvents _ReaderName As New CThreadSafeString()
    Protected WithEvents _Description As New CThreadSafeString()
    Protected WithEvents _AreaFromIDDoor1 As New CThreadSafeInteger()
    Protected WithEvents _AreaToIDDoor1 As New CThreadSafeInteger()
    ''' <summary>
    ''' The door 1 relay and timing bytes are constructed with 3, 10, 10, 15, 30 and 30, in
    ''' declaration order. As bytes they can hold only 0 to 255, and the serialization constructor
    ''' reads them back as GetType(Byte).
    ''' </summary>
    Protected WithEvents _Relay1Time As New CThreadSafeByte(3)
    Protected WithEvents _Door1HoldOffTime As New CThreadSafeByte(10)
    Protected WithEvents _Door1OpenAllowedTime As New CThreadSafeByte(10)
    Protected WithEvents _Door1OpenPreWarnTime As New CThreadSafeByte(15)
    Protected WithEvents _Door1OpenAlarmTime As New CThreadSafeByte(30)
    Protected WithEvents _Door1ForcedAlarmTime As New CThreadSafeByte(30)
    Protected WithEvents _BuzzerOnTag As New CThreadSafeBoolean()
    ''' <summary>
    ''' Unlike the neighbouring option flags, this one is a byte rather than a boolean, and it is
    ''' constructed with 1.
    ''' </summary>
    Protected WithEvents _FRXFirePanic As New CThreadSafeByte(1)
    Protected WithEvents _OnFireAlarmOpenDoor As New CThreadSafeBoolean()
    Protected WithEvents _SmartSwitchOnCHDLine As New CThreadSafeBoolean()
    Protected WithEvents _SmartSwitchOnAlarmLine As New CThreadSafeBoolean()
    Protected WithEvents _OnDoor1OpenLocalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnDoor1OpenExternalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnDoor1ForcedLocalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnDoor1ForcedExternalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnFireAlarmLocalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnFireAlarmExternalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _OnPanicLocalAlarm As New CThreadSafeBoolean()
    Protected WithEvents _LockOnOpen As New CThreadSafeBoolean()
    Protected WithEvents _EnableDoorSense As New CThreadSafeBoolean()
    Protected WithEvents _OnPanicExternalAlarm As New CThreadSafeBoolean()
    ''' <summary>
    ''' A byte constructed with 97, serialized and restored like the other configuration bytes.
    ''' </summary>
    Protected WithEvents _LowVoltageAlarmLevel As New CThreadSafeByte(97)
    Protected WithEvents _AdminTagClearsDoorForced As New CThreadSafeBoolean()

    ''' <summary>
    ''' These live status flags are serialized and restored along with the configuration, so a
    ''' deserialized reader reports the state it had when it was written rather than starting
    ''' cleared.
    ''' </summary>
    Protected WithEvents _IsFireInputActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsPanicInputActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsDoor1ForcedOpen As New CThreadSafeBoolean()
    Protected WithEvents _IsDoor1Open As New CThreadSafeBoolean()
    Protected WithEvents _IsRelay1Activated As New CThreadSafeBoolean()
    Protected WithEvents _IsFRXInputActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsVoltageBelowWarningLevel As New CThreadSafeBoolean()
    Protected WithEvents _IsVoltageTooLow As New CThreadSafeBoolean()
    Protected WithEvents _IsVoltageTooHigh As New CThreadSafeBoolean()
    Protected WithEvents _IsDoor1OpenAlarmPreWarnActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsDoor1OpenAlarmActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsAuxiliaryOutputNormalActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsAuxiliaryOutputSmartActivated As New CThreadSafeBoolean()
    Protected WithEvents _IsFindMeActivated As New CThreadSafeBoolean()

    Protected WithEvents _IsEEPROMWriting As New CThreadSafeBoolean()
    Protected WithEvents _IsEEPROMError As New CThreadSafeBoolean()
    Protected WithEvents _IsASICError As New CThreadSafeBoolean()

    ''' <summary>
    ''' Starts as "Primary Channel" until it is assigned or replaced by a deserialized value.
    ''' </summary>
    Protected WithEvents _Channel1Name As New CThreadSafeString("Primary Channel")

    ''' <summary>
    ''' Bookkeeping flags. The parameterless constructor sets Changed and IsInDatabase to False
    ''' through their properties, and all five are carried through serialization.
    ''' </summary>
    Protected WithEvents _IsInDatabase As New CThreadSafeBoolean()
    Protected WithEvents _IsOnline As New CThreadSafeBoolean()
    Protected WithEvents _SyncToDatabase As New CThreadSafeBoolean()
    Protected WithEvents _SyncToController As New CThreadSafeBoolean()
    Protected WithEvents _Changed As New CThreadSafeBoolean()

    ''' <summary>
    ''' Me.New() runs first so that the offline timer, which is not in the stream, exists and the
    ''' defaults are in place. Each wrapper is then replaced rather than updated, which under
    ''' WithEvents moves any handlers to the new instance. GetValue throws if a key is absent, so a
    ''' stream lacking any of these keys cannot be read back.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New()

        With info
            _ID = New CThreadSafeInteger(.GetValue("ID", GetType(Integer)))
            _HeadNumber = New CThreadSafeByte(.GetValue("HeadNumber", GetType(Byte)))
            _ReaderName = New CThreadSafeString(.GetValue("ReaderName", GetType(String)))
            _Description = New CThreadSafeString(.GetValue("Description", GetType(String)))
            _AreaFromIDDoor1 = New CThreadSafeInteger(.GetValue("AreaFromIDDoor1", GetType(Integer)))
            _AreaToIDDoor1 = New CThreadSafeInteger(.GetValue("AreaToIDDoor1", GetType(Integer)))
            _Relay1Time = New CThreadSafeByte(.GetValue("Relay1Time", GetType(Byte)))
            _Door1HoldOffTime = New CThreadSafeByte(.GetValue("Door1HoldOffTime", GetType(Byte)))
            _Door1OpenAllowedTime = New CThreadSafeByte(.GetValue("Door1OpenAllowedTime", GetType(Byte)))
            _Door1OpenPreWarnTime = New CThreadSafeByte(.GetValue("Door1OpenPreWarnTime", GetType(Byte)))
            _Door1OpenAlarmTime = New CThreadSafeByte(.GetValue("Door1OpenAlarmTime", GetType(Byte)))
            _Door1ForcedAlarmTime = New CThreadSafeByte(.GetValue("Door1ForcedAlarmTime", GetType(Byte)))
            _BuzzerOnTag = New CThreadSafeBoolean(.GetValue("BuzzerOnTag", GetType(Boolean)))
            _FRXFirePanic = New CThreadSafeByte(.GetValue("FRXFirePanic", GetType(Byte)))
            _OnFireAlarmOpenDoor = New CThreadSafeBoolean(.GetValue("OnFireAlarmOpenDoor", GetType(Boolean)))
            _SmartSwitchOnCHDLine = New CThreadSafeBoolean(.GetValue("SmartSwitchOnCHDLine", GetType(Boolean)))
            _SmartSwitchOnAlarmLine = New CThreadSafeBoolean(.GetValue("SmartSwitchOnAlarmLine", GetType(Boolean)))
            _OnDoor1OpenLocalAlarm = New CThreadSafeBoolean(.GetValue("OnDoor1OpenLocalAlarm", GetType(Boolean)))
            _OnDoor1OpenExternalAlarm = New CThreadSafeBoolean(.GetValue("OnDoor1OpenExternalAlarm", GetType(Boolean)))
            _OnDoor1ForcedLocalAlarm = New CThreadSafeBoolean(.GetValue("OnDoor1ForcedLocalAlarm", GetType(Boolean)))
            _OnDoor1ForcedExternalAlarm = New CThreadSafeBoolean(.GetValue("OnDoor1ForcedExternalAlarm", GetType(Boolean)))
            _OnFireAlarmLocalAlarm = New CThreadSafeBoolean(.GetValue("OnFireAlarmLocalAlarm", GetType(Boolean)))
            _OnFireAlarmExternalAlarm = New CThreadSafeBoolean(.GetValue("OnFireAlarmExternalAlarm", GetType(Boolean)))
            _OnPanicLocalAlarm = New CThreadSafeBoolean(.GetValue("OnPanicLocalAlarm", GetType(Boolean)))
            _LockOnOpen = New CThreadSafeBoolean(.GetValue("LockOnOpen", GetType(Boolean)))
            _EnableDoorSense = New CThreadSafeBoolean(.GetValue("EnableDoorSense", GetType(Boolean)))
            _OnPanicExternalAlarm = New CThreadSafeBoolean(.GetValue("OnPanicExternalAlarm", GetType(Boolean)))
            _LowVoltageAlarmLevel = New CThreadSafeByte(.GetValue("LowVoltageAlarmLevel", GetType(Byte)))
            _AdminTagClearsDoorForced = New CThreadSafeBoolean(.GetValue("AdminTagClearsDoorForced", GetType(Boolean)))

            _IsFireInputActivated = New CThreadSafeBoolean(.GetValue("IsFireInputActivated", GetType(Boolean)))
            _IsPanicInputActivated = New CThreadSafeBoolean(.GetValue("IsPanicInputActivated", GetType(Boolean)))
            _IsDoor1ForcedOpen = New CThreadSafeBoolean(.GetValue("IsDoor1ForcedOpen", GetType(Boolean)))
            _IsDoor1Open = New CThreadSafeBoolean(.GetValue("IsDoor1Open", GetType(Boolean)))
            _IsRelay1Activated = New CThreadSafeBoolean(.GetValue("IsRelay1Activated", GetType(Boolean)))
            _IsFRXInputActivated = New CThreadSafeBoolean(.GetValue("IsFRXInputActivated", GetType(Boolean)))
            _IsVoltageBelowWarningLevel = New CThreadSafeBoolean(.GetValue("IsVoltageBelowWarningLevel", GetType(Boolean)))
            _IsVoltageTooLow = New CThreadSafeBoolean(.GetValue("IsVoltageTooLow", GetType(Boolean)))
            _IsVoltageTooHigh = New CThreadSafeBoolean(.GetValue("IsVoltageTooHigh", GetType(Boolean)))
            _IsDoor1OpenAlarmPreWarnActivated = New CThreadSafeBoolean(.GetValue("IsDoor1OpenAlarmPreWarnActivated", GetType(Boolean)))
            _IsDoor1OpenAlarmActivated = New CThreadSafeBoolean(.GetValue("IsDoor1OpenAlarmActivated", GetType(Boolean)))
            _IsAuxiliaryOutputNormalActivated = New CThreadSafeBoolean(.GetValue("IsAuxiliaryOutputNormalActivated", GetType(Boolean)))
            _IsAuxiliaryOutputSmartActivated = New CThreadSafeBoolean(.GetValue("IsAuxiliaryOutputSmartActivated", GetType(Boolean)))
            _IsFindMeActivated = New CThreadSafeBoolean(.GetValue("IsFindMeActivated", GetType(Boolean)))

            _IsEEPROMWriting = New CThreadSafeBoolean(.GetValue("IsEEPROMWriting", GetType(Boolean)))
            _IsEEPROMError = New CThreadSafeBoolean(.GetValue("IsEEPROMError", GetType(Boolean)))
            _IsASICError = New CThreadSafeBoolean(.GetValue("IsASICError", GetType(Boolean)))


            _Channel1Name = New CThreadSafeString(.GetValue("Channel1Name", GetType(String)))

            _IsInDatabase = New CThreadSafeBoolean(.GetValue("IsInDatabase", GetType(Boolean)))
            _IsOnline = New CThreadSafeBoolean(.GetValue("IsOnline", GetType(Boolean)))
            _SyncToDatabase = New CThreadSafeBoolean(.GetValue("SyncToDatabase", GetType(Boolean)))
            _SyncToController = New CThreadSafeBoolean(.GetValue("SyncToController", GetType(Boolean)))
            _Changed = New CThreadSafeBoolean(.GetValue("Changed", GetType(Boolean)))

            ' These door-tracking wrappers are first created by the parameterless constructor and
            ' are overwritten here, so the stored forced and left-open flags, start times and
            ' durations survive the round trip.
            _DoorHasBeenForced = New CThreadSafeBoolean(.GetValue("DoorHasBeenForced", GetType(Boolean)))
            _DoorHasBeenLeftOpen = New CThreadSafeBoolean(.GetValue("DoorHasBeenLeftOpen", GetType(Boolean)))
            _DoorForcedOpenStartTime = New CThreadSafeDate(.GetValue("DoorForcedOpenStartTime", GetType(Date)))
            ' The Object returned by GetValue is converted with CType to TimeSpan before it
            ' reaches the wrapper constructor; the duration on the next line but one is handled
            ' the same way.
            _DoorForcedOpenDuration = New CThreadSafeTimeSpan(CType(.GetValue("DoorForcedOpenDuration", GetType(TimeSpan)), TimeSpan))
            _DoorLeftOpenStartTime = New CThreadSafeDate(.GetValue("DoorLeftOpenStartTime", GetType(Date)))
            _DoorLeftOpenDuration = New CThreadSafeTimeSpan(CType(.GetValue("DoorLeftOpenDuration", GetType(TimeSpan)), TimeSpan))


            ' UseOfflineTimer is restored, but OfflineTimer itself is not serialized and keeps the
            ' fresh instance created by Me.New().
            _UseOfflineTimer = New CThreadSafeBoolean(.GetValue("UseOfflineTimer", GetType(Boolean)))
        End With

    End Sub

    ''' <summary>
    ''' Writes every wrapper's current value under the key the serialization constructor reads.
    ''' SerializationInfo is looked up by name, so the order of AddValue calls does not matter, but
    ''' each key here must match one read there exactly. It is Overridable so a derived class can
    ''' supply its own implementation.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        With info
            ' Each value is taken through the wrapper's GetValue at the moment that line runs, one
            ' field at a time.
            .AddValue("ID", _ID.GetValue)
            .AddValue("HeadNumber", _HeadNumber.GetValue)
            .AddValue("ReaderName", _ReaderName.GetValue)
            .AddValue("Description", _Description.GetValue)
            .AddValue("AreaFromIDDoor1", _AreaFromIDDoor1.GetValue)
            .AddValue("AreaToIDDoor1", _AreaToIDDoor1.GetValue)
            .AddValue("Relay1Time", _Relay1Time.GetValue)
            .AddValue("Door1HoldOffTime", _Door1HoldOffTime.GetValue)
            .AddValue("Door1OpenAllowedTime", _Door1OpenAllowedTime.GetValue)
            .AddValue("Door1OpenPreWarnTime", _Door1OpenPreWarnTime.GetValue)
            .AddValue("Door1OpenAlarmTime", _Door1OpenAlarmTime.GetValue)
            .AddValue("Door1ForcedAlarmTime", _Door1ForcedAlarmTime.GetValue)
            .AddValue("BuzzerOnTag", _BuzzerOnTag.GetValue)
            .AddValue("FRXFirePanic", _FRXFirePanic.GetValue)
            .AddValue("OnFireAlarmOpenDoor", _OnFireAlarmOpenDoor.GetValue)
            .AddValue("SmartSwitchOnCHDLine", _SmartSwitchOnCHDLine.GetValue)
            .AddValue("SmartSwitchOnAlarmLine", _SmartSwitchOnAlarmLine.GetValue)
            .AddValue("OnDoor1OpenLocalAlarm", _OnDoor1OpenLocalAlarm.GetValue)
            .AddValue("OnDoor1OpenExternalAlarm", _OnDoor1OpenExternalAlarm.GetValue)
            .AddValue("OnDoor1ForcedLocalAlarm", _OnDoor1ForcedLocalAlarm.GetValue)
            .AddValue("OnDoor1ForcedExternalAlarm", _OnDoor1ForcedExternalAlarm.GetValue)
            .AddValue("OnFireAlarmLocalAlarm", _OnFireAlarmLocalAlarm.GetValue)
            .AddValue("OnFireAlarmExternalAlarm", _OnFireAlarmExternalAlarm.GetValue)
            .AddValue("OnPanicLocalAlarm", _OnPanicLocalAlarm.GetValue)
            .AddValue("LockOnOpen", _LockOnOpen.GetValue)
            .AddValue("EnableDoorSense", _EnableDoorSense.GetValue)
            .AddValue("OnPanicExternalAlarm", _OnPanicExternalAlarm.GetValue)
            .AddValue("LowVoltageAlarmLevel", _LowVoltageAlarmLevel.GetValue)
            .AddValue("AdminTagClearsDoorForced", _AdminTagClearsDoorForced.GetValue)

            .AddValue("IsFireInputActivated", _IsFireInputActivated.GetValue)
            .AddValue("IsPanicInputActivated", _IsPanicInputActivated.GetValue)
            .AddValue("IsDoor1ForcedOpen", _IsDoor1ForcedOpen.GetValue)
            .AddValue("IsDoor1Open", _IsDoor1Open.GetValue)
            .AddValue("IsRelay1Activated", _IsRelay1Activated.GetValue)
            .AddValue("IsFRXInputActivated", _IsFRXInputActivated.GetValue)
            .AddValue("IsVoltageBelowWarningLevel", _IsVoltageBelowWarningLevel.GetValue)
            .AddValue("IsVoltageTooLow", _IsVoltageTooLow.GetValue)
            .AddValue("IsVoltageTooHigh", _IsVoltageTooHigh.GetValue)
            .AddValue("IsDoor1OpenAlarmPreWarnActivated", _IsDoor1OpenAlarmPreWarnActivated.GetValue)
            .AddValue("IsDoor1OpenAlarmActivated", _IsDoor1OpenAlarmActivated.GetValue)
            .AddValue("IsAuxiliaryOutputNormalActivated", _IsAuxiliaryOutputNormalActivated.GetValue)
            .AddValue("IsAuxiliaryOutputSmartActivated", _IsAuxiliaryOutputSmartActivated.GetValue)
            .AddValue("IsFindMeActivated", _IsFindMeActivated.GetValue)

            .AddValue("IsEEPROMWriting", _IsEEPROMWriting.GetValue)
            .AddValue("IsEEPROMError", _IsEEPROMError.GetValue)
            .AddValue("IsASICError", _IsASICError.GetValue)

            .AddValue("Channel1Name", _Channel1Name.GetValue)

            .AddValue("IsInDatabase", _IsInDatabase.GetValue)
            .AddValue("IsOnline", _IsOnline.GetValue)
            .AddValue("SyncToDatabase", _SyncToDatabase.GetValue)
            .AddValue("SyncToController", _SyncToController.GetValue)
            .AddValue("Changed", _Changed.GetValue)

            ' The door-tracking flags, start times and durations are written so they can be
            ' restored into the wrappers the parameterless constructor would otherwise reset.
            .AddValue("DoorHasBeenForced", _DoorHasBeenForced.GetValue)
            .AddValue("DoorHasBeenLeftOpen", _DoorHasBeenLeftOpen.GetValue)

            .AddValue("DoorForcedOpenStartTime", _DoorForcedOpenStartTime.GetValue)
            .AddValue("DoorForcedOpenDuration", _DoorForcedOpenDuration.GetValue)
            .AddValue("DoorLeftOpenStartTime", _DoorLeftOpenStartTime.GetValue)
            .AddValue("DoorLeftOpenDuration", _DoorLeftOpenDuration.GetValue)

            ' Only the UseOfflineTimer flag is written; the timer object is recreated on
            ' deserialization.
            .AddValue("UseOfflineTimer", _UseOfflineTimer.GetValue)
        End With
    End Sub

    ''' <summary>
    ''' The door-tracking wrappers are created before any property setter runs, with both has-been
    ''' flags False and UseOfflineTimer True.
    ''' </summary>
    Protected Sub New()
        MyBase.New()

        _DoorHasBeenForced = New CThreadSafeBoolean(False)
        _DoorHasBeenLeftOpen = New CThreadSafeBoolean(False)

        _DoorForcedOpenStartTime = New CThreadSafeDate()
        _DoorForcedOpenDuration = New CThreadSafeTimeSpan()
        _DoorLeftOpenStartTime = New CThreadSafeDate()
        _DoorLeftOpenDuration = New CThreadSafeTimeSpan()

        _UseOfflineTimer = New CThreadSafeBoolean(True)


		' The same Neither change source is passed to each setter below, and ID -1 is the value
		' other code can compare against to detect a reader with no ID.
		Dim changeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither
		Me.ReaderName(changeSource) = DefaultName
		Me.Description(changeSource) = DefaultDescription
		Me.ID(changeSource) = -1 'indicate we don't have one yet
		' Changed and IsInDatabase are written after the name, description and ID defaults, so a
		' new reader starts out with both False.
		Me.Changed(changeSource) = False
		Me.IsInDatabase(changeSource) = False

        'Object specific initialisers...
        OfflineTimer = New RestartTimer(10000, False)
    End Sub

    ''' <summary>
    ''' Builds a default reader and then sets only the head number, passing ChangeSourceEnum.NotSet
    ''' rather than the Neither used by the parameterless constructor.
    ''' </summary>
    Protected Friend Sub New(ByVal HeadNumber As Integer)

        Me.New()

        ' CByte range-checks the Integer: 3 becomes 3, while 256 or -1 throws an OverflowException
        ' after the defaults have already been set, so no reader is returned.
        Me.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) = CByte(HeadNumber)
    End Sub

    ''' <summary>
    ''' Builds a default reader and fills it from the record set only when that set holds at least
    ''' one record. With RecordCount 0 the object keeps its defaults, including ID -1 and
    ''' IsInDatabase False.
    ''' </summary>
    Protected Friend Sub New(ByVal rsRecordSet As DatabaseManager.CRecordSet)

        Me.New()

        Try
            If rsRecordSet.RecordCount > 0 Then

                Me.ConstructFromRecordSet(rsRecordSet)

            End If
        Catch ex As Exception

            ' Any exception from reading the record set is passed on to the caller. This includes
            ' a Nothing record set failing at RecordCount, so a failed load never yields a reader
            ' object.
            Throw ex

        End Try

    End Sub

End Class
