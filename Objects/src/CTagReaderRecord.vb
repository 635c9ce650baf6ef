Imports DatabaseManager
Imports System.Runtime.Serialization

''' <summary>
''' Holds one tag's settings for one reader. Each value sits in a thread-safe wrapper, but
''' serialization writes only the plain values (GetObjectData) and rebuilds the wrappers when read
''' back.
''' </summary>
<Serializable()>
Public Class CTagReaderRecord
    Implements ISerializable

    ''' <summary>
    ''' These values are what _APBUpDown stores, and GetAPBUpDownString maps them to "U" and "D".
    ''' </summary>
    Public Enum UpDownEnum As Integer
        Up = 1
        Down = -1
    End Enum

    ''' <summary>
    ''' These values are what _APBStructuredFreefall stores, and GetAPBStructuredFreefallString maps
    ''' them to "F" and "S".
    ''' </summary>
    Public Enum StructuredFreeFallEnum As Integer
        FreeFall = 0
        Structured = 1
    End Enum
    Public Enum TagReaderNodes
        Access_Allowed
        APB_Enabled
        APB_Level
        APB_Up_Down
        APB_Structured_Freefall
        Limited_Uses_Enabled
        Limited_Uses_Counter
        Offline_Association
        Time_Lock_Enabled
        Time_Lock_Time
        Controller_Relay
        Time_Barring_Enabled
        Timed_APB_Enabled
        Timed_APB_Time
        Time_Periods
    End Enum


    'Private member that stores if access is allowed to that user
    Private WithEvents _AccessAllowed As New CThreadSafeBoolean
    'Private member that stores the Limited Uses counter of that user
    Private WithEvents _LimitedUsesCounter As New CThreadSafeInteger
    'Private member that stores the APB level of that user
    Private WithEvents _APBLevel As New CThreadSafeInteger
    'Private member that stores if APB is enabled to that user
    Private WithEvents _APBEnabled As New CThreadSafeBoolean

    'Private member that stores if Limited Uses is enabled to that user
    Private WithEvents _LimitedUsesEnabled As New CThreadSafeBoolean
    'Private member that stores the APB direction of that user
    Private WithEvents _APBUpDown As New CThreadSafeInteger
    'Private member that stores if APB is structured or freefall for that user
    Private WithEvents _APBStructuredFreefall As New CThreadSafeInteger
    'Private member that stores the controller relay to which this reader is vonnected to 
    Private WithEvents _Relay As New CThreadSafeInteger
    'Private member that stores the Controllers Offline Association
    Private WithEvents _OfflineAssociation As New CThreadSafeBoolean
    'Private member that stores if Timed APB User Access is enabled
    Private WithEvents _TimedAPBEnabled As New CThreadSafeBoolean
    'Private member that stores the time the Timed APB is applied to the user
    Private WithEvents _TimedAPBTime As New CThreadSafeDate
    'Private member that stores if Time Lock Access is enabled
    Private WithEvents _TimeLockEnabled As New CThreadSafeBoolean
    'Private member that stores the absolute time the Time Lock was applied to the user 
    Private WithEvents _TimeLockTime As New CThreadSafeDate
    'Private member that stores the last Successful transaction time
    Private WithEvents _LastSuccessfulTransactionTime As New CThreadSafeDate
    'Private member for the head number that this TagReaderRecord is linked too
    Private WithEvents _HeadNumber As New CThreadSafeInteger
    'Private member for the Tag Number to which this record is linked to
    Private WithEvents _TagNumber As New CThreadSafeLong
    'Private member that stores the time periods in which a particular time is permitted access
    Private WithEvents _TimePeriods As CTagReaderTimePeriodsArrayList
    'Private member that stores if the timeBarring is enabled
    Private WithEvents _TimeBarringEnabled As New CThreadSafeBoolean


    'TagReader Record changed event used to disable or enable the buttons in the UI
    Public Event RecordChangedSyncToDB()
    'TagReader Record changed event used to disable or enable the buttons in the UI
    Public Event RecordChangedSyncToController()

    ''' <summary>
    ''' The tag number is not in this list, so changing it raises no RecordChangedSyncToController
    ''' from this record. The same holds for the database handler below.
    ''' </summary>
    Private Sub subSyncToController() Handles _AccessAllowed.SyncToController, _APBEnabled.SyncToController, _APBLevel.SyncToController, _APBStructuredFreefall.SyncToController, _APBUpDown.SyncToController, _LastSuccessfulTransactionTime.SyncToController, _LimitedUsesCounter.SyncToController, _LimitedUsesEnabled.SyncToController, _Relay.SyncToController, _TimeLockEnabled.SyncToController, _TimeLockTime.SyncToController, _HeadNumber.SyncToController, _TimeBarringEnabled.SyncToController, _OfflineAssociation.SyncToController, _TimedAPBEnabled.SyncToController, _TimedAPBTime.SyncToController
        RaiseEvent RecordChangedSyncToController()
    End Sub

    Private Sub subSyncToDatabase() Handles _AccessAllowed.SyncToDatabase, _APBEnabled.SyncToDatabase, _APBLevel.SyncToDatabase, _APBStructuredFreefall.SyncToDatabase, _APBUpDown.SyncToDatabase, _LastSuccessfulTransactionTime.SyncToDatabase, _LimitedUsesCounter.SyncToDatabase, _LimitedUsesEnabled.SyncToDatabase, _Relay.SyncToDatabase, _TimeLockEnabled.SyncToDatabase, _TimeLockTime.SyncToDatabase, _HeadNumber.SyncToDatabase, _TimeBarringEnabled.SyncToDatabase, _OfflineAssociation.SyncToDatabase, _TimedAPBEnabled.SyncToDatabase, _TimedAPBTime.SyncToDatabase
        RaiseEvent RecordChangedSyncToDB()
    End Sub

    ''' <summary>
    ''' Time period changes are forwarded so listeners see one sync signal for the whole record.
    ''' </summary>
    Private Sub _TimePeriods_RecordChangedSyncToController() Handles _TimePeriods.RecordChangedSyncToController
        RaiseEvent RecordChangedSyncToController()
    End Sub

    Private Sub _TimePeriods_RecordChangedSyncToDB() Handles _TimePeriods.RecordChangedSyncToDB
        RaiseEvent RecordChangedSyncToDB()
    End Sub

#Region " Constructors & Sub-Constructors "

    Public Sub New(ByVal TagNumber As Long, ByVal HeadNumber As Integer, Optional ByVal LoadFromDatabase As Boolean = True)
        MyBase.New()

        ' The tag number has no public setter. It is assigned only here and in the deserialization
        ' constructor.
        _TagNumber.SetValue(TagNumber, CThreadSafeMember.ChangeSourceEnum.NotSet)
        Me.HeadNumber = HeadNumber
        ' Relay 1 is the starting value until a database record supplies ControllerRelay.
        Relay = 1
        ' The list receives the tag and head numbers at creation. Setting HeadNumber later does
        ' not pass the new number to it here.
        _TimePeriods = New CTagReaderTimePeriodsArrayList(TagNumber, HeadNumber, LoadFromDatabase)


    End Sub
    ''' <summary>
    ''' Every key read here must match a key written in GetObjectData. SerializationInfo.GetValue
    ''' throws SerializationException for a missing key, so data saved before a key was added will
    ''' not load. Assigning a WithEvents field moves its Handles wiring to the new instance, so sync
    ''' events keep working after deserialization.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        'read in the object using the name corresponding to the variables
        _AccessAllowed = New CThreadSafeBoolean(info.GetValue("AccessAllowed", GetType(Boolean)))
        _LimitedUsesCounter = New CThreadSafeInteger(info.GetValue("LimitedUsesCounter", GetType(Integer)))
        _APBLevel = New CThreadSafeInteger(info.GetValue("APBLevel", GetType(Integer)))
        _APBEnabled = New CThreadSafeBoolean(info.GetValue("APBEnabled", GetType(Boolean)))
        _LimitedUsesEnabled = New CThreadSafeBoolean(info.GetValue("LimitedUsesEnabled", GetType(Boolean)))
        _APBUpDown = New CThreadSafeInteger(info.GetValue("APBUpDown", GetType(Integer)))
        _APBStructuredFreefall = New CThreadSafeInteger(info.GetValue("APBStructuredFreefall", GetType(Integer)))
        _Relay = New CThreadSafeInteger(info.GetValue("Relay", GetType(Integer)))
        _OfflineAssociation = New CThreadSafeBoolean(info.GetValue("OfflineAssociation", GetType(Boolean)))
        _TimedAPBEnabled = New CThreadSafeBoolean(info.GetValue("TimedAPBEnabled", GetType(Boolean)))
        _TimedAPBTime = New CThreadSafeDate(info.GetValue("TimedAPBTime", GetType(DateTime)))
        _TimeLockEnabled = New CThreadSafeBoolean(info.GetValue("TimeLockEnabled", GetType(Boolean)))
        _TimeLockTime = New CThreadSafeDate(info.GetValue("TimeLockTime", GetType(DateTime)))
        _LastSuccessfulTransactionTime = New CThreadSafeDate(info.GetValue("LastSuccessfulTransactionTime", GetType(DateTime)))
        _HeadNumber = New CThreadSafeInteger(info.GetValue("HeadNumber", GetType(Integer)))
        _TagNumber = New CThreadSafeLong(info.GetValue("TagNumber", GetType(Long)))
        ' The time period list is stored as an object graph, not as a plain value like the other
        ' fields.
        _TimePeriods = DirectCast(info.GetValue("TimePeriods", GetType(CTagReaderTimePeriodsArrayList)), CTagReaderTimePeriodsArrayList)
        _TimeBarringEnabled = New CThreadSafeBoolean(info.GetValue("TimeBarringEnabled", GetType(Boolean)))

    End Sub
    ''' <summary>
    ''' Keep these keys in step with the deserialization constructor. Renaming one on only one side
    ''' breaks reading back saved data.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("AccessAllowed", _AccessAllowed.GetValue)
        info.AddValue("LimitedUsesCounter", _LimitedUsesCounter.GetValue)
        info.AddValue("APBLevel", _APBLevel.GetValue)
        info.AddValue("APBEnabled", _APBEnabled.GetValue)
        info.AddValue("LimitedUsesEnabled", _LimitedUsesEnabled.GetValue)
        info.AddValue("APBUpDown", _APBUpDown.GetValue)
        info.AddValue("APBStructuredFreefall", _APBStructuredFreefall.GetValue)
        info.AddValue("Relay", _Relay.GetValue)
        info.AddValue("OfflineAssociation", _OfflineAssociation.GetValue)
        info.AddValue("TimedAPBEnabled", _TimedAPBEnabled.GetValue)
        info.AddValue("TimedAPBTime", _TimedAPBTime.GetValue)
        info.AddValue("TimeLockEnabled", _TimeLockEnabled.GetValue)
        info.AddValue("TimeLockTime", _TimeLockTime.GetValue)
        info.AddValue("LastSuccessfulTransactionTime", _LastSuccessfulTransactionTime.GetValue)
        info.AddValue("HeadNumber", _HeadNumber.GetValue)
        info.AddValue("TagNumber", _TagNumber.GetValue)
        info.AddValue("TimePeriods", _TimePeriods)
        info.AddValue("TimeBarringEnabled", _TimeBarringEnabled.GetValue)
    End Sub

    Public Sub New(ByVal rsRecordSet As DatabaseManager.CRecordSet, ChangeSource As CThreadSafeMember.ChangeSourceEnum)
        ' LoadFromDatabase keeps its default of True, so the time periods are loaded for this tag
        ' and reader.
        Me.New(CLng(rsRecordSet.FieldValue("TagNo")), CInt(rsRecordSet.FieldValue("ReaderID")))

        ' A conversion failure, such as CDate on a DBNull field, leaves the constructor by
        ' exception, so no partly filled record reaches the caller.
        Try

            AllowAccess(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("Access"))
            LimitedUsesCounter(ChangeSource) = CInt(rsRecordSet.FieldValue("LimitedUsesCounter"))
            APBLevel(ChangeSource) = CInt(rsRecordSet.FieldValue("APBLevel"))
            APBEnabled(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("APBEnabled"))
            LimitedUsesEnabled(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("LimitedUsesEnabled"))
            ' The field is passed uncast so the APBUpDown setter can dispatch on its runtime type:
            ' a character code, or a number.
            APBUpDown(ChangeSource) = rsRecordSet.FieldValue("APBInOut")
            APBStructuredFreefall(ChangeSource) = rsRecordSet.FieldValue("APBStructuredFreefall")
            Relay(ChangeSource) = CInt(rsRecordSet.FieldValue("ControllerRelay"))
            OfflineAssociation(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("OfflineAssociation"))
            TimedAPBEnabled(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("TimedAPBEnabled"))
            TimedAPBTime(ChangeSource) = CDate(rsRecordSet.FieldValue("TimedAPBTime"))
            TimeLockEnabled(ChangeSource) = CObject.BoolCharConversion(rsRecordSet.FieldValue("TimeLockEnabled"))
            TimeLockTime(ChangeSource) = CDate(rsRecordSet.FieldValue("TimeLockTime"))
            LastSuccessfulTransactionTime(ChangeSource) = CDate(rsRecordSet.FieldValue("LastTransactionTime"))
            ' ReaderID was already applied through the constructor call with NotSet. Here it is
            ' applied again with the caller's ChangeSource.
            HeadNumber(ChangeSource) = CInt(rsRecordSet.FieldValue("ReaderID"))
            ' This passes the literal 0 as the change source, not the ChangeSource argument used
            ' for every other field.
            TimeBarringEnabled(0) = CObject.BoolCharConversion(rsRecordSet.FieldValue("TimeBarringEnabled"))


        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

#Region " Class Properties "

    'Tag number linked to this Tag Reader Record
    Public ReadOnly Property TagNumber() As Long
        Get
            Return _TagNumber.GetValue
        End Get
    End Property
    'UpdateTimePeriods updates the given time periods with the new time periods
    Public Function UpdateTimePeriods(newTimePeriods As CTagReaderTimePeriodsArrayList, Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither) As Boolean
        ' Returns False without calling Update when there is no time period list. Otherwise it
        ' returns Update's result.
        Return If(_TimePeriods IsNot Nothing AndAlso _TimePeriods.Update(newTimePeriods, ChangeSource), True, False)
    End Function
    Public Function UpdateTimePeriods(newTimePeriods As ArrayList, Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither) As Boolean
        Return If(_TimePeriods IsNot Nothing AndAlso _TimePeriods.Update(newTimePeriods, ChangeSource), True, False)
    End Function
    'Returns the time periods record
    Default Public Property TimePeriods(ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum) As CTagReaderTimePeriodsArrayList
        Get
            Return _TimePeriods
        End Get
        Protected Friend Set(value As CTagReaderTimePeriodsArrayList)
            ' Assigning the WithEvents field moves the time period Handles wiring to the new list
            ' and detaches the old one.
            _TimePeriods = value
        End Set
    End Property
    'TimeBarring 
    Public Property TimeBarringEnabled(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _TimeBarringEnabled.GetValue

        End Get
        Set(ByVal Value As Boolean)
            _TimeBarringEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property
    'Head Number that this Tag Reader Record is linked too
    Public Property HeadNumber(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return _HeadNumber.GetValue

        End Get
        Set(ByVal Value As Integer)
            _HeadNumber.SetValue(Value, ChangeSource)
        End Set
    End Property
    'AllowAccess determines if access is granted based on the conditions set in the Tag Reader Record. 
    Public Property AllowAccess(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _AccessAllowed.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _AccessAllowed.SetValue(Value, ChangeSource)
        End Set
    End Property
    'Property that stores the true state of offline association 
    Public Property OfflineAssociation(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _OfflineAssociation.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _OfflineAssociation.SetValue(Value, ChangeSource)
        End Set
    End Property
    'Ccontroller Relay
    Public Property Relay(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return _Relay.GetValue
        End Get
        Set(ByVal Value As Integer)
            _Relay.SetValue(Value, ChangeSource)
        End Set
    End Property
    'APBLevel gets and sets the current level that is assigned 
    Public Property APBLevel(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return _APBLevel.GetValue
        End Get
        Set(ByVal Value As Integer)
            _APBLevel.SetValue(Value, ChangeSource)
        End Set
    End Property
    'APBEnabled gets and sets whether APB is enabled             
    Public Property APBEnabled(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _APBEnabled.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _APBEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property
    'TimeSinceLastSuccessfulTransaction calculates the time difference between the saved time and the current time
    Public Function TimeSinceLastSuccessfulTransaction() As TimeSpan
        ' Now is local time. A last transaction time later than now gives a negative span. For
        ' example, a last success at 10:00 and now at 10:05 gives 5 minutes.
        Dim compareDate As DateTime = Now

        Return compareDate.Subtract(LastSuccessfulTransactionTime(CThreadSafeMember.ChangeSourceEnum.NotSet))
    End Function
    'LastSuccessfulTransactionTime gets and sets the last successful Transaction Time 
    Public Property LastSuccessfulTransactionTime(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DateTime
        Get
            Return _LastSuccessfulTransactionTime.GetValue
        End Get
        Set(ByVal Value As DateTime)
            _LastSuccessfulTransactionTime.SetValue(Value, ChangeSource)
        End Set
    End Property
    'LimitedUsesCounter gets and sets the current amount of Usages that the user has left before the system is disabled
    Public Property LimitedUsesCounter(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return _LimitedUsesCounter.GetValue
        End Get
        Set(ByVal Value As Integer)
            'we should never be in a situation where the user has more than 4 consecutive uses, so if this happens we assign a common fixture
            If Value >= 0 And Value <= 4 Then
                _LimitedUsesCounter.SetValue(Value, ChangeSource)
            Else
                _LimitedUsesCounter.SetValue(0, ChangeSource)
            End If
        End Set
    End Property
    'LimitedUsesEnabled gets and sets whether Limited Uses is enabled for the user 
    Public Property LimitedUsesEnabled(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _LimitedUsesEnabled.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _LimitedUsesEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property

    ''' <summary>
    ''' Only 1 and -1 map to "U" and "D". Any other stored value gives an empty string.
    ''' </summary>
    Public ReadOnly Property GetAPBUpDownString() As String
        Get
            Select Case _APBUpDown.GetValue
                Case UpDownEnum.Down
                    Return "D"
                Case UpDownEnum.Up
                    Return "U"
                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property
    'APBUpDown gets and sets the current direction that is assigned             
    Public Property APBUpDown(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Object
        Get
            'Enumerations to use numbers a minus 1 or plus 1 as if it was a string
            Return _APBUpDown.GetValue
        End Get
        Set(ByVal Value As Object)
            ' Accepted inputs are the enum, a String or Char, or an Integer, Long or Short. Any
            ' other type is ignored and leaves the previous value unchanged, with no SetValue
            ' call.
            If TypeOf Value Is UpDownEnum Then
                _APBUpDown.SetValue(CInt(Value), ChangeSource)
            ElseIf TypeOf Value Is String Or TypeOf Value Is Char Then
                Select Case CStr(Value).ToUpper
                    ' The match is case-insensitive through ToUpper. "I" is treated like "U" and
                    ' "O" like "D", so database "APBInOut" values map onto Up or Down.
                    Case "U", "I"
                        _APBUpDown.SetValue(UpDownEnum.Up, ChangeSource)
                    Case "D", "O"
                        _APBUpDown.SetValue(UpDownEnum.Down, ChangeSource)
                End Select
            ElseIf TypeOf Value Is Integer OrElse TypeOf Value Is Long OrElse TypeOf Value Is Short Then
                ' Numbers are stored without range checking. For example, 5 is stored, and
                ' GetAPBUpDownString then returns an empty string. A Long outside the Integer
                ' range makes CInt throw OverflowException.
                _APBUpDown.SetValue(CInt(Value), ChangeSource)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Values other than 0 and 1 match no Case, so the property returns Nothing, not String.Empty
    ''' as GetAPBUpDownString does. Callers must handle Nothing.
    ''' </summary>
    Public ReadOnly Property GetAPBStructuredFreefallString() As String
        Get
            Select Case _APBStructuredFreefall.GetValue
                Case StructuredFreeFallEnum.FreeFall
                    Return "F"
                Case StructuredFreeFallEnum.Structured
                    Return "S"
            End Select
        End Get
    End Property
    'APBStructuredFreefall gets and sets the current structured or freefall mode that is assigned             
    Public Property APBStructuredFreefall(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Object
        Get
            Return _APBStructuredFreefall.GetValue
        End Get
        Set(ByVal Value As Object)
            ' Only "S" and "F" are recognized as strings. Other strings, and types not listed
            ' here, leave the value unchanged.
            If TypeOf Value Is StructuredFreeFallEnum Then
                _APBStructuredFreefall.SetValue(CInt(Value), ChangeSource)
            ElseIf TypeOf Value Is String OrElse TypeOf Value Is Char Then
                Select Case CStr(Value).ToUpper
                    Case "S"
                        _APBStructuredFreefall.SetValue(StructuredFreeFallEnum.Structured, ChangeSource)
                    Case "F"
                        _APBStructuredFreefall.SetValue(StructuredFreeFallEnum.FreeFall, ChangeSource)
                End Select
            ElseIf TypeOf Value Is Integer OrElse TypeOf Value Is Long OrElse TypeOf Value Is Short Then
                ' Numbers are stored unchecked, as in APBUpDown.
                _APBStructuredFreefall.SetValue(CInt(Value), ChangeSource)
            End If
        End Set
    End Property
    'TimedAPBEnabled determines if the Timed APB is enabled 
    Public Property TimedAPBEnabled(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _TimedAPBEnabled.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _TimedAPBEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property
    'TimedAPBTime gets and sets the current Timed APB Date and Time 
    Public Property TimedAPBTime(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DateTime
        Get
            Return _TimedAPBTime.GetValue
        End Get
        Set(ByVal Value As DateTime)
            _TimedAPBTime.SetValue(Value, ChangeSource)
        End Set
    End Property
    'TimeLockEnabled determines if time lock is enabled for this user
    Public Property TimeLockEnabled(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
        Get
            Return _TimeLockEnabled.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _TimeLockEnabled.SetValue(Value, ChangeSource)
        End Set
    End Property
    'TimeLockTime gets and sets the absolute time after which time lock is enabled 
    Public Property TimeLockTime(Optional ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DateTime
        Get
            Return _TimeLockTime.GetValue
        End Get
        Set(ByVal Value As DateTime)
            _TimeLockTime.SetValue(Value, ChangeSource)
        End Set
    End Property

#End Region

End Class
