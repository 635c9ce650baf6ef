''' <summary>
''' The one list of connection events: what CConnectObject reports while it handshakes and syncs
''' with the controller. Each entry goes to the error log, marked as an event or an error.
''' </summary>
Public Class CEventList
    Private Shared _EventList As New CEventList

    Private Sub New()
    End Sub

    Public Shared Function getInstance() As CEventList
        Return _EventList
    End Function

    Public Sub Add(ByVal EventText As String, ByVal IsError As Boolean)
        Singletons.CErrorManager.WriteToFile(If(IsError, "Error: ", "Event: ") & EventText)
    End Sub
End Class
