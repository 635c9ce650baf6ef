''' <summary>
''' A typed collection of time periods. It can be filled from every row of the timeperiods table,
''' and members can be looked up by index or by database ID. Each insert, set and removal is checked
''' so that only CTimePeriodBase objects can be stored.
''' </summary>
<Serializable()> Public Class CTimePeriods
    Inherits CollectionBase


    ''' <summary>
    ''' By default this creates an empty collection. Passing True loads every stored period at once.
    ''' </summary>
    Public Sub New(Optional ByVal LoadTimePeriods As Boolean = False)
        If LoadTimePeriods Then Initialise()
    End Sub

    Public Sub Initialise()
        ' Clearing first means repeated calls reload the data instead of appending duplicates.
        Me.InnerList.Clear()
        Dim database As DatabaseManager.CDatabaseManager
        database = DatabaseManager.CDatabaseManager.GetInstance

        Dim rs As DatabaseManager.CRecordSet = database.GetRecordSet
        With rs
            .Open("Select * from timeperiods", database.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)
            While Not .EOF
                Dim TP As CTimePeriodBase
                ' Builds a period from the current row only. A row whose type matches no case
                ' gives Nothing and is skipped.
                TP = Objects.CTimePeriodBase.Initialise(rs:=rs)

                If Not TP Is Nothing Then
                    Me.Add(TP)
                End If

                .MoveNext()
            End While

            .Close()
        End With
        rs = Nothing
        database = Nothing
    End Sub

    Default Public Property Item(ByVal index As Integer) As CTimePeriodBase
        Get
            Return CType(List(index), CTimePeriodBase)
        End Get
        Set(ByVal Value As CTimePeriodBase)
            List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches by database ID rather than by position. The getter returns the first match, or
    ''' Nothing if there is none. The setter replaces every element with that ID.
    ''' </summary>
    Property TimePeriod(ByVal TimePeriodID As Integer) As CTimePeriodBase
        Get
            Dim itm As CTimePeriodBase
            For Each itm In Me
                If itm.ID = TimePeriodID Then Return itm
            Next
        End Get
        Set(ByVal Value As CTimePeriodBase)
            For i As Integer = 0 To Me.Count - 1
                If Me(i).ID = TimePeriodID Then
                    Me(i) = Value
                End If
            Next
        End Set
    End Property

    Public Function Add(ByVal value As CTimePeriodBase) As Integer
        Return List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As CTimePeriodBase) As Integer
        Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As CTimePeriodBase)
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As CTimePeriodBase)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As CTimePeriodBase) As Boolean
        Return List.Contains(value)
    End Function

    ''' <summary>
    ''' A non-period value is rejected before the inner list changes. OnValidate applies the same
    ''' check to adds, inserts, sets and removals.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is CTimePeriodBase Then
            Throw New ArgumentException("value must be of type CTimePeriodBase.", "value")
        End If
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        If Not TypeOf value Is CTimePeriodBase Then
            Throw New ArgumentException("value must be of type CTimePeriodBase.", "value")
        End If
    End Sub

    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        If Not TypeOf newValue Is CTimePeriodBase Then
            Throw New ArgumentException("newValue must be of type CTimePeriodBase.", "newValue")
        End If
    End Sub

    Protected Overrides Sub OnValidate(ByVal value As Object)
        If Not TypeOf value Is CTimePeriodBase Then
            Throw New ArgumentException("value must be of type CTimePeriodBase.")
        End If
    End Sub

End Class
