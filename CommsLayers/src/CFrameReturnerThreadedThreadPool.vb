Imports System
Imports System.Threading
Imports System.Collections
Imports Objects
Imports System.Collections.Queue
Imports Singletons.CErrorManager

''' <summary>
''' Queues frames and hands each to OnNewFrameData, in queue order, on a thread-pool thread.
''' </summary>
Public Class CFrameReturnerThreadedThreadPool


#Region "Public Declarations"

    Public Delegate Sub NewFrameData(ByVal myFrame As CFrame)

#End Region

#Region "Class Variables"

    ''' <summary>
    ''' _FrameQueue and _Running are per instance, so each instance has its own queue and flag.
    ''' </summary>
    Private _FrameQueue As CThreadSafeQueue
    Private _isCancelled As New CThreadSafeBoolean(False)

#End Region

#Region "Public Fields"

    Public OnNewFrameData As NewFrameData

#End Region

#Region "Constructors"

    Public Sub New()
        _FrameQueue = New CThreadSafeQueue
        _Running = New CThreadSafeBoolean(False)
    End Sub

    Public Sub New(ByVal pCommPort As Integer)
        Me.New()
        commPort = pCommPort
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Cancel()
        _isCancelled.SetValue(True, CThreadSafeMember.ChangeSourceEnum.Neither)
    End Sub

    Public Sub AppendQueue(ByVal Value As System.Collections.Queue)
        Try
            While Value.Count > 0
                Dim objFrame As CFrame = Value.Dequeue
                ' Nothing entries are dropped, and the passed queue is left empty.
                If Not objFrame Is Nothing Then _FrameQueue.Enqueue(objFrame, CThreadSafeMember.ChangeSourceEnum.Neither)
            End While

            'If we get new frames outside of the thread, then start the process of returning them
            'only if the thread is not running already
            StartReturning()
        Catch Ex As Exception
            ' Errors go to a fixed log file and are not rethrown to the caller.
            WriteToFile(Ex.Message & " » " & Ex.StackTrace, "C:\ServiceErrors.txt")
        Finally
        End Try

    End Sub

#End Region

#Region "Properties"

    Public WriteOnly Property AppendFrame() As CFrame
        Set(ByVal Value As CFrame)
            Try
                _FrameQueue.Enqueue(Value, CThreadSafeMember.ChangeSourceEnum.Neither)
                'If we get new frames outside of the thread, then start the process of returning them
                'only if the thread is not running already
                StartReturning()
            Catch ex As Exception
                WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
            End Try
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The flag is tested and set under one lock, so two appends start one pass, not two.
    ''' </summary>
    Private Sub StartReturning()
        SyncLock _Running
            If Not _Running.GetValue Then
                _Running.SetValue(True, CThreadSafeMember.ChangeSourceEnum.Neither)
                ThreadPool.QueueUserWorkItem(AddressOf ReturnFrames)
            End If
        End SyncLock
    End Sub

    Private Sub ReturnFrames(ByVal state As Object)
        Try
            While _FrameQueue.Count > 0
                _Running.SetValue(True, CThreadSafeMember.ChangeSourceEnum.Neither)
                ' Once cancelled, each pass exits here, leaving unreturned frames in the queue.
                If _isCancelled.GetValue Then Exit Sub

                Dim objFrame As CFrame = _FrameQueue.Dequeue

                ' The listener runs on the pool thread; if it throws, this pass ends and the
                ' remaining frames go to a new pass.
                If Not objFrame Is Nothing Then OnNewFrameData.Invoke(objFrame)
            End While
        Catch ex As Exception
            WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        Finally
            ' Cleared even after an exception, under the lock StartReturning takes, so a frame
            ' queued after the last count check still starts a new pass.
            SyncLock _Running
                _Running.SetValue(False, CThreadSafeMember.ChangeSourceEnum.Neither)
                If _FrameQueue.Count > 0 AndAlso Not _isCancelled.GetValue Then StartReturning()
            End SyncLock
        End Try
    End Sub

#End Region

#Region "Private Fields"

    Private commPort As Integer = 0
    Private _Running As CThreadSafeBoolean

#End Region

End Class
