' Stand-in for the ADODB COM library (ADO): a text Stream, as used to save and reopen recordsets.
Public Class Stream
    Private _Text As New System.Text.StringBuilder

    Public Property Position As Integer

    Public Sub Open()
        _Text.Clear()
        Position = 0
    End Sub

    Public Sub WriteText(ByVal Data As String)
        _Text.Remove(Position, Math.Min(Data.Length, _Text.Length - Position))
        _Text.Insert(Position, Data)
        Position += Data.Length
    End Sub

    ''' <summary>The text from Position to the end.</summary>
    Public Function ReadText() As String
        Dim text As String = _Text.ToString(Position, _Text.Length - Position)
        Position = _Text.Length
        Return text
    End Function
End Class
