' Exposes a door reader's alarm options, door, input and voltage status, and bookkeeping flags as
' properties that forward to private value holders through GetValue and SetValue, passing an
' optional change source with each write. Getters fall back to the type's default when a holder
' does not exist, and setters then do nothing. Two handlers listen for the SyncToController and
' SyncToDatabase events of the listed configuration holders and raise the matching reader-level
' flag, so one flag summarises pending changes across all of those members. An offline timer runs
' only while UseOfflineTimer and IsOnline are both true, and marks the reader offline when it
' elapses. IsInAlarmCondition folds four status flags into one answer.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Data.SqlClient
Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class CReader
	Inherits CObject

#Region " Properties "

#Region " Standard Area Definitions "

	''' <summary>
	''' Every holder-backed property here follows one pattern: the value lives in a private holder,
	''' and the optional ChangeSource (default NotSet) goes unchanged into SetValue so the holder
	''' knows who made the write. Callers write OnDoor1OpenLocalAlarm(source) = value. The getter
	''' ignores the argument.
	''' </summary>
	Public Property OnDoor1OpenLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			' With no holder, Return Nothing gives the Boolean default, so the property reads
			' False instead of throwing. A False result therefore cannot be told apart from a
			' missing holder.
			If _OnDoor1OpenLocalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnDoor1OpenLocalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnDoor1OpenLocalAlarm Is Nothing Then
				' A write to a missing holder is dropped without an exception, and no holder
				' exists to raise a sync event. Code that sets options must therefore run after
				' the holders are created.
				_OnDoor1OpenLocalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' The local and external variants are separate holders. Each is stored, and appears in the
	''' sync handlers, independently of its pair, so setting one never changes the other.
	''' </summary>
	Public Property OnDoor1OpenExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor1OpenExternalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnDoor1OpenExternalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnDoor1OpenExternalAlarm Is Nothing Then
				_OnDoor1OpenExternalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property OnDoor1ForcedLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor1ForcedLocalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnDoor1ForcedLocalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnDoor1ForcedLocalAlarm Is Nothing Then
				_OnDoor1ForcedLocalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property OnDoor1ForcedExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor1ForcedExternalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnDoor1ForcedExternalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnDoor1ForcedExternalAlarm Is Nothing Then
				_OnDoor1ForcedExternalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' This fire option and the panic options below have holders listed in both sync handlers at
	''' the end of the file. Their SyncToController and SyncToDatabase events therefore feed the
	''' reader-level flags.
	''' </summary>
	Public Property OnFireAlarmLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnFireAlarmLocalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnFireAlarmLocalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnFireAlarmLocalAlarm Is Nothing Then
				_OnFireAlarmLocalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property OnFireAlarmExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnFireAlarmExternalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnFireAlarmExternalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnFireAlarmExternalAlarm Is Nothing Then
				_OnFireAlarmExternalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property OnPanicLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnPanicLocalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnPanicLocalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnPanicLocalAlarm Is Nothing Then
				_OnPanicLocalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property OnPanicExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnPanicExternalAlarm Is Nothing Then
				Return Nothing
			Else
				Return _OnPanicExternalAlarm.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _OnPanicExternalAlarm Is Nothing Then
				_OnPanicExternalAlarm.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' This is a Byte option. With no holder the getter returns 0, a value the setter itself would
	''' refuse.
	''' </summary>
	Public Property LowVoltageAlarmLevel(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _LowVoltageAlarmLevel Is Nothing Then
				Return Nothing
			Else
				Return _LowVoltageAlarmLevel.GetValue
			End If
		End Get
		Set(ByVal Value As Byte)
			'Only values between 90 and 110 are accepted
			If Not _LowVoltageAlarmLevel Is Nothing AndAlso (Value >= 90 And Value <= 110) Then
				' Reached only when the holder exists and the value lies between 90 and 110
				' inclusive. AndAlso skips the range test when the holder is missing. For example,
				' 89 or 111 is dropped without error and the previous level stays, while 90 and
				' 110 are stored.
				_LowVoltageAlarmLevel.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' This option closes the configuration group, and like the others above it appears in both
	''' sync handler lists.
	''' </summary>
	Public Property AdminTagClearsDoorForced(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _AdminTagClearsDoorForced Is Nothing Then
				Return Nothing
			Else
				Return _AdminTagClearsDoorForced.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _AdminTagClearsDoorForced Is Nothing Then
				_AdminTagClearsDoorForced.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

#End Region

	''' <summary>
	''' The properties from here to IsASICError, apart from LockOnOpen and EnableDoorSense, are not
	''' in either sync handler list. Writing them does not raise the reader's SyncToController or
	''' SyncToDatabase flag through those handlers.
	''' </summary>
	Public Property IsFireInputActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsFireInputActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsFireInputActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsFireInputActivated Is Nothing Then
				_IsFireInputActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' This is one of the four inputs to IsInAlarmCondition, together with the fire input, the
	''' forced-open flag and the open-alarm flag.
	''' </summary>
	Public Property IsPanicInputActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsPanicInputActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsPanicInputActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsPanicInputActivated Is Nothing Then
				_IsPanicInputActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' This is a stored flag. Nothing in this file derives it from IsDoor1Open or from the
	''' door-forced timing values further down.
	''' </summary>
	Public Property IsDoor1ForcedOpen(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor1ForcedOpen Is Nothing Then
				Return Nothing
			Else
				Return _IsDoor1ForcedOpen.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsDoor1ForcedOpen Is Nothing Then
				_IsDoor1ForcedOpen.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' An open door alone does not count toward IsInAlarmCondition. Only the forced-open flag and
	''' the open-alarm flag do.
	''' </summary>
	Public Property IsDoor1Open(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor1Open Is Nothing Then
				Return Nothing
			Else
				Return _IsDoor1Open.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsDoor1Open Is Nothing Then
				_IsDoor1Open.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsRelay1Activated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsRelay1Activated Is Nothing Then
				Return Nothing
			Else
				Return _IsRelay1Activated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsRelay1Activated Is Nothing Then
				_IsRelay1Activated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsFRXInputActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsFRXInputActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsFRXInputActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsFRXInputActivated Is Nothing Then
				_IsFRXInputActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' The three voltage flags are plain stored values. Nothing in this file compares them with
	''' LowVoltageAlarmLevel, so they change only when something writes them.
	''' </summary>
	Public Property IsVoltageBelowWarningLevel(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsVoltageBelowWarningLevel Is Nothing Then
				Return Nothing
			Else
				Return _IsVoltageBelowWarningLevel.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsVoltageBelowWarningLevel Is Nothing Then
				_IsVoltageBelowWarningLevel.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsVoltageTooLow(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsVoltageTooLow Is Nothing Then
				Return Nothing
			Else
				Return _IsVoltageTooLow.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsVoltageTooLow Is Nothing Then
				_IsVoltageTooLow.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsVoltageTooHigh(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsVoltageTooHigh Is Nothing Then
				Return Nothing
			Else
				Return _IsVoltageTooHigh.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsVoltageTooHigh Is Nothing Then
				_IsVoltageTooHigh.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' The pre-warn flag is held apart from IsDoor1OpenAlarmActivated and is not part of
	''' IsInAlarmCondition, so a pre-warning alone does not put the reader in alarm.
	''' </summary>
	Public Property IsDoor1OpenAlarmPreWarnActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor1OpenAlarmPreWarnActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsDoor1OpenAlarmPreWarnActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsDoor1OpenAlarmPreWarnActivated Is Nothing Then
				_IsDoor1OpenAlarmPreWarnActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsDoor1OpenAlarmActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor1OpenAlarmActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsDoor1OpenAlarmActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsDoor1OpenAlarmActivated Is Nothing Then
				_IsDoor1OpenAlarmActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsAuxiliaryOutputNormalActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsAuxiliaryOutputNormalActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsAuxiliaryOutputNormalActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsAuxiliaryOutputNormalActivated Is Nothing Then
				_IsAuxiliaryOutputNormalActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsAuxiliaryOutputSmartActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsAuxiliaryOutputSmartActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsAuxiliaryOutputSmartActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsAuxiliaryOutputSmartActivated Is Nothing Then
				_IsAuxiliaryOutputSmartActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsFindMeActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsFindMeActivated Is Nothing Then
				Return Nothing
			Else
				Return _IsFindMeActivated.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsFindMeActivated Is Nothing Then
				_IsFindMeActivated.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsEEPROMWriting(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsEEPROMWriting Is Nothing Then
				Return Nothing
			Else
				Return _IsEEPROMWriting.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsEEPROMWriting Is Nothing Then
				_IsEEPROMWriting.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' LockOnOpen and EnableDoorSense sit among the status flags but are listed in both sync
	''' handlers. Changes that their holders report therefore mark the reader for synchronisation,
	''' like the configuration options.
	''' </summary>
	Public Property LockOnOpen(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _LockOnOpen Is Nothing Then
				Return Nothing
			Else
				Return _LockOnOpen.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _LockOnOpen Is Nothing Then
				_LockOnOpen.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property EnableDoorSense(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _EnableDoorSense Is Nothing Then
				Return Nothing
			Else
				Return _EnableDoorSense.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _EnableDoorSense Is Nothing Then
				_EnableDoorSense.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsEEPROMError(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsEEPROMError Is Nothing Then
				Return Nothing
			Else
				Return _IsEEPROMError.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsEEPROMError Is Nothing Then
				_IsEEPROMError.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	Public Property IsASICError(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsASICError Is Nothing Then
				Return Nothing
			Else
				Return _IsASICError.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsASICError Is Nothing Then
				_IsASICError.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

#Region " Standard Members "

	''' <summary>
	''' Neither IsInDatabase nor Changed is listed in the sync handlers, so setting them does not
	''' itself raise SyncToController or SyncToDatabase.
	''' </summary>
	Public Property IsInDatabase(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsInDatabase Is Nothing Then
				Return Nothing
			Else
				Return _IsInDatabase.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _IsInDatabase Is Nothing Then
				_IsInDatabase.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

	''' <summary>
	''' Nothing in this file writes Changed when the sync flags are raised. It moves only through
	''' explicit writes to this property or to its holder.
	''' </summary>
	Public Property Changed(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _Changed Is Nothing Then
				Return Nothing
			Else
				Return _Changed.GetValue
			End If
		End Get
		Set(ByVal Value As Boolean)
			If Not _Changed Is Nothing Then
				_Changed.SetValue(Value, ChangeSource)
			End If
		End Set
	End Property

#End Region

	''' <summary>
	''' This timing value and the three below read their holders with no Nothing check, unlike every
	''' property above. Those holders must exist before these properties are read, or the access
	''' throws. Nothing here writes them, so from outside they are read-only.
	''' </summary>
	Public ReadOnly Property DoorForcedOpenTime() As DateTime
		Get
			Return _DoorForcedOpenStartTime.GetValue
		End Get
	End Property


	''' <summary>
	''' The duration is its own holder and is not computed here from the start time and the current
	''' clock. It is only as current as the last write to that holder.
	''' </summary>
	Public ReadOnly Property DoorForcedOpenDuration() As TimeSpan
		Get
			Return _DoorForcedOpenDuration.GetValue
		End Get
	End Property


	''' <summary>
	''' Left-open timing is kept in holders separate from the forced-open ones, so the two
	''' conditions can be tracked at the same time.
	''' </summary>
	Public ReadOnly Property DoorLeftOpenTime() As DateTime
		Get
			Return _DoorLeftOpenStartTime.GetValue
		End Get
	End Property


	Public ReadOnly Property DoorLeftOpenDuration() As TimeSpan
		Get
			Return _DoorLeftOpenDuration.GetValue
		End Get
	End Property


	''' <summary>
	''' VB Or on Booleans evaluates every operand, so all four getters run each time, each with
	''' ChangeSource NotSet. Example: forced open False, open alarm False, fire True, panic False
	''' gives True. A missing holder reads False and so never triggers the result.
	''' </summary>
	Public ReadOnly Property IsInAlarmCondition() As Boolean
		Get
			Return IsDoor1ForcedOpen Or IsDoor1OpenAlarmActivated Or IsFireInputActivated Or IsPanicInputActivated
		End Get
	End Property

#Region " Standard Changed-Handling Properties "
	'There are 2 flags that are used to track the synchronisation of the value of a property between the Controller and NGC-db. 
	'These flags unimaginatively called 'SyncToController' and 'SyncToDatabase'. In general:
	'   SyncToController = True when a property value in NGC-db has changed (was set via the web site) but the change has not yet been uploaded to the controller
	'   SyncToDatabase = True when a property value in the controller has been changed (by direct connection with the Controller) 
	'                    but the change of value has not been stored in the NGC-db


	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Flag used to indicate that the current value of this object's properties need to be synchronised with the Controller
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property SyncToController(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			'If SyncToController is empty...
			If _SyncToController Is Nothing Then
				'...return false
				Return Nothing
			Else
				'...if SyncToController is not empty return the value
				Return _SyncToController.GetValue
			End If

		End Get
		Set(ByVal Value As Boolean)
			'Nothing to set if SyncToController is empty
			If _SyncToController Is Nothing Then Exit Property

			'If SyncToController is not empty...
			_SyncToController.SetValue(Value, ChangeSource)

		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Flag used to indicate that the current value of this object's properties need to be synchronised with the NGC-db
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Property SyncToDatabase(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			'If SyncToDatabase is empty...
			If _SyncToDatabase Is Nothing Then
				'...return false
				Return Nothing
			Else
				'...if SyncToDatabase is not empty return the value
				Return _SyncToDatabase.GetValue
			End If

		End Get
		Set(ByVal Value As Boolean)
			'Nothing to set if SyncToDatabase is empty
			If _SyncToDatabase Is Nothing Then Exit Property

			'If SyncToDatabase is not empty...
			_SyncToDatabase.SetValue(Value, ChangeSource)

		End Set
	End Property

#End Region

#Region " Offline timer "

	'As OfflineTimer.Enabled depends on both UseOfflineTimer and the start flag, UseOfflineTimer is made a property
	Public Property UseOfflineTimer() As Boolean
		Get
			' The setter below reads this getter back, and Nothing here means False, which keeps
			' the timer disabled.
			If _UseOfflineTimer Is Nothing Then
				Return Nothing
			Else
				Return _UseOfflineTimer.GetValue
			End If

		End Get
		Set(ByVal value As Boolean)
			'If UseOfflineTimer is not empty...
			If Not _UseOfflineTimer Is Nothing Then
				' The value is always written with NotSet because this property takes no change
				' source. The timer state is then computed from the getter and IsOnline, so it
				' follows what the holder actually stores. For example, UseOfflineTimer True with
				' IsOnline False disables the timer, and only both True enables it. With no
				' holder, the timer is left untouched.
				_UseOfflineTimer.SetValue(value, CThreadSafeMember.ChangeSourceEnum.NotSet)

				'Set/Reset the timer
				OfflineTimer.Enabled = UseOfflineTimer And Me.IsOnline(CThreadSafeMember.ChangeSourceEnum.NotSet)
			End If

		End Set
	End Property

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   After OfflineTime has elapsed, the StartTime is set to false. If on return StartTime is true
	'''   no activity has occurred from the controller and the Monitoring Office
	'''   turns red
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Sub OfflineTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles OfflineTimer.Elapsed

		' System.Timers raises Elapsed on a thread-pool thread by default, so this handler can run
		' alongside other code using this reader. The check makes a tick that arrives after
		' UseOfflineTimer was turned off do nothing.
		If UseOfflineTimer Then
			' This writes False to IsOnline with NotSet as the change source. That is
			' the same value which, together with UseOfflineTimer, decides whether OfflineTimer is
			' enabled.
			Me.IsOnline(CThreadSafeMember.ChangeSourceEnum.NotSet) = False
		End If

	End Sub


#End Region

#End Region

#Region " Private routines "

#Region " Standard Changed-Handling Routines "

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Sets the Sync flags to the object so the classes concerned will know to
	'''   update the data
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Protected Sub subSyncToController() Handles _ID.SyncToController, _
																							_HeadNumber.SyncToController, _
																							_ReaderName.SyncToController, _
																							_Description.SyncToController, _
																							_AreaFromIDDoor1.SyncToController, _
																							_AreaToIDDoor1.SyncToController, _
																							_Relay1Time.SyncToController, _
																							_Door1HoldOffTime.SyncToController, _
																							_Channel1Name.SyncToController, _
																							_Door1OpenAllowedTime.SyncToController, _
																							_Door1OpenPreWarnTime.SyncToController, _
																							_Door1OpenAlarmTime.SyncToController, _
																							_Door1ForcedAlarmTime.SyncToController, _
																							_BuzzerOnTag.SyncToController, _
																							_FRXFirePanic.SyncToController, _
																							_OnFireAlarmOpenDoor.SyncToController, _
																							_SmartSwitchOnCHDLine.SyncToController, _
																							_SmartSwitchOnAlarmLine.SyncToController, _
																							_OnDoor1OpenLocalAlarm.SyncToController, _
																							_OnDoor1OpenExternalAlarm.SyncToController, _
																							_OnDoor1ForcedLocalAlarm.SyncToController, _
																							_OnDoor1ForcedExternalAlarm.SyncToController, _
																							_OnFireAlarmLocalAlarm.SyncToController, _
																							_OnFireAlarmExternalAlarm.SyncToController, _
																							_OnPanicLocalAlarm.SyncToController, _
																							_LockOnOpen.SyncToController, _
																							_EnableDoorSense.SyncToController, _
																							_OnPanicExternalAlarm.SyncToController, _
																							_LowVoltageAlarmLevel.SyncToController, _
																							_AdminTagClearsDoorForced.SyncToController

		' Calls the reader's own SyncToController setter with NotSet and only ever sets True.
		' Events from several members in a row leave a single True flag, and clearing it is up to
		' whatever consumes it. If _SyncToController is absent, the setter exits and the event has
		' no effect.
		SyncToController() = True

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Sets the Sync flags to the object so the classes concerned will know to
	'''   update the data
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Protected Sub subSyncToDatabase() Handles _ID.SyncToDatabase, _
																						_HeadNumber.SyncToDatabase, _
																						_ReaderName.SyncToDatabase, _
																						_Description.SyncToDatabase, _
																						_AreaFromIDDoor1.SyncToDatabase, _
																						_AreaToIDDoor1.SyncToDatabase, _
																						_Relay1Time.SyncToDatabase, _
																						_Door1HoldOffTime.SyncToDatabase, _
																						_Channel1Name.SyncToDatabase, _
																						_SyncToController.SyncToDatabase, _
																						_Door1OpenAllowedTime.SyncToDatabase, _
																						_Door1OpenPreWarnTime.SyncToDatabase, _
																						_Door1OpenAlarmTime.SyncToDatabase, _
																						_Door1ForcedAlarmTime.SyncToDatabase, _
																						_BuzzerOnTag.SyncToDatabase, _
																						_FRXFirePanic.SyncToDatabase, _
																						_OnFireAlarmOpenDoor.SyncToDatabase, _
																						_SmartSwitchOnCHDLine.SyncToDatabase, _
																						_SmartSwitchOnAlarmLine.SyncToDatabase, _
																						_OnDoor1OpenLocalAlarm.SyncToDatabase, _
																						_OnDoor1OpenExternalAlarm.SyncToDatabase, _
																						_OnDoor1ForcedLocalAlarm.SyncToDatabase, _
																						_OnDoor1ForcedExternalAlarm.SyncToDatabase, _
																						_OnFireAlarmLocalAlarm.SyncToDatabase, _
																						_OnFireAlarmExternalAlarm.SyncToDatabase, _
																						_OnPanicLocalAlarm.SyncToDatabase, _
																						_LockOnOpen.SyncToDatabase, _
																						_EnableDoorSense.SyncToDatabase, _
																						_OnPanicExternalAlarm.SyncToDatabase, _
																						_LowVoltageAlarmLevel.SyncToDatabase, _
																						_AdminTagClearsDoorForced.SyncToDatabase


		' This handles the same members as subSyncToController, and the two lists must stay in
		' step, plus SyncToController itself: clearing it once the controller has the reader must
		' reach the Changed column. It only ever sets True.
		SyncToDatabase() = True

	End Sub

#End Region

#End Region

End Class
