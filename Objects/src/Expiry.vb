' Tracks whether points in time have passed and pairs them into periods that report whether now is
' before, within or after them. CTimedExpiry recomputes its expired flag whenever its date is set,
' raising ExpiryDateChanged only when the date differs and Expired only when the flag flips. The
' flag is refreshed either by CheckExpiry, which a CPeriods timer calls every 500 ms for plain
' periods, or by a background thread in the self-checking variants once Start is called. CPeriod
' keeps an ordered start and end expiry, forwards their events and derives its status from which
' of the two has expired.
Option Strict On
Option Explicit On
Imports System.Threading


Public Class CTimedExpiry
    Protected __Date As Date
    Protected __Expired As Boolean
    Protected Sub New()
    End Sub
    Protected Property _Date() As Date
        Get
            Return __Date
        End Get
        Set(ByVal Value As Date)
            If __Date <> Value Then
                __Date = Value
                RaiseEvent ExpiryDateChanged(Me, New System.EventArgs)
            End If

            ' A date at or before now marks the expiry as expired, and a later date clears it, so
            ' moving a past date into the future raises Expired with IsExpired False.
            If _Date.Subtract(Now).Ticks <= TimeSpan.Zero.Ticks Then
                _Expired = True
            Else
                _Expired = False
            End If
        End Set
    End Property
    Public Sub New(ByVal aDate As Date)
        _Date = aDate
    End Sub
    Public ReadOnly Property IsExpired() As Boolean
        Get
            Return _Expired
        End Get
    End Property
    Protected Property _Expired() As Boolean
        Get
            Return __Expired
        End Get
        Set(ByVal Value As Boolean)
            If Value <> __Expired Then
                __Expired = Value
                ' Fires on a change in either direction, and the arguments carry the new state.
                RaiseEvent Expired(Me, New ExpiredEventArgs(Now, IsExpired))
            End If
        End Set
    End Property
    ''' <summary>
    ''' This can only set the flag, never clear it; clearing happens only through the date setter.
    ''' The strict comparison means a date equal to now is not caught here, unlike the setter's
    ''' test.
    ''' </summary>
    Public Function CheckExpiry() As Boolean
        If Now > _Date Then
            _Expired = True
        End If
        Return _Expired
    End Function


    Public Class ExpiredEventArgs
        Inherits System.EventArgs
        Public Time As Date
        Public IsExpired As Boolean
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal Time As Date, ByVal IsExpired As Boolean)
            Me.New()
            Me.Time = Time
            Me.IsExpired = IsExpired
        End Sub
    End Class
    Public Event Expired(ByVal sender As Object, ByVal e As ExpiredEventArgs)
    Public Event ExpiryDateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Property ExpiryDate() As Date
        Get
            Return _Date
        End Get
        Set(ByVal Value As Date)
            _Date = Value
        End Set
    End Property
End Class

Public Class CTimedExpirySelfChecking
    Inherits CTimedExpiry
    ''' <summary>
    ''' Nothing signals this event, so WaitOne serves as a timed sleep of the computed length.
    ''' </summary>
    Private _ManualEvent As ManualResetEvent = New ManualResetEvent(False)
    Private _aThread As Thread
    ''' <summary>
    ''' The thread is created but not started; Start runs it, and a Thread cannot be started a
    ''' second time.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        _aThread = New Thread(New ThreadStart(AddressOf Waiting))
        _aThread.IsBackground = True
        _aThread.Priority = ThreadPriority.Lowest
    End Sub
    Public Sub New(ByVal aDate As Date)
        Me.New()
        _Date = aDate
    End Sub
    Public Sub Start()
        _aThread.Start()
    End Sub
    Private Sub Waiting()
        If Me.CheckExpiry Then Exit Sub
        ' The end of the wait is fixed from _Date at this moment, so changing the date later does
        ' not shorten or extend it. One wait lasts at most Int32.MaxValue ms (about 24.8 days).
        Dim WaitEnd As Date = _Date
        Do While Now < WaitEnd
            ' The wait is clamped to the Int32 range: a date 30 days ahead gives 2,592,000,000 ms,
            ' cut to Integer.MaxValue and repeated by the loop, while a negative remainder becomes
            ' 0.
            _ManualEvent.WaitOne(CInt(Math.Max(0, Math.Min(WaitEnd.Subtract(Now).TotalMilliseconds, Integer.MaxValue))), False)
        Loop
        _Expired = True
    End Sub

End Class

Public Class CPeriods
    Inherits ArrayList
    Private _Thread As New TimerState
    Public Sub New()
        ' First fires after 500 ms, then every 500 ms on a thread-pool thread, concurrently with
        ' other code that may change the list.
        _Thread.tmr = New Timer(AddressOf CheckExpiry, _Thread, 500, 500)
    End Sub
    Private Sub CheckExpiry(ByVal state As Object)
        Dim aPeriod As CPeriod
        ' Any exception ends this tick silently, for example if the list changes during
        ' enumeration, and the next tick tries again.
        Try
            For Each aPeriod In Me
                ' Self-checking periods are skipped because their own threads set their flags.
                If TypeOf aPeriod Is CPeriodSelfChecking Then Continue For
                aPeriod.CheckExpiry()
            Next
        Catch ex As Exception

        End Try
    End Sub
End Class

Public Class CPeriod
    Protected WithEvents _From As CTimedExpiry
    Protected WithEvents _To As CTimedExpiry
    Protected _Counter As Integer
    Public Enum PeriodDescriptorEnum
        BeforePeriod = 0
        WithinPeriod = 1
        AfterPeriod = 2
    End Enum

    Public Event PeriodStatusChanged(ByVal sender As Object, ByVal e As PeriodChangedEventArgs)
    Public Event ExpiryDatesChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Protected Sub New()
    End Sub
    Public Sub New(ByVal DateTo As Date)
        Me.New()
        OrderDates(Now, DateTo)
    End Sub
    Public Sub New(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal COunter As Integer)
        Me.New()
        OrderDates(DateFrom, DateTo)
        _Counter = COunter
    End Sub

    ''' <summary>
    ''' ByRef lets a new expiry be stored straight into the WithEvents field, which attaches this
    ''' class's handlers; an existing expiry is reused so its handlers stay attached. The type
    ''' follows the runtime type of Me, which is already the derived type during the base
    ''' constructor.
    ''' </summary>
    Protected Sub InstantiateTimedExpiry(ByRef aTimedExpiry As CTimedExpiry, ByVal aDate As Date)
        If aTimedExpiry Is Nothing Then
            If TypeOf Me Is CPeriodSelfChecking Then
                aTimedExpiry = New CTimedExpirySelfChecking(aDate)
            Else
                aTimedExpiry = New CTimedExpiry(aDate)
            End If
        Else
            aTimedExpiry.ExpiryDate = aDate
        End If
    End Sub
    Protected Sub OrderDates(ByVal FirstDate As Date, ByVal SecondDate As Date)
        ' Equal dates take the second branch, which gives the same result.
        If FirstDate.Subtract(SecondDate).Ticks < 0 Then
            InstantiateTimedExpiry(_From, FirstDate)
            InstantiateTimedExpiry(_To, SecondDate)
        Else
            InstantiateTimedExpiry(_From, SecondDate)
            InstantiateTimedExpiry(_To, FirstDate)
        End If
    End Sub

    ''' <summary>
    ''' Needs both expiries to exist. The result reflects the flags as last refreshed, so it can lag
    ''' real time until the next poll or date change.
    ''' </summary>
    Public ReadOnly Property PeriodDescriptor() As PeriodDescriptorEnum
        Get
            If _From.IsExpired = False Then Return PeriodDescriptorEnum.BeforePeriod
            If _To.IsExpired = False Then Return PeriodDescriptorEnum.WithinPeriod
            Return PeriodDescriptorEnum.AfterPeriod
        End Get
    End Property

    Private Sub CTimedExpiry_Expired(ByVal sender As Object, ByVal e As CTimedExpiry.ExpiredEventArgs) Handles _From.Expired, _To.Expired
        ' The descriptor is computed after the flag has changed, so it already shows the new
        ' status.
        RaiseEvent PeriodStatusChanged(Me, New PeriodChangedEventArgs(PeriodDescriptor, e.Time, _Counter))
    End Sub
    Public Sub CheckExpiry()
        If _From IsNot Nothing Then _From.CheckExpiry()
        If _To IsNot Nothing Then _To.CheckExpiry()
    End Sub

    Public Class PeriodChangedEventArgs
        Inherits System.EventArgs
        Public Descriptor As PeriodDescriptorEnum
        Public Time As Date
        Public Counter As Integer
        Public Sub New(ByVal Descriptor As PeriodDescriptorEnum, ByVal Time As Date, ByVal Counter As Integer)
            Me.Descriptor = Descriptor
            Me.Time = Time
            Me.Counter = Counter
        End Sub
    End Class

    Public Property DateFrom() As Date
        Get
            Return _From.ExpiryDate
        End Get
        Set(ByVal Value As Date)
            ' Setting a start later than the end swaps them: 10:00 to 12:00 with a start of 13:00
            ' becomes 12:00 to 13:00. Without an end, the reference error is caught and the other
            ' date is Date.MinValue, so the period becomes MinValue to Value.
            Try
                OrderDates(Value, _To.ExpiryDate)
            Catch
                OrderDates(Value, Nothing)
            End Try
        End Set
    End Property
    Public Property DateTo() As Date
        Get
            Return _To.ExpiryDate
        End Get
        Set(ByVal Value As Date)
            Try
                OrderDates(Value, _From.ExpiryDate)
            Catch
                OrderDates(Value, Nothing)
            End Try
        End Set
    End Property

    Private Sub CTimedExpiry_ExpiryDateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _From.ExpiryDateChanged, _To.ExpiryDateChanged
        RaiseEvent ExpiryDatesChanged(Me, e)
    End Sub
End Class

''' <summary>
''' The start and end are the base class's, created by it as self-checking expiries.
''' </summary>
Public Class CPeriodSelfChecking
    Inherits CPeriod

    Private Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal DateTo As Date)
        Me.New()
        OrderDates(Now, DateTo)
    End Sub
    Public Sub New(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal COunter As Integer)
        Me.New()
        OrderDates(DateFrom, DateTo)
        _Counter = COunter
    End Sub
    Public Sub Start()
        ' These casts hold because InstantiateTimedExpiry created both expiries as self-checking
        ' for this type; each Start may be called only once.
        DirectCast(_From, CTimedExpirySelfChecking).Start()
        DirectCast(_To, CTimedExpirySelfChecking).Start()
    End Sub
End Class
