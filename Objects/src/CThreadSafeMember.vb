''' <summary>
''' Holds single values behind a ReaderWriterLock and, when a value changes, raises events telling
''' listeners which side must be brought up to date. Each derived class wraps one field. Its setter
''' takes the writer lock, compares, stores, and calls RaiseCorrectEvent with the caller's
''' ChangeSource while still holding the lock; its reader takes the reader lock and returns the
''' field. Locks are released in Finally blocks, and exceptions are written to an error file and
''' swallowed, so a failed call returns the type's default instead of throwing. A change from the
''' controller triggers SyncToDatabase, and one from the database triggers SyncToController.
''' </summary>
Public MustInherit Class CThreadSafeMember
    ''' <summary>
    ''' Tells a setter where a change came from, and so which sync event to raise. NotSet is the
    ''' default for every optional ChangeSource parameter and, like Neither, raises nothing.
    ''' </summary>
    Enum ChangeSourceEnum
        NotSet
        Controller
        Database
        Both
        Neither
    End Enum
    ''' <summary>
    ''' Both events carry no arguments, so a handler must read the new value back through GetValue.
    ''' </summary>
    Public Event SyncToDatabase()
    Public Event SyncToController()
    ''' <summary>
    ''' Created with each instance; every accessor below also recreates it if it has become Nothing
    ''' before acquiring it.
    ''' </summary>
    Protected _RWLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' A timeout of -1 makes ReaderWriterLock wait indefinitely, so acquisition blocks rather than
    ''' timing out.
    ''' </summary>
    Protected Const Timeout As Integer = -1
    ''' <summary>
    ''' Called by the setters while they still hold the writer lock, so handlers run inside the
    ''' lock. ReaderWriterLock is reentrant for its owning thread, so a handler on the same thread
    ''' may read or set the value, but other threads block until every handler returns.
    ''' </summary>
    Protected Sub RaiseCorrectEvent(ByVal ChangeSource As ChangeSourceEnum)
        Select Case ChangeSource
            ' Both raises SyncToController first and then SyncToDatabase, synchronously and in
            ' that order.
            Case ChangeSourceEnum.Both
                RaiseEvent SyncToController()
                RaiseEvent SyncToDatabase()
            ' The source side already has the value, so only the opposite side is signalled.
            Case ChangeSourceEnum.Controller
                RaiseEvent SyncToDatabase()
            Case ChangeSourceEnum.Database
                RaiseEvent SyncToController()
            ' NotSet has no case and, like Neither, falls through without raising anything.
            Case ChangeSourceEnum.Neither
        End Select
    End Sub
End Class


#Region "Simple Types"
''' <summary>
''' Thread-safe Integer holder that adds Increment and Decrement to the common SetValue and GetValue
''' pair.
''' </summary>
Public Class CThreadSafeInteger
    Inherits CThreadSafeMember
    Private _myInt As Integer
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As Integer)
        ' Runs the parameterless constructor first, so the base class field initializer creates
        ' the lock before the value is stored.
        Me.new
        _myInt = InitialValue
    End Sub
    ''' <summary>
    ''' Returns True only when the stored value actually changed. Setting 5 over 5 returns False and
    ''' raises no event, while setting 6 over 5 stores 6, raises the event for ChangeSource, and
    ''' returns True.
    ''' </summary>
    Function SetValue(ByVal NewValue As Integer, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' The comparison happens under the writer lock, so no other thread can change the
            ' value between the check and the store.
            If _myInt = NewValue Then
                Return False
            Else
                _myInt = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            ' Any failure, including one from acquiring the lock, is logged and swallowed, and the
            ' function then returns False, its default.
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            ' IsWriterLockHeld reports only for the current thread, so the lock is released only
            ' if this call actually acquired it.
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The Return inside Try captures the value before Finally releases the reader lock. If an
    ''' exception is caught, the property returns 0.
    ''' </summary>
    ReadOnly Property GetValue() As Integer
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myInt
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Unlike SetValue, this always raises the event and returns True on success, even when Amount
    ''' is 0. For example, Increment(3) on 5 stores 8 and returns True.
    ''' </summary>
    Function Increment(Optional ByVal Amount As Integer = 1, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' A negative Amount subtracts, so Increment(-2) on 5 leaves 3.
            _myInt += Amount
            RaiseCorrectEvent(ChangeSource)
            Return True
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Mirrors Increment: Decrement(4) on 10 stores 6, raises the event for ChangeSource and
    ''' returns True, with no check for a zero or negative Amount.
    ''' </summary>
    Function Decrement(Optional ByVal Amount As Integer = 1, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            _myInt -= Amount
            RaiseCorrectEvent(ChangeSource)
            Return True
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
End Class
''' <summary>
''' DateTime holder following the same lock, compare and event pattern as CThreadSafeInteger.
''' </summary>
Public Class CThreadSafeDate
    Inherits CThreadSafeMember
    Private _myDate As System.DateTime
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As System.DateTime)
        Me.new
        _myDate = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As System.DateTime, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' DateTime equality compares ticks only, so two values with the same ticks but
            ' different Kind count as equal and raise no event.
            If _myDate = NewValue Then
                Return False
            Else
                _myDate = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As System.DateTime
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myDate
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' TimeSpan holder following the same lock, compare and event pattern.
''' </summary>
Public Class CThreadSafeTimeSpan
    Inherits CThreadSafeMember
    Private _myTimeSpan As System.TimeSpan
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As System.TimeSpan)
        Me.new
        _myTimeSpan = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As System.TimeSpan, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' The shared TimeSpan.Equals compares ticks, so an equal duration returns False
            ' without raising an event.
            If System.TimeSpan.Equals(_myTimeSpan, NewValue) Then
                Return False
            Else
                _myTimeSpan = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As System.TimeSpan
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myTimeSpan
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' Boolean holder; unlike the numeric holders, its setter returns early when no lock exists.
''' </summary>
Public Class CThreadSafeBoolean
    Inherits CThreadSafeMember
    Private _myBool As Boolean
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As Boolean)
        Me.new
        _myBool = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As Boolean, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        ' When the lock field is Nothing, the function returns False, its default, without storing
        ' the value or raising an event.
        If _RWLock Is Nothing Then Exit Function
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            If _myBool = NewValue Then
                Return False
            Else
                _myBool = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As Boolean
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myBool
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' Holder for a Microsoft.VisualBasic.TriState value, with the same early return as the Boolean
''' setter.
''' </summary>
Public Class CThreadSafeTristate
    Inherits CThreadSafeMember
    Private _myTristate As Microsoft.VisualBasic.TriState

    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As Microsoft.VisualBasic.TriState)
        Me.new
        _myTristate = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As Microsoft.VisualBasic.TriState, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        ' As in the Boolean setter, a missing lock makes the call return False with nothing
        ' stored.
        If _RWLock Is Nothing Then Exit Function
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            If _myTristate = NewValue Then
                Return False
            Else
                _myTristate = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As Microsoft.VisualBasic.TriState
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myTristate
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' Long holder following the same lock, compare and event pattern as CThreadSafeInteger.
''' </summary>
Public Class CThreadSafeLong
    Inherits CThreadSafeMember
    Private _myLong As Long
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As Long)
        Me.new
        _myLong = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As Long, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            If _myLong = NewValue Then
                Return False
            Else
                _myLong = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As Long
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myLong
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' UInt32 holder following the same lock, compare and event pattern.
''' </summary>
Public Class CThreadSafeUInt32
    Inherits CThreadSafeMember
    Private _myUInt32 As UInt32
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As UInt32)
        Me.new
        _myUInt32 = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As UInt32, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' CompareTo returns 0 only for equal values, so this check is the equality test.
            If _myUInt32.CompareTo(NewValue) = 0 Then
                Return False
            Else
                _myUInt32 = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ReadOnly Property GetValue() As UInt32
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myUInt32
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' String holder whose setter is a Sub, so callers cannot tell whether a change occurred.
''' </summary>
Public Class CThreadSafeString
    Inherits CThreadSafeMember
    Private _myString As String
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As String)
        Me.new
        _myString = InitialValue
    End Sub
    ''' <summary>
    ''' Exit Sub inside Try still runs Finally, so the unchanged path releases the writer lock too.
    ''' </summary>
    Sub SetValue(ByVal NewValue As String, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet)
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' The VB = operator treats Nothing and "" as equal, so replacing Nothing with "" (or
            ' the reverse) is skipped and raises no event.
            If _myString = NewValue Then Exit Sub
            _myString = NewValue
            RaiseCorrectEvent(ChangeSource)
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Sub
    ReadOnly Property GetValue() As String
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myString
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
''' <summary>
''' Byte holder following the same lock, compare and event pattern.
''' </summary>
Public Class CThreadSafeByte
    Inherits CThreadSafeMember
    Private _myByte As Byte
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal InitialValue As Byte)
        Me.new
        _myByte = InitialValue
    End Sub
    Function SetValue(ByVal NewValue As Byte, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            If _myByte = NewValue Then
                Return False
            Else
                _myByte = NewValue
                RaiseCorrectEvent(ChangeSource)
                Return True
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function

    ReadOnly Property GetValue() As Byte
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myByte
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
End Class
#End Region
''' <summary>
''' Holds a CFrame reference. Unlike the simple holders, it does not compare old and new values, and
''' it can grow the frame in place through AddRange.
''' </summary>
Public Class CThreadSafeFrame
    Inherits CThreadSafeMember
    Private _myFrame As CFrame
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Always stores NewValue, raises the event and returns True on success, even when the same
    ''' frame, or Nothing, is passed again.
    ''' </summary>
    Function SetValue(ByVal NewValue As CFrame, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            _myFrame = NewValue
            RaiseCorrectEvent(ChangeSource)
            Return True
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ''' <summary>
    ''' The lock covers only reading the field; the CFrame returned is the stored object itself, not
    ''' a copy.
    ''' </summary>
    ReadOnly Property GetValue() As CFrame
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireReaderLock(Timeout)
                Return _myFrame
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns Object: True (boxed) on success, Nothing when an exception is caught.
    ''' </summary>
    Function AddRange(ByVal BytesToAdd() As Byte, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Object
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' The first call builds the frame from the given bytes, and later calls append to the
            ' same frame through CFrame.AddRange. Both paths raise the event.
            If _myFrame Is Nothing Then
                _myFrame = New CFrame(BytesToAdd)
            Else
                _myFrame.AddRange(BytesToAdd)
            End If

            RaiseCorrectEvent(ChangeSource)
            Return True
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
End Class

''' <summary>
''' FIFO of arbitrary objects guarded by both the writer lock and a Queue.Synchronized wrapper.
''' Enqueue and Dequeue take the writer lock, while Count relies on the wrapper alone.
''' </summary>
Public Class CThreadSafeQueue
    Inherits CThreadSafeMember
    Private _myQueue As New Queue
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Accepts Nothing as an item, and raises the event for ChangeSource after each enqueue.
    ''' </summary>
    Function Enqueue(ByVal NewValue As Object, Optional ByVal ChangeSource As ChangeSourceEnum = ChangeSourceEnum.NotSet) As Boolean
        Try
            If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
            _RWLock.AcquireWriterLock(Timeout)
            ' Synchronized returns a wrapper around the same underlying queue, so items added
            ' through sq land in _myQueue.
            Dim sq As Queue = Queue.Synchronized(_myQueue)
            sq.Enqueue(NewValue)
            RaiseCorrectEvent(ChangeSource)
            Return True
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Exposed as a property but removes the head item, which is why it takes the writer lock
    ''' rather than the reader lock. It raises no event.
    ''' </summary>
    ReadOnly Property Dequeue() As Object
        Get
            Try
                If _RWLock Is Nothing Then _RWLock = New System.Threading.ReaderWriterLock
                _RWLock.AcquireWriterLock(Timeout)
                Dim sq As Queue = Queue.Synchronized(_myQueue)
                ' An empty queue yields Nothing, which callers cannot tell apart from an enqueued
                ' Nothing item.
                If sq.Count >= 1 Then
                    Return sq.Dequeue
                Else
                    Return Nothing
                End If
            Catch ex As System.Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & vbCrLf & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsWriterLockHeld Then
                    _RWLock.ReleaseWriterLock()
                End If
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Does not take _RWLock, so the count can change before the caller uses it; Count &gt; 0 does
    ''' not guarantee that the next Dequeue returns an item.
    ''' </summary>
    ReadOnly Property Count() As Integer
        Get
            ' Reads Count through a synchronized wrapper over the same queue, so the read is
            ' guarded by the wrapper's own lock rather than _RWLock.
            Dim sq As Queue = Queue.Synchronized(_myQueue)
            Return sq.Count
        End Get
    End Property
End Class
