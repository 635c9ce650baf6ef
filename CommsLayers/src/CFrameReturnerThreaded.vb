Imports System.Threading

''' <summary>
''' Delivers queued frames to OnNewFrameData on one background thread, in the order they were
''' queued.
''' </summary>
Public Class CFrameReturnerThreaded
    Public Delegate Sub NewFrameData(ByVal myFrame As Objects.CFrame)

    ''' <summary>
    ''' Per instance and assigned in the constructor, as is _Running, so each instance has its own
    ''' queue.
    ''' </summary>
    Private _NormalQueue As Objects.CThreadSafeQueue
    Private _IsCancelled As Objects.CThreadSafeBoolean

    Public OnNewFrameData As NewFrameData
    Private commPort As Integer

    Private _Running As Objects.CThreadSafeBoolean
    Private _Paused As New ManualResetEvent(False)
    Private _Thread As Thread

    ''' <summary>
    ''' Private so instances are only made through New(pCommPort).
    ''' </summary>
    Private Sub New() 'nur bei Instantiierung mit Parameter, nicht per Default
        _NormalQueue = New Objects.CThreadSafeQueue
        _Running = New Objects.CThreadSafeBoolean(False)
        _IsCancelled = New Objects.CThreadSafeBoolean(False)
        InitThread()
    End Sub

    Public Sub New(ByVal pCommPort As Integer)
        Me.New()
        commPort = pCommPort
    End Sub


    Public Sub InitThread()
        _Thread = New Thread(AddressOf ReturnFrames) With {.IsBackground = True, .Priority = ThreadPriority.AboveNormal}
        _Thread.Start()
    End Sub

    Public Sub Cancel()
        _IsCancelled.SetValue(True)
    End Sub

    Public Sub AppendQueue(ByVal Value As Queue)

        Try
            While Value.Count > 0
                Dim myframe As Objects.CFrame = Value.Dequeue
                If myframe IsNot Nothing Then _NormalQueue.Enqueue(myframe)
            End While

            ' Wakes the worker once per batch rather than once per frame.
            _Paused.Set()

        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Sub

    Public WriteOnly Property AppendFrame() As Objects.CFrame
        Set(ByVal myFrame As Objects.CFrame)

            Try
                If myFrame IsNot Nothing Then
                    If myFrame.GetByte(3) = 0 Then 'Add to Correct Queue
                        _NormalQueue.Enqueue(myFrame)
                    Else
                        _NormalQueue.Enqueue(myFrame)
                    End If

                    _Paused.Set()
                End If
            Catch ex As Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
            End Try

        End Set
    End Property

 
    Private Sub ReturnNormalFrames()
        While _NormalQueue.Count > 0
            ' Cancellation is checked before each frame, so frames still queued stay undelivered.
            If _IsCancelled.GetValue Then Exit Sub

            Dim myItem As Object = _NormalQueue.Dequeue
            If myItem IsNot Nothing Then
                Dim myFrame As Objects.CFrame = myItem
                OnNewFrameData(myFrame)
            End If
        End While
    End Sub

 
    Private Sub ReturnFrames()
        Try

            Do
                If _IsCancelled.GetValue Then Exit Do


                ' If no Set arrives within one second, the loop checks for cancellation and
                ' waits again.
                If _Paused.WaitOne(1000, False) Then
                    ' Reset before draining so a frame appended during the drain sets the
                    ' event again and is picked up by the next wait.
                    _Paused.Reset()
                    ReturnNormalFrames()
                Else
                    Continue Do
                End If

            Loop


        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        Finally
        End Try
    End Sub

End Class
