''' <summary>
''' Pairs a display name with a value. It is serializable and also acts as an IComparer that sorts
''' such pairs by display name, ignoring case. The value is kept in a string field, so an object
''' passed in is stored in its string form. The Equals overload requires both name and value to
''' match, and ToString shows the value, a dash and the name, as in "7 - Front door".
''' </summary>
<Serializable()> _
Public Class CListControlMember
    Implements IComparer
    Private myValue As String
    Private myDisplayName As String
    Public Sub New()
    End Sub
    Public Sub New(ByVal pDisplayName As String)
        myDisplayName = pDisplayName
    End Sub

    Public Sub New(ByVal pDisplayName As String, ByVal pValue As Object)
        myValue = pValue
        myDisplayName = pDisplayName
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim Comparer As System.Collections.CaseInsensitiveComparer = New System.Collections.CaseInsensitiveComparer()
        Return Comparer.Compare(CType(x, Singletons.CListControlMember).DisplayName, CType(y, Singletons.CListControlMember).DisplayName)
    End Function
    Public Overloads Function Equals(ByVal compareWith As Singletons.CListControlMember) As Boolean
        If Me.DisplayName <> compareWith.DisplayName OrElse Value <> compareWith.Value Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Property Value() As Object
        Get
            Return myValue
        End Get
        Set(ByVal Value As Object)
            myValue = Value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return myDisplayName
        End Get
        Set(ByVal Value As String)
            myDisplayName = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Me.Value & " - " & Me.DisplayName
    End Function
End Class
