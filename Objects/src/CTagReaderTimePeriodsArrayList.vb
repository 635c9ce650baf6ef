' Keeps, for one tag number and reader head, the time period IDs linked in TagsReadersTimePeriods,
' and tracks changes not yet written. Each CTagTimePeriod carries Added and Removed flags. The
' Update overloads merge a wanted list into this one by setting those flags and raising sync
' events. UpdateDatabase later writes the flagged rows and clears the flags. Removed items stay in
' the list until their delete succeeds, so the Contains overloads and GetTimePeriods skip them by
' default.
Option Explicit On

Imports ADODB
Imports DatabaseManager

''' <summary>
''' One link to a time period: Added means an insert is pending and Removed means a delete is
''' pending. Both start False, which is how rows read from the database arrive.
''' </summary>
<Serializable()> _
Public Class CTagTimePeriod
    Private _TimePeriodID As Integer
    Private _Added As Boolean
    Private _Removed As Boolean

    Public Sub New(ByVal TimePeriodID As Integer)
        _TimePeriodID = TimePeriodID
    End Sub

    Public ReadOnly Property TimePeriodID() As Integer
        Get
            Return _TimePeriodID
        End Get
    End Property

    Public Property Added() As Boolean
        Get
            Return _Added
        End Get
        Set(ByVal value As Boolean)
            _Added = value
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
End Class

