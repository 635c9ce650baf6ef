' Keeps a reader's live status and configuration in step with what the reader reports, and raises
' events for alarms and door state changes. UpdateReaderStatus passes each status request to
' ChangeAndCheckSettings, which copies every flag into the reader, raises alarm events and reports
' whether anything changed. Only then does UpdateReaderStatus raise the general change and
' panel-format events. The properties all follow one pattern: each reads and writes a thread-safe
' member, returns a default when that member is Nothing, and ignores writes in that case. IsOnline
' drives the offline timer and clears some flags when the reader drops out.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.Serialization

Imports Reader = Objects.CReader

Imports Singletons

Partial Public Class CReader : Inherits CObject
    Implements ISerializable
    ''' <summary>
    ''' Copies every flag from the status request into this reader and returns True if at least one
    ''' differs from its previous value. Every block runs even after a change has been found, so the
    ''' reader always ends up holding the full reported state. Events are raised inside this method,
    ''' before UpdateReaderStatus raises its general events.
    ''' </summary>
    Protected Overridable Function ChangeAndCheckSettings(ByVal comHeadStatus As Commands.CComHeadStatusRequest) As Boolean
        Dim IsChanged As Boolean = False
        Dim OldValue As Boolean

        ' Each block follows the same steps: save the old value, assign the reported one, and
        ' compare the two. For example, if the fire flag was False and the request reports True,
        ' IsChanged becomes True and FireAlarmReceived is raised. A later request that still
        ' reports True raises nothing. A change back to False only marks a change.
        OldValue = IsFireInputActivated
        IsFireInputActivated = comHeadStatus.IsFireInputActivated
        If IsFireInputActivated <> OldValue Then
            IsChanged = True
            If IsFireInputActivated Then
                RaiseEvent FireAlarmReceived(Me)
            End If
        End If

        ' The panic input behaves like the fire input: PanicReceived is raised only when the flag
        ' goes from False to True.
        OldValue = IsPanicInputActivated
        IsPanicInputActivated = comHeadStatus.IsPanicInputActivated
        If IsPanicInputActivated <> OldValue Then
            IsChanged = True
            If IsPanicInputActivated Then
                RaiseEvent PanicReceived(Me)
            End If
        End If

        ' The forced-door flag is checked for a change as usual, but the branch is chosen by the
        ' _DoorHasBeenForced latch, not by the new flag value. Successive changes therefore
        ' alternate between starting and ending a forced period.
        OldValue = IsDoor1ForcedOpen
        IsDoor1ForcedOpen = comHeadStatus.IsDoor1ForcedOpen
        If IsDoor1ForcedOpen <> OldValue Then
            IsChanged = True
            If Not _DoorHasBeenForced.GetValue Then
                ' door has been forced
                _DoorHasBeenForced.SetValue(True)
                ' The start time comes from the request's TransactionTime rather than the local
                ' clock, so the later duration is measured on the reader's own timestamps.
                _DoorForcedOpenStartTime.SetValue(comHeadStatus.TransactionTime)
                RaiseEvent DoorForcedOpen(Me)
            Else
                ' door has returned to closed state
                _DoorHasBeenForced.SetValue(False)
                ' The duration is the end transaction time minus the stored start time. For
                ' example, a start of 10:00:00 and an end of 10:02:30 give 150 seconds. Subtract
                ' returns a negative span if the end time comes before the start.
                Dim ts As TimeSpan = comHeadStatus.TransactionTime.Subtract(_DoorForcedOpenStartTime.GetValue)
                _DoorForcedOpenDuration.SetValue(New TimeSpan(ts.Ticks))

                RaiseEvent DoorForcedOpenHasBeenReset(Me)
            End If
        End If

        ' The door-left-open alarm uses the same latch scheme as the forced door, with its own
        ' latch, start time and duration members.
        OldValue = IsDoor1OpenAlarmActivated
        IsDoor1OpenAlarmActivated = comHeadStatus.IsDoor1OpenAlarmActivated
        If IsDoor1OpenAlarmActivated <> OldValue Then
            IsChanged = True
            If Not _DoorHasBeenLeftOpen.GetValue Then
                ' door has been left open
                _DoorHasBeenLeftOpen.SetValue(True)
                _DoorLeftOpenStartTime.SetValue(comHeadStatus.TransactionTime)
                RaiseEvent DoorLeftOpen(Me)
            Else
                ' door has returned to closed state
                _DoorHasBeenLeftOpen.SetValue(False)
                Dim ts As TimeSpan = comHeadStatus.TransactionTime.Subtract(_DoorLeftOpenStartTime.GetValue)
                _DoorLeftOpenDuration.SetValue(New TimeSpan(ts.Ticks))
                RaiseEvent DoorLeftOpenHasClosed(Me)
            End If
        End If

        ' Door-open and relay changes only mark the status as changed; they raise no event of
        ' their own.
        OldValue = IsDoor1Open
        IsDoor1Open = comHeadStatus.IsDoor1Open
        If IsDoor1Open <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsRelay1Activated
        IsRelay1Activated = comHeadStatus.IsRelay1Activated
        If IsRelay1Activated <> OldValue Then
            IsChanged = True
        End If

        ' The FRX input raises FRXReceived only on a change from False to True, like the fire and
        ' panic inputs.
        OldValue = IsFRXInputActivated
        IsFRXInputActivated = comHeadStatus.IsFRXInputActivated
        If IsFRXInputActivated <> OldValue Then
            IsChanged = True
            If IsFRXInputActivated Then
                RaiseEvent FRXReceived(Me)
            End If
        End If


        ' The three voltage flags only mark a change; no event is raised for them here.
        OldValue = IsVoltageTooHigh
        IsVoltageTooHigh = comHeadStatus.IsVoltageTooHigh
        If IsVoltageTooHigh <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsVoltageTooLow
        IsVoltageTooLow = comHeadStatus.IsVoltageTooLow
        If IsVoltageTooLow <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsVoltageBelowWarningLevel
        IsVoltageBelowWarningLevel = comHeadStatus.IsVoltageBelowWarningLevel
        If IsVoltageBelowWarningLevel <> OldValue Then
            IsChanged = True
        End If


        OldValue = IsDoor1OpenAlarmPreWarnActivated
        ' The request member is named IsDoor1OpenPreWarnAlarmActivated, in a different word order
        ' from the reader property it feeds.
        IsDoor1OpenAlarmPreWarnActivated = comHeadStatus.IsDoor1OpenPreWarnAlarmActivated
        If IsDoor1OpenAlarmPreWarnActivated <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsAuxiliaryOutputNormalActivated
        ' The request members spell Auxilliary differently from the reader properties; each
        ' normal/smart pair maps across as shown.
        IsAuxiliaryOutputNormalActivated = comHeadStatus.IsNormalAuxilliaryOutputActivated
        If IsAuxiliaryOutputNormalActivated <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsAuxiliaryOutputSmartActivated
        IsAuxiliaryOutputSmartActivated = comHeadStatus.IsSmartAuxilliaryOutputActivated
        If IsAuxiliaryOutputSmartActivated <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsFindMeActivated
        IsFindMeActivated = comHeadStatus.IsFindMeActivated
        If IsFindMeActivated <> OldValue Then
            IsChanged = True
        End If

        ' This flag, together with the find-me and relay flags, is also cleared by the IsOnline
        ' setter when the reader goes offline.
        OldValue = IsEEPROMWriting
        IsEEPROMWriting = comHeadStatus.IsEEPROMBusyWriting
        If IsEEPROMWriting <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsEEPROMError
        IsEEPROMError = comHeadStatus.IsEEPROMError
        If IsEEPROMError <> OldValue Then
            IsChanged = True
        End If

        OldValue = IsASICError
        IsASICError = comHeadStatus.IsASICError
        If IsASICError <> OldValue Then
            IsChanged = True
        End If


        Return IsChanged
    End Function

    ''' <summary>
    ''' The public entry point for a status request. ReaderStatusChanged and FormatMyPanel are
    ''' raised only when ChangeAndCheckSettings reports a change, and the same result is returned to
    ''' the caller.
    ''' </summary>
    Public Function UpdateReaderStatus(ByVal comHeadStatus As Commands.CComHeadStatusRequest) As Boolean
        Dim isChanged As Boolean = ChangeAndCheckSettings(comHeadStatus)

        If isChanged Then
            ' ReaderStatusChanged is raised before FormatMyPanel. Any alarm events have already
            ' fired inside ChangeAndCheckSettings.
            RaiseEvent ReaderStatusChanged(Me)
            RaiseEvent FormatMyPanel(Me)
        End If
        Return isChanged
    End Function

    ''' <summary>
    ''' Raises FormatMyPanel without checking for any change. The IsOnline setter relies on this
    ''' after an online state change.
    ''' </summary>
    Public Sub FormatPanel()
        RaiseEvent FormatMyPanel(Me)
    End Sub

    ''' <summary>
    ''' Builds a new reader with a fixed starting configuration. Each assignment goes through the
    ''' property setters below, so their Nothing guards and range checks apply. Any value above a
    ''' setter's limit would be dropped silently.
    ''' </summary>
    Public Shared Function DefaultReader() As CReader
        Dim theReader As New CReader
        With theReader
            .AdminTagClearsDoorForced() = True
            .BuzzerOnTag() = True
            .Door1ForcedAlarmTime() = 30
            .Door1HoldOffTime() = 10
            .Door1OpenAlarmTime() = 30
            .Door1OpenAllowedTime() = 10
            .Door1OpenPreWarnTime() = 15
            .EnableDoorSense() = False
            ' FRX is stored as its Byte value; the FRXFirePanic setter accepts only 0 to 3.
            .FRXFirePanic() = FRXFirePanicEnum.FRX
            .LockOnOpen() = False
            .LowVoltageAlarmLevel() = 98
            .OnDoor1ForcedExternalAlarm() = True
            .OnDoor1ForcedLocalAlarm() = True
            .OnDoor1OpenExternalAlarm() = True
            .OnDoor1OpenLocalAlarm() = True
            .OnFireAlarmExternalAlarm() = True
            .OnFireAlarmLocalAlarm() = True
            .OnFireAlarmOpenDoor() = True
            .OnPanicExternalAlarm() = True
            .OnPanicLocalAlarm() = True
            .Relay1Time() = 3
            .SmartSwitchOnAlarmLine() = False
            .SmartSwitchOnCHDLine() = False
        End With
        Return theReader
    End Function


    ''' <summary>
    ''' Returns False when the backing member is Nothing. The setter's side effects run only when
    ''' SetValue returns True.
    ''' </summary>
    Public Overridable Property IsOnline(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        '''<summary>Is the Reader online </summary>
        Get
            If _IsOnline Is Nothing Then Return False
            Return _IsOnline.GetValue
        End Get
        Set(ByVal Value As Boolean)
            If _IsOnline Is Nothing Then Exit Property
            If _IsOnline.SetValue(Value, ChangeSource) Then
                ' The timer is enabled only when going online with UseOfflineTimer set; going
                ' offline always disables it. And here is a Boolean logical And of the two values.
                OfflineTimer.Enabled = (Value And Me.UseOfflineTimer)
                If Value Then
                    RaiseEvent ReaderComingOnline(Me)
                Else
                    ' When the reader goes offline, these three flags are reset, because
                    ' ChangeAndCheckSettings would otherwise leave them at their last reported
                    ' values.
                    Me.IsRelay1Activated() = False
                    Me.IsEEPROMWriting() = False
                    Me.IsFindMeActivated() = False
                    RaiseEvent ReaderGoingOffline(Me)
                End If
                ' The panel is reformatted after either transition, once the matching event has
                ' been raised.
                FormatPanel()
            End If
            ' This runs on every set of True while UseOfflineTimer is on, even when SetValue
            ' reported no change. Repeated IsOnline = True therefore restarts the timer each time.
            If (Value And Me.UseOfflineTimer) Then OfflineTimer.Restart()
        End Set
    End Property


#Region " Simple Properties "

    ''' <summary>
    ''' The Full Reader Name in the normal format of "Reader* (#)", where '#' is the headnumber. If the name of the Reader is set to the default of "Reader ", then the full name is just "Reader #" (eg. "Reader 1").
    ''' </summary>
    ReadOnly Property FullReaderName(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
        Get
            ' Example: with HeadNumber 3, a name that reads "Reader 3" is returned as is, while
            ' "Lobby" becomes "Lobby (3)". The comparison uses the ReaderName getter, which may
            ' already have appended the head number.
            If Me.ReaderName = "Reader " & Me.HeadNumber Then
                Return Me.ReaderName
            End If
            Return Me.ReaderName & " (" & Me.HeadNumber & ")"
        End Get
    End Property

    Public Overridable Property ReaderName(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            ' Returns DefaultName when there is no backing member. When the stored name equals
            ' DefaultName, a space and the head number are appended, so head 5 gives DefaultName
            ' followed by " 5".
            If _ReaderName Is Nothing Then Return DefaultName
            If _ReaderName.GetValue = DefaultName Then Return _ReaderName.GetValue & " " & Me.HeadNumber
            Return _ReaderName.GetValue
        End Get
        Set(ByVal Value As String)
            If _ReaderName Is Nothing Then Exit Property
            _ReaderName.SetValue(Value, ChangeSource)
        End Set
    End Property

#End Region ' Simple Properties

#Region " Dynamic Properties "


    ''' <summary>
    ''' The literal "&lt;null&gt;" is treated like a missing member, so both fall back to "Primary
    ''' Channel". The attributes control how the property appears in a property grid.
    ''' </summary>
    <Browsable(True)> _
    <CategoryAttribute("Reader")> _
    <DisplayName("Channel Name")> _
    Public Overridable Property Channel1Name(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            If Not _Channel1Name Is Nothing AndAlso _Channel1Name.GetValue <> "<null>" Then Return _Channel1Name.GetValue
            Return "Primary Channel"
        End Get
        Set(ByVal Value As String)
            If _Channel1Name Is Nothing Then Exit Property
            _Channel1Name.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property ID(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer

        '''<summary>The identity field in the database (the Primary Key) - <CODE>Integer</CODE></summary>
        Get
            ' Return Nothing on an Integer property gives 0. The Byte, Boolean and enum getters
            ' below likewise give 0 or False.
            If _ID Is Nothing Then Return Nothing
            Return _ID.GetValue
        End Get
        Set(ByVal Value As Integer)
            If _ID Is Nothing Then Exit Property
            _ID.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property HeadNumber(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte

        '''<summary>The identity field scoped to the its controller - <CODE>Byte</CODE></summary>
        Get
            If _HeadNumber Is Nothing Then Return Nothing
            Return _HeadNumber.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _HeadNumber Is Nothing Then Exit Property
            ' A Byte can never be below 0, so only the upper bound matters. Values 0 to 31 are
            ' stored as given. Any other value is stored as 1 instead of being rejected, so
            ' setting 40 stores 1.
            If Value >= 0 And Value <= 31 Then
                _HeadNumber.SetValue(Value, ChangeSource)
            Else
                _HeadNumber.SetValue(1, ChangeSource)
            End If
        End Set
    End Property

    Public Property Description(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
        '''<summary>The description of the reader. - <CODE>String</CODE></summary>
        Get
            If _Description Is Nothing Then Return Nothing
            Return _Description.GetValue
        End Get
        Set(ByVal Value As String)
            If _Description Is Nothing Then Exit Property
            _Description.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property AreaFromIDDoor1(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        '''<summary>The AreaFromID - Foreign key to <see cref="CArea"/> for Door1</summary>
        Get
            If _AreaFromIDDoor1 Is Nothing Then Return Nothing
            Return _AreaFromIDDoor1.GetValue
        End Get
        Set(ByVal Value As Integer)
            If _AreaFromIDDoor1 Is Nothing Then Exit Property
            _AreaFromIDDoor1.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property AreaToIDDoor1(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        '''<summary>The AreaToID - Foreign key to <see cref="CArea"/> for Door1</summary>
        Get
            If _AreaToIDDoor1 Is Nothing Then Return Nothing
            Return _AreaToIDDoor1.GetValue
        End Get
        Set(ByVal Value As Integer)
            If _AreaToIDDoor1 Is Nothing Then Exit Property
            _AreaToIDDoor1.SetValue(Value, ChangeSource)
        End Set
    End Property


    Public Property Relay1Time(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time to activate the relay on access (x10 MSecs)</summary>
        Get
            If _Relay1Time Is Nothing Then Return Nothing
            Return _Relay1Time.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Relay1Time Is Nothing Then Exit Property
            ' Unlike HeadNumber, an out-of-range value is ignored and the previous value is kept.
            ' The upper limit comes from Relay1TimeDefaults.HighValue.
            If Value >= 0 And Value <= Relay1TimeDefaults.HighValue Then
                _Relay1Time.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property


    Public Property Door1OpenAllowedTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time after relay has gone off that the door can be open before alarm is given<BR></BR>Range: 0 to 250 Secs</summary>
        '''<remarks>Interval length is 3.3 secs. A reading of 11 will actually be 36.9 secs
        ''' Delay time for door open. Lock is forced shut after this delay time beyond
        ''' the door lock time.<BR></BR>(x3.3 secs)</remarks>
        Get
            If _Door1OpenAllowedTime Is Nothing Then Return Nothing
            Return _Door1OpenAllowedTime.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Door1OpenAllowedTime Is Nothing Then Exit Property
            ' Same reject-on-out-of-range rule as Relay1Time, with the limit taken from
            ' Door1OpenAllowedTimeDefaults.HighValue.
            If Value >= 0 And Value <= Door1OpenAllowedTimeDefaults.HighValue Then
                _Door1OpenAllowedTime.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property Door1HoldOffTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time after door has closed that the user is prevented from swiping the tag again, making it an anti-passback feature<BR></BR>Range: 0 to 250 Secs</summary>
        Get
            If _Door1HoldOffTime Is Nothing Then Return Nothing
            Return _Door1HoldOffTime.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Door1HoldOffTime Is Nothing Then Exit Property
            ' The value is stored only when it is within Door1HoldOffTimeDefaults.HighValue; a
            ' larger value leaves the stored time unchanged.
            If Value >= 0 And Value <= Door1HoldOffTimeDefaults.HighValue Then
                _Door1HoldOffTime.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property Door1OpenPreWarnTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time before door left open alarm is activated</summary>
        Get
            If _Door1OpenPreWarnTime Is Nothing Then Return Nothing
            Return _Door1OpenPreWarnTime.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Door1OpenPreWarnTime Is Nothing Then Exit Property
            ' The limit is Door1OpenPreWarnTimeDefaults.HighValue; DefaultReader sets 15, which
            ' must be within it to be stored.
            If Value >= 0 And Value <= Door1OpenPreWarnTimeDefaults.HighValue Then
                _Door1OpenPreWarnTime.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property Door1OpenAlarmTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time before door left open alarm is activated</summary>
        '''<remarks>This value from reader must be multiplied by the TimeIntervallength</remarks>
        Get
            If _Door1OpenAlarmTime Is Nothing Then Return Nothing
            Return _Door1OpenAlarmTime.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Door1OpenAlarmTime Is Nothing Then Exit Property
            ' The limit is Door1OpenAlarmTimeDefaults.HighValue; values over it are dropped
            ' without notice.
            If Value >= 0 And Value <= Door1OpenAlarmTimeDefaults.HighValue Then
                _Door1OpenAlarmTime.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property Door1ForcedAlarmTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
        '''<summary>Time before door forced alarm is activated</summary>
        Get
            If _Door1ForcedAlarmTime Is Nothing Then Return Nothing
            Return _Door1ForcedAlarmTime.GetValue
        End Get
        Set(ByVal Value As Byte)
            If _Door1ForcedAlarmTime Is Nothing Then Exit Property
            ' The limit is Door1ForcedAlarmTimeDefaults.HighValue; DefaultReader's 30 is stored
            ' only if it is within that limit.
            If Value >= 0 And Value <= Door1ForcedAlarmTimeDefaults.HighValue Then
                _Door1ForcedAlarmTime.SetValue(Value, ChangeSource)
            End If
        End Set
    End Property

    Public Property BuzzerOnTag(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        '''<summary>When Set, only relay moves with access status, when reset, both buzzer and relay move with access status</summary>
        Get
            If _BuzzerOnTag Is Nothing Then Return Nothing
            Return _BuzzerOnTag.GetValue
        End Get
        Set(ByVal Value As Boolean)
            If _BuzzerOnTag Is Nothing Then Exit Property
            ' Booleans need no range check; the value is written whenever the backing member
            ' exists.
            _BuzzerOnTag.SetValue(Value, ChangeSource)
        End Set
    End Property


    Public Property FRXFirePanic(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As CReader.FRXFirePanicEnum
        Get
            If _FRXFirePanic Is Nothing Then Return Nothing
            ' The stored Byte is converted back to the enum. A missing member gives enum value 0.
            Return CType(_FRXFirePanic.GetValue, CReader.FRXFirePanicEnum)
        End Get
        Set(ByVal Value As CReader.FRXFirePanicEnum)
            If _FRXFirePanic Is Nothing Then Exit Property
            ' Only numeric enum values 0 to 3 are stored, as a Byte; anything else is ignored.
            If Value >= 0 And Value <= 3 Then
                _FRXFirePanic.SetValue(CByte(Value), ChangeSource)
            End If
        End Set
    End Property

    Public Property OnFireAlarmOpenDoor(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        '''<summary>Open Door in the event of a Fire Alarm</summary>
        Get
            If _OnFireAlarmOpenDoor Is Nothing Then Return Nothing
            Return _OnFireAlarmOpenDoor.GetValue
        End Get
        Set(ByVal Value As Boolean)
            If _OnFireAlarmOpenDoor Is Nothing Then Exit Property
            ' A plain Boolean pass-through; DefaultReader sets it to True.
            _OnFireAlarmOpenDoor.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property SmartSwitchOnCHDLine(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        '''<summary>Activate Smart Switch on alarm line if CHD open</summary>
        Get
            If _SmartSwitchOnCHDLine Is Nothing Then Return Nothing
            Return _SmartSwitchOnCHDLine.GetValue
        End Get
        Set(ByVal Value As Boolean)
            If _SmartSwitchOnCHDLine Is Nothing Then Exit Property
            ' The same Nothing-guarded Boolean pass-through; DefaultReader sets it to False.
            _SmartSwitchOnCHDLine.SetValue(Value, ChangeSource)
        End Set
    End Property

    Public Property SmartSwitchOnAlarmLine(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        '''<summary>Activate Smart Switch on CHD line if alarm line goes high</summary>
        Get
            If _SmartSwitchOnAlarmLine Is Nothing Then Return Nothing
            Return _SmartSwitchOnAlarmLine.GetValue
        End Get
        Set(ByVal Value As Boolean)
            If _SmartSwitchOnAlarmLine Is Nothing Then Exit Property
            ' The same Nothing-guarded Boolean pass-through as SmartSwitchOnCHDLine; DefaultReader
            ' also sets it to False.
            _SmartSwitchOnAlarmLine.SetValue(Value, ChangeSource)
        End Set
    End Property


#End Region ' Dynamic Properties

End Class
