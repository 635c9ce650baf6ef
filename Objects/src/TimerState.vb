''' <summary>
''' A public counter starting at zero, paired with a Threading.Timer reference.
''' </summary>
Public Class TimerState
    Public counter As Integer = 0
    Public tmr As System.Threading.Timer
End Class
