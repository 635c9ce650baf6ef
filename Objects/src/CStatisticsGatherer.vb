''' <summary>
''' Counts incoming command frames by category and reports each count as a rate per second since a
''' start time. GatherStatistics maps a frame's command byte to an upper-cased enum name and
''' increments that entry in the table. A timer set to 30 seconds zeroes every entry and restarts
''' the clock each time it fires. Total is never stored as an entry; GetCommandStats sums all
''' entries for it. Every access to the table and the start time is guarded by a lock on the table.
''' </summary>
<Serializable()> _
Public Class CStatisticsGatherer
    Public Enum CommandStatsEnum As Integer
        Total = 0
        Pings = 1
        Synchronises = 2
        HeadStatusRequests = 3
        Other = 4
    End Enum
    Private ldStatistics As New System.Collections.Specialized.ListDictionary
    <NonSerialized()> Private aTimer As System.Timers.Timer
    Private StartTime As Date

    Public Sub New()
        ldStatistics = New System.Collections.Specialized.ListDictionary
        'every 30 seconds, reset the counters
        aTimer = New System.Timers.Timer(30000)
        AddHandler aTimer.Elapsed, AddressOf aTimer_Elapsed
        With aTimer
            .Enabled = True
        End With
        StartTime = Now
    End Sub

    Private Sub aTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim Key As Object
        SyncLock ldStatistics
            ' The keys are copied first, because assigning into the ListDictionary while
            ' enumerating its own Keys collection would throw.
            For Each Key In New ArrayList(ldStatistics.Keys)
                ldStatistics.Item(Key) = CLng(0)
            Next
            'reset the start time
            StartTime = Now
        End SyncLock
    End Sub

    Private Sub IncrementStatsTable(ByVal Key As String)
        SyncLock ldStatistics
            If ldStatistics.Contains(Key) Then
                ldStatistics.Item(Key) += 1
            Else
                ldStatistics.Item(Key) = CLng(1)
            End If
        End SyncLock
    End Sub

    Public Sub GatherStatistics(ByVal Command As CCommandFrame)
        With Command
            ' For example, cbSynchroniseTag counts under "SYNCHRONISES", and any unlisted command
            ' byte counts under "OTHER".
            Select Case .CommandByte
                Case CCommandFrame.CommandBytes.cbPing
                    IncrementStatsTable(CommandStatsEnum.Pings.ToString.ToUpper)
                Case CCommandFrame.CommandBytes.cbHeadStatusRequest
                    IncrementStatsTable(CommandStatsEnum.HeadStatusRequests.ToString.ToUpper)
                Case CCommandFrame.CommandBytes.cbConnectToController, _
                    CCommandFrame.CommandBytes.cbSynchroniseReader, _
                    CCommandFrame.CommandBytes.cbSynchroniseReaderReply, _
                    CCommandFrame.CommandBytes.cbSynchroniseDone, _
                    CCommandFrame.CommandBytes.cbSynchroniseTag, _
                    CCommandFrame.CommandBytes.cbSynchroniseTagReply
                    IncrementStatsTable(CommandStatsEnum.Synchronises.ToString.ToUpper)
                Case Else
                    IncrementStatsTable(CommandStatsEnum.Other.ToString.ToUpper)
            End Select
        End With
    End Sub

    Private Function GetTotal() As Long
        Dim intVal As Integer
        SyncLock ldStatistics
            For Each intval In ldStatistics.Values
                GetTotal += intval
            Next
        End SyncLock
    End Function

    Public Function GetCommandStats(ByVal myCommandStat As CommandStatsEnum) As Double
        SyncLock ldStatistics
            If ldStatistics.Contains(myCommandStat.ToString.ToUpper) Then
                ' For example, 45 pings counted 30 seconds after the last reset give 45 / 30 =
                ' 1.5.
                Return Math.Round(ldStatistics(myCommandStat.ToString.ToUpper) / Now.Subtract(StartTime).TotalSeconds, 2)
            ElseIf myCommandStat = CommandStatsEnum.Total Then
                Dim dblTotal As Double = GetTotal()
                Return Math.Round(dblTotal / Now.Subtract(StartTime).TotalSeconds, 2)
            End If
        End SyncLock
        ' A category that has had no command since construction returns 0.
        Return 0
    End Function
End Class
