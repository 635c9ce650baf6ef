''' <summary>
''' Abstract base for a writer that runs on its own background thread: the constructor takes the
''' shared database manager instance and builds a thread bound to WriteInfo, but doesn't start it,
''' so a subclass must call _Thread.Start. The helpers build text for the subclass: dates as
''' year/MM/dd H:mm:ss, and spans as H:mm:ss, with an "N days " prefix only when Days is above zero.
''' </summary>
Public MustInherit Class CWriteToDatabaseTable
    Protected _Thread As Threading.Thread
    Protected _DBMan As DatabaseManager.CDatabaseManager

    Protected Sub New()
        _DBMan = DatabaseManager.CDatabaseManager.GetInstance()
        _Thread = New Threading.Thread(AddressOf WriteInfo)
        _Thread.IsBackground = True
    End Sub

    Protected Function DateToString(ByVal aDate As Date) As String
        Return aDate.Year & "/" & aDate.Month.ToString.PadLeft(2, "0"c) & "/" & aDate.Day.ToString.PadLeft(2, "0"c) & " " & _
                aDate.Hour & ":" & aDate.Minute.ToString.PadLeft(2, "0"c) & ":" & aDate.Second.ToString.PadLeft(2, "0"c)
    End Function

    Protected Function TimeSpanToString(ByVal aTimeSpan As TimeSpan) As String
        Dim strDays As String

        If aTimeSpan.Days > 0 Then
            strDays = aTimeSpan.Days & " days "
        End If

        TimeSpanToString = strDays & aTimeSpan.Hours & ":" & aTimeSpan.Minutes.ToString.PadLeft(2, "0"c) & ":" & aTimeSpan.Seconds.ToString.PadLeft(2, "0"c)
    End Function

    Protected MustOverride Sub WriteInfo()
End Class