<Serializable()> _
Public Class CTagReaderTimePeriodsArrayList
    Inherits ArrayList

    Public Event RecordChangedSyncToController()
    Public Event RecordChangedSyncToDB()

    Private _TagNo As Long
    Private _HeadNumber As Integer

    Protected Sub New()
    End Sub

    Public Sub New(ByVal TagNo As Long, ByVal HeadNumber As Integer, Optional ByVal LoadFromDatabase As Boolean = True)
        Me.New()

        _TagNo = TagNo
        _HeadNumber = HeadNumber

        'We can optionally call the constructor and not load everything from the database
        'Used when we want to stream an object containing a collection, without actually connecting
        'to a database.
        If LoadFromDatabase Then
            ' Each returned row becomes an item with both flags False, so a freshly loaded list
            ' has nothing pending; with LoadFromDatabase False the list stays empty.
            Dim MyDatabaseManager As CDatabaseManager = CDatabaseManager.GetInstance
            Dim MyRecordSet As CRecordSet = MyDatabaseManager.GetRecordSet
            MyRecordSet.Open("Select TimePeriodID from TagsReadersTimePeriods where tagno=" & TagNo & " and HeadNumber=" & HeadNumber, _
            MyDatabaseManager.getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            Do While Not MyRecordSet.EOF
                Me.Add(New CTagTimePeriod(CType(MyRecordSet.FieldValue("TimePeriodID"), Integer)))
                MyRecordSet.MoveNext()
            Loop
            MyRecordSet.Close()
            MyRecordSet = Nothing
        End If
    End Sub

    Public Overloads Sub Add(ByVal value As CTagTimePeriod)
        MyBase.Add(value)
    End Sub

    Public ReadOnly Property TagNo() As Long
        Get
            Return _TagNo
        End Get
    End Property

    Public ReadOnly Property HeadNumber() As Integer
        Get
            Return _HeadNumber
        End Get
    End Property

    ''' <summary>
    ''' ArrayList.Remove matches with Equals, which CTagTimePeriod does not override, so only this
    ''' same object is removed, not another item with the same ID.
    ''' </summary>
    Public Overloads Sub Remove(ByVal value As CTagTimePeriod)
        MyBase.Remove(value)
    End Sub

    ''' <summary>
    ''' Walks by index rather than For Each because RemoveAt changes the list during the walk.
    ''' Removed is checked before Added, so an item with both flags is deleted, not inserted. When
    ''' Execute returns False the item keeps its flag and is tried again on the next call.
    ''' </summary>
    Public Sub UpdateDatabase()
            Dim MyDatabaseManager As CDatabaseManager = CDatabaseManager.GetInstance

        Dim I As Integer = 0
        Do While I < Me.Count
            If Me(I).Removed Then
                If MyDatabaseManager.Execute("Delete from TAGSREADERSTIMEPERIODS where Tagno=" & TagNo & " and HeadNumber=" & HeadNumber & " and TimePeriodID=" & Me(I).TimePeriodID) Then
                    Me.RemoveAt(I)
                    I -= 1
                End If
            ElseIf Me(I).Added Then
                If MyDatabaseManager.Execute("Insert into TAGSREADERSTIMEPERIODS (Tagno, HeadNumber, TimePeriodID) Values" & _
                                             " (" & TagNo & ", " & HeadNumber & ", " & Me(I).TimePeriodID & ")") Then
                    Me(I).Added = False
                End If
            End If

            I += 1
        Loop
    End Sub

    ''' <summary>
    ''' Returns a new ArrayList holding the same item objects, so flag changes on them show in this
    ''' list too.
    ''' </summary>
    Public Function GetTimePeriods(Optional ByVal IncludeItemsToRemove As Boolean = False) As ArrayList
        Dim RetVal As New ArrayList
        Dim item As CTagTimePeriod
        For Each item In Me
            If item.Removed = False OrElse (item.Removed And IncludeItemsToRemove) Then
                RetVal.Add(item)
            End If
        Next

        Return RetVal
    End Function

    Default Public Overloads Property Item(ByVal index As Integer) As CTagTimePeriod
        Get
            Return CType(MyBase.Item(index), CTagTimePeriod)
        End Get
        Set(ByVal value As CTagTimePeriod)
            MyBase.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' newList must hold Integer IDs, since each element is cast to Integer. Contains here ignores
    ''' removed items, so an ID marked removed that comes back gets a second item: [5 Removed] with
    ''' newList {5} becomes [5 Removed, 5 Added], and UpdateDatabase deletes row 5 before inserting
    ''' it again.
    ''' </summary>
    Public Overloads Function Update(ByVal newList As ArrayList, Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither) As Boolean
        Dim Changed As Boolean = False

        If newList Is Nothing Then
            Return False
        End If

        'Mark list items as removed
        For Each item As CTagTimePeriod In Me
            If newList.Contains(item.TimePeriodID) = False Then
                item.Removed = True
                Changed = True
            End If
        Next

        'Add new list items
        For Each d As Integer In newList
            If Me.Contains(d) = False Then
                Dim newTagTimePeriod As New CTagTimePeriod(d)

                newTagTimePeriod.Added = True
                Me.Add(newTagTimePeriod)
                Changed = True
            End If
        Next

        If Changed Then
            ' ChangeSource names where the change came from, so the other side is told: Controller
            ' raises only RecordChangedSyncToDB, Database only RecordChangedSyncToController, Both
            ' raises both, Neither none.
            Select Case ChangeSource
                Case CThreadSafeMember.ChangeSourceEnum.Both
                    RaiseEvent RecordChangedSyncToController()
                    RaiseEvent RecordChangedSyncToDB()
                Case CThreadSafeMember.ChangeSourceEnum.Controller
                    RaiseEvent RecordChangedSyncToDB()
                Case CThreadSafeMember.ChangeSourceEnum.Database
                    RaiseEvent RecordChangedSyncToController()
            End Select
        End If

        Return Changed
    End Function

    ''' <summary>
    ''' Matching goes by TimePeriodID through the Contains overload below. Missing items are added
    ''' as the very objects newList holds, so setting Added also marks them in newList.
    ''' </summary>
    Public Overloads Function Update(ByVal newList As CTagReaderTimePeriodsArrayList, Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither) As Boolean
        Dim Changed As Boolean = False

        If newList Is Nothing Then
            Return False
        End If

        'Mark list items as removed
        For Each item As CTagTimePeriod In Me
            If newList.Contains(item) = False Then
                item.Removed = True
                Changed = True
            End If
        Next

        'Add new list items
        For Each item As CTagTimePeriod In newList
            If Me.Contains(item) = False Then
                Me.Add(item)
                item.Added = True
                Changed = True
            End If
        Next

        If Changed Then
            Select Case ChangeSource
                Case CThreadSafeMember.ChangeSourceEnum.Both
                    RaiseEvent RecordChangedSyncToController()
                    RaiseEvent RecordChangedSyncToDB()
                Case CThreadSafeMember.ChangeSourceEnum.Controller
                    RaiseEvent RecordChangedSyncToDB()
                Case CThreadSafeMember.ChangeSourceEnum.Database
                    RaiseEvent RecordChangedSyncToController()
            End Select
        End If

        Return Changed
    End Function

    ''' <summary>
    ''' When no non-removed item matches, the function ends without a Return and yields the Boolean
    ''' default, False.
    ''' </summary>
    Public Overloads Function Contains(ByVal item As CTagTimePeriod) As Boolean
        For Each mine As CTagTimePeriod In Me
            If mine.TimePeriodID = item.TimePeriodID AndAlso mine.Removed = False Then
                Return True
            End If
        Next
    End Function

    Public Overloads Function Contains(ByVal TimePeriodID As Integer) As Boolean
        For Each mine As CTagTimePeriod In Me
            If mine.TimePeriodID = TimePeriodID AndAlso mine.Removed = False Then
                Return True
            End If
        Next
    End Function
End Class
