' Extends the progress status bar with an alarm panel that rotates through the readers in
' AlarmingReaders. Assigning that list sets Alarming from whether it is empty. A change to
' Alarming repaints the bar and starts or stops a one-second timer. Each tick moves _AlarmPointer
' to the next reader and invalidates when the shown message may be stale. The draw override paints
' the alarm panel red with the current reader's message, or plain with "No alarms", and passes
' every other panel to the base draw.
Partial Public Class CProgressStatusWithAlarms
    Inherits CProgressStatus
    Private _AlarmPanelIndex As Integer = -1
    Private _Alarming As New CThreadSafeBoolean
    Private _AlarmingReaders As New ArrayList
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread unless a SynchronizingObject is
    ''' set, so the tick handler does not run on the UI thread.
    ''' </summary>
    Private WithEvents _Timer As New System.Timers.Timer(1000)
    ''' <summary>
    ''' This is the position in AlarmingReaders of the reader whose message is shown;
    ''' IncrementAlarmPointer wraps it to 0.
    ''' </summary>
    Private _AlarmPointer As Integer
    Public Event AlarmPanelDoubleClicked(ByVal sender As Object, ByVal e As StatusBarPanelClickEventArgs)
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Public Property AlarmPanel() As Integer
        Get
            Return _AlarmPanelIndex
        End Get
        Set(ByVal value As Integer)
            _AlarmPanelIndex = value
            If MyBase.Panels.Count >= 0 Then
                If MyBase.Panels.Count > _AlarmPanelIndex Then
                    If _AlarmPanelIndex >= 0 Then
                        MyBase.Panels(_AlarmPanelIndex).Style = StatusBarPanelStyle.OwnerDraw
                    End If
                End If
            End If
        End Set
    End Property
    Public Property Alarming() As Boolean
        Get
            Alarming = _Alarming.GetValue
        End Get
        Set(ByVal value As Boolean)
            ' The repaint and timer update run only when SetValue returns True.
            If _Alarming.SetValue(value) Then
                Me.Invalidate()
                _Timer.Enabled = Me.Alarming
            End If
        End Set
    End Property
    Public Property AlarmingReaders() As ArrayList
        Get
            Return _AlarmingReaders
        End Get
        Set(ByVal value As ArrayList)
            ' The list is held by reference, so items added later through the getter do not change
            ' Alarming until this setter runs again.
            _AlarmingReaders = value
            If _AlarmingReaders.Count = 0 Then
                Me.Alarming() = False
            Else
                Me.Alarming() = True
            End If
        End Set
    End Property
    Private Sub PrintAlarmString(ByVal text As String, ByVal sbdevent As StatusBarDrawItemEventArgs, Optional ByVal _FontStyle As System.Drawing.FontStyle = Drawing.FontStyle.Regular)
        sbdevent.Graphics.DrawString(text, New Font("San Serif", 8, _FontStyle), New SolidBrush(Color.Black), sbdevent.Bounds.Left, sbdevent.Bounds.Top)
        ' The panel text is stored so the timer can tell whether the drawn message is out of date.
        ' Setting it repaints the bar (under Mono even when unchanged), so it is set only on a change.
        If sbdevent.Panel.Text <> text Then sbdevent.Panel.Text = text
    End Sub
    Protected Overrides Sub MyBase_DrawItem(ByVal sender As Object, ByVal sbdevent As System.Windows.Forms.StatusBarDrawItemEventArgs)
        Try
            Me.SuspendLayout()
            Select Case sbdevent.Index
                Case _AlarmPanelIndex
                    If _AlarmPanelIndex >= 0 Then
                        ' When Alarming is set but the list is empty, the panel is cleared to red
                        ' and no text is drawn.
                        If Alarming Then
                            sbdevent.Graphics.Clear(Color.Red)
                            If AlarmingReaders.Count > 0 Then
                                PrintAlarmString(AlarmString, sbdevent, Drawing.FontStyle.Bold)
                            End If
                        Else
                            sbdevent.Graphics.Clear(DefaultBackColor)
                            PrintAlarmString("No alarms", sbdevent)
                        End If
                    End If
                Case Else
                    ' Panels other than the alarm panel go to the base handler, which places the
                    ' progress bar.
                    MyBase.MyBase_DrawItem(sender, sbdevent)
            End Select
        Catch ex As Exception
        Finally
            Me.ResumeLayout()
        End Try
    End Sub
    ''' <summary>
    ''' Any exception, such as the pointer past the end after the list shrank or an item that is not
    ''' a CReader, yields "No alarms".
    ''' </summary>
    Private Function AlarmString() As String
        Try
            If DirectCast(AlarmingReaders.Item(_AlarmPointer), CReader).IsOnline Then
                Return DirectCast(AlarmingReaders.Item(_AlarmPointer), CReader).FullReaderName & " is in an alarm condition."
            Else
                Return DirectCast(AlarmingReaders.Item(_AlarmPointer), CReader).FullReaderName & " is offline."
            End If
        Catch ex As Exception
            Return "No alarms"
        End Try
    End Function
    Protected Overrides Sub OnPanelClick(ByVal e As System.Windows.Forms.StatusBarPanelClickEventArgs)
        ' The base handler runs first, so the usual PanelClick event is raised before
        ' AlarmPanelDoubleClicked.
        MyBase.OnPanelClick(e)
        ' AndAlso short-circuits, so Panels(_AlarmPanelIndex) is read only for left double-clicks
        ' once an alarm panel is set.
        If e.Clicks = 2 AndAlso (e.Button And MouseButtons.Left) = MouseButtons.Left AndAlso _
            _AlarmPanelIndex >= 0 AndAlso e.StatusBarPanel Is Me.Panels(_AlarmPanelIndex) Then
            RaiseEvent AlarmPanelDoubleClicked(Me, e)
        End If
    End Sub
    Private Sub IncrementAlarmPointer()
        _AlarmPointer += 1
        ' With three readers the pointer runs 0, 1, 2, 0; with an empty list it stays 0.
        If _AlarmPointer >= AlarmingReaders.Count Then
            _AlarmPointer = 0
        End If
    End Sub
    Private Sub _Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Timer.Elapsed
        Try
            ' The timer is disabled while the handler runs so ticks cannot overlap, and the
            ' Finally block re-enables it.
            _Timer.Enabled = False 'suppress triggering another increment
            IncrementAlarmPointer()
            ' With a single reader the pointer stays 0, so the panel repaints only when the text
            ' stored by PrintAlarmString differs from the current message, for example when that
            ' reader goes offline.
            If AlarmingReaders.Count > 1 OrElse CStr(MyBase.Panels(_AlarmPanelIndex).Text) <> AlarmString() Then
                Me.Invalidate()
            End If
        Finally
            _Timer.Enabled = True ' allow triggering of another increment
        End Try
    End Sub
End Class
