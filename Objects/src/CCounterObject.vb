' Holds one named counter with its current and previous integer values, each kept in a thread-safe
' wrapper, and turns any wrapper's sync notification into a record-level event. Values are written
' through properties that pass their optional ChangeSource on to the wrapper. Serialization stores
' the three plain values by key and rebuilds fresh wrappers from them.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class CCounterObject
    Implements ISerializable

    Public Enum CounterObjectDefaults
        LowValue = 1
        HighValue = 4
    End Enum

    Public Event RecordChangedSyncToController()
    Public Event RecordChangedSyncToDatabase()

    ''' <summary>
    ''' Declared WithEvents so the handlers below follow whatever instance the field holds. The
    ''' deserialization constructor replaces all three instances, and the handlers are rewired to
    ''' the new ones automatically.
    ''' </summary>
    Public WithEvents _CurrentValue As New CThreadSafeInteger
    Public WithEvents _PreviousValue As New CThreadSafeInteger
    Public WithEvents _CounterName As New CThreadSafeString

    Public Sub New(ByVal CounterName As String)
        Me._CounterName.SetValue(CounterName, CThreadSafeMember.ChangeSourceEnum.NotSet)
    End Sub

    ''' <summary>
    ''' Keys read here must match the ones written in GetObjectData. Lookup is by name, so the order
    ''' of the two lists does not matter.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me._CounterName = New CThreadSafeString(CType(info.GetValue("CounterName", GetType([String])), [String]))
        Me._PreviousValue = New CThreadSafeInteger(CType(info.GetValue("PreviousValue", GetType(Integer)), [Int32]))
        Me._CurrentValue = New CThreadSafeInteger(CType(info.GetValue("CurrentValue", GetType(Integer)), [Int32]))
    End Sub
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("CurrentValue", Me.CurrentValue, GetType(Integer))
        info.AddValue("PreviousValue", Me.PreviousValue, GetType(Integer))
        info.AddValue("CounterName", Me.CounterName, GetType(String))
    End Sub

    ''' <summary>
    ''' The getter ignores ChangeSource. Only the setter passes it to the wrapper, and it defaults
    ''' to NotSet.
    ''' </summary>
    Public Property PreviousValue(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return (Me._PreviousValue.GetValue)
        End Get
        Set(ByVal value As Integer)
            Me._PreviousValue.SetValue(value, ChangeSource)
        End Set
    End Property
    Public Property CurrentValue(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
        Get
            Return (Me._CurrentValue.GetValue)
        End Get
        Set(ByVal Value As Integer)
            Me._CurrentValue.SetValue(Value, ChangeSource)
        End Set
    End Property
    Public Property CounterName(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
        Get
            Return (Me._CounterName.GetValue)
        End Get
        Set(ByVal Value As String)
            Me._CounterName.SetValue(Value, ChangeSource)
        End Set
    End Property

    ''' <summary>
    ''' All three members feed one parameterless event, so a listener learns that the record changed
    ''' but not which field changed.
    ''' </summary>
    Private Sub subSyncToController() Handles _CurrentValue.SyncToController, _CounterName.SyncToController, _PreviousValue.SyncToController
        RaiseEvent RecordChangedSyncToController()
    End Sub
    Private Sub subSyncToDatabase() Handles _CurrentValue.SyncToDatabase, _CounterName.SyncToDatabase, _PreviousValue.SyncToDatabase
        RaiseEvent RecordChangedSyncToDatabase()
    End Sub

End Class
