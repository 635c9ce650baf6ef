''' <summary>
''' Describes the take-up head as a fixed reader with head number 254 and a constant name, holding
''' no state.
''' </summary>
<Serializable()> _
Public Class CTakeupHead

    Public Const TUHHeadNumber As Integer = 254

    Public ReadOnly Property HeadNumber() As Integer
        Get
            Return (TUHHeadNumber)
        End Get
    End Property

    Public ReadOnly Property ReaderName() As String
        Get
            Return ("Take-up head")
        End Get
    End Property
End Class
