' Runs a dongle challenge on a timer. Each tick draws a random number, stores it, encrypts it and
' raises SendDongleNumber. CheckReturnedValue later compares the decrypted reply with the stored
' number. That outcome reschedules the timer: one-second ticks after a failure and one-minute
' ticks after a success. Separately, CompareConnectCommands checks that the controller's connect
' counters keep advancing by small steps, and DongleVerification is true only while both checks
' hold.
Imports Objects, Singletons
Imports Objects.CBlocks

Public Class CDongle
    Private Shared SyncObject As New Object
    Shared _DatabaseWriteThread As TimerState

    Private _NumberToSend As CThreadSafeInteger
    Private _TUHVerification As CThreadSafeBoolean
    Private _ControllerVerification As CThreadSafeBoolean

    Public Event SendDongleNumber(ByVal NumberToSend As Long)

    Public Event evDongleVerification(ByVal Succeeded As Boolean)

    ''' <summary>
    ''' First tick after 20 s, then every second until a verification result reschedules the timer.
    ''' </summary>
    Private _TimerDueTime As Integer = 20000
    Private _TimerPeriod As Integer = 1000

    ''' <summary>
    ''' Auto-reset: a tick that can't take it within 200 ms is skipped, so overlapping ticks don't
    ''' replace the number mid-send.
    ''' </summary>
    Private _DongleInfoMutex As New System.Threading.AutoResetEvent(True)

    Private _LastConnectCounterValue As CThreadSafeUInt32

    Private _rand As New System.Security.Cryptography.RNGCryptoServiceProvider

    Public Sub New()
        _NumberToSend = New CThreadSafeInteger
        _TUHVerification = New CThreadSafeBoolean(True)
        _ControllerVerification = New CThreadSafeBoolean
        _LastConnectCounterValue = New CThreadSafeUInt32

        _DatabaseWriteThread = New TimerState
        Dim timecallback As New System.Threading.TimerCallback(AddressOf SendDongleInfoToController)
        _DatabaseWriteThread.tmr = New System.Threading.Timer(timecallback, _DatabaseWriteThread, _TimerDueTime, _TimerPeriod)
    End Sub

    Private Sub SendDongleInfoToController(ByVal State As Object)
        If _DongleInfoMutex.WaitOne(200, False) Then
            Dim RandomBytes(3) As Byte
            _rand.GetBytes(RandomBytes)
            ' Four random bytes read as a UInt32, mod Int32.MaxValue, give 0 to 2147483646, which
            ' fits an Integer; for example 4294967295 becomes 1.
            NumberToSend = CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod CUInt(Integer.MaxValue))
            Dim NumToSendEncrypted As Long = EncryptDecrypt.Encrypt(NumberToSend)

            RaiseEvent SendDongleNumber(NumToSendEncrypted)
            _DongleInfoMutex.Set()
        End If
    End Sub

    Public Sub DongleFailed()
        prvTUHDongleVerification = False
    End Sub

    Public Sub CheckReturnedValue(ByVal UnEncNumber As Long)
        ' Compared with the latest number, so a reply to an earlier challenge fails once a newer
        ' tick has replaced it.
        If UnEncNumber = NumberToSend Then
            prvTUHDongleVerification = True
        Else
            prvTUHDongleVerification = False
        End If

        RaiseEvent evDongleVerification(prvTUHDongleVerification)
    End Sub



    Public ReadOnly Property DongleVerification() As Boolean
        Get
            Return prvTUHDongleVerification And prvControllerDongleVerification
        End Get
    End Property

    Private Property prvControllerDongleVerification() As Boolean
        Get
            Return _ControllerVerification.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _ControllerVerification.SetValue(Value)
        End Set
    End Property

    Private Property prvTUHDongleVerification() As Boolean
        Get

            Return _TUHVerification.GetValue
        End Get
        Set(ByVal Value As Boolean)
            Try
                _TUHVerification.SetValue(Value)

                ' Every assignment, even of an unchanged value, restarts the timer with the new
                ' due time and period.
                Select Case _TUHVerification.GetValue
                    Case False
                        _TimerDueTime = 1000
                        _TimerPeriod = 1000
                    Case True
                        _TimerDueTime = 60000
                        _TimerPeriod = 60000
                End Select

                _DatabaseWriteThread.tmr.Change(_TimerDueTime, _TimerPeriod)
            Catch ex As Exception
                CErrorManager.WriteToFile(ex, "c:\DebuggingOutput.txt")
            End Try
        End Set
    End Property

    Private Property NumberToSend() As Integer
        Get
            Return _NumberToSend.GetValue
        End Get
        Set(ByVal Value As Integer)
            _NumberToSend.SetValue(Value)
        End Set
    End Property

    Private Property LastConnectCounterValue() As Long
        Get
            Return Convert.ToInt64(_LastConnectCounterValue.GetValue)
        End Get
        Set(ByVal Value As Long)
            ' Convert.ToUInt32 throws OverflowException for values outside 0 to 4294967295.
            _LastConnectCounterValue.SetValue(Convert.ToUInt32(Value))
        End Set
    End Property

    Public Sub CompareConnectCommands(ByVal ConnectCommand As Commands.CComConnectToController)
        Const MaxSeparationValue As Long = 5
        Dim CurrentValue As Long

        SyncLock SyncObject
            CurrentValue = ConnectCommand.Counter
            If CurrentValue <= LastConnectCounterValue Then
                ' On a wrapped counter, 2^32 is added back: last 4294967294 and current 1 give 3,
                ' which passes, while an equal counter gives 2^32 and fails.
                If ((CurrentValue - LastConnectCounterValue) + (CLng(System.UInt32.MaxValue) + 1)) < MaxSeparationValue Then
                    prvControllerDongleVerification = True
                Else
                    prvControllerDongleVerification = False
                End If
            Else
                ' Steps of 1 to 4 pass; last 10 and current 15 give 5, which fails.
                If CurrentValue - LastConnectCounterValue < MaxSeparationValue Then
                    prvControllerDongleVerification = True
                Else
                    prvControllerDongleVerification = False
                End If

            End If

            ConnectCommand.CorrectCounterValue = prvControllerDongleVerification

            ' Stored whether or not the check passed, so the next command is measured from this
            ' one.
            LastConnectCounterValue = CurrentValue
        End SyncLock
    End Sub
End Class
