''' <summary>
''' The one list of connection events: what CConnectObject reports while it handshakes and syncs
''' with the controller. Each entry is kept, oldest first, and goes to the error log, marked as an
''' event or an error.
''' </summary>
Public Class CEventList
    Private Shared _EventList As New CEventList
    Private _Entries As New List(Of String)

    Private Sub New()
    End Sub

    Public Shared Function getInstance() As CEventList
        Return _EventList
    End Function

    Public Sub Add(ByVal EventText As String, ByVal IsError As Boolean)
        Dim Entry As String = If(IsError, "Error: ", "Event: ") & EventText
        SyncLock _Entries
            _Entries.Add(Entry)
        End SyncLock
        Singletons.CErrorManager.WriteToFile(Entry)
    End Sub

    ''' <summary>
    ''' A copy of the entries so far, oldest first.
    ''' </summary>
    Public Function Entries() As String()
        SyncLock _Entries
            Return _Entries.ToArray
        End SyncLock
    End Function
End Class
