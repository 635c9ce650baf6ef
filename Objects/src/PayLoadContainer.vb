''' <summary>
''' Strongly typed list of CFrame objects built on CollectionBase; each member passes straight
''' through to the inner List and casts on read. The array constructor adds items in array order, so
''' array item i lands at index i. GetLowerBound is always 0 and GetUpperBound is Count - 1, which
''' is -1 when the collection is empty.
''' </summary>
<Serializable()> Public Class PayLoadContainer
    Inherits CollectionBase

    Public Sub New()
    End Sub

    Public Sub New(ByVal Items() As CFrame)
        Dim CFrameItem As CFrame

        For Each CFrameItem In Items
            Add(CFrameItem)
        Next
    End Sub


    Default Public Property Item(ByVal index As Integer) As CFrame
        Get
            ' The appropriate item is retrieved from the List object and
            ' explicitly cast to the CFrame type, then returned to the 
            ' caller.
            Return CType(List.Item(index), CFrame)
        End Get
        Set(ByVal Value As CFrame)
            List(index) = Value
        End Set
    End Property

    Function Add(ByVal value As CFrame) As Integer
        Return List.Add(value)
    End Function

    Function IndexOf(ByVal value As CFrame) As Integer
        Return List.IndexOf(value)
    End Function

    Sub Insert(ByVal index As Integer, ByVal value As CFrame)
        List.Insert(index, value)
    End Sub

    Sub Remove(ByVal value As CFrame)
        List.Remove(value)
    End Sub

    Function GetLowerBound() As Integer
        Return 0
    End Function

    Function GetUpperBound() As Integer
        Return Me.Count - 1
    End Function

End Class
