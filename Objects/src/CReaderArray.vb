''' <summary>
''' Holds the readers indexed by head number and re-raises each reader's events as events of this
''' array, so a form can subscribe in one place. The constructor fills 32 placeholder slots,
''' replacing each with a reader from CReaderFactory. Every placement goes through ReplaceReader,
''' then Add, then the Item setter, which stores the reader in its HeadNumber slot and attaches the
''' relay handlers. A slot must already exist before a reader can be placed into it.
''' </summary>
<Serializable()> _
Public Class CReaderArray
    Inherits System.Collections.CollectionBase
    'Let's send an array of panels out for GUI consumption

    'Events
    Public Event ReaderComingOnline(ByVal myReader As CReader)
    Public Event ReaderGoingOffline(ByVal myReader As CReader)
    Public Event FormatPanel(ByVal myReader As CReader)
    Public Event ReaderStatusChanged(ByVal myReader As CReader)
    Public Event ReaderDoorForcedOpen(ByVal myReader As CReader)
    Public Event ReaderDoorForcedOpenHasBeenReset(ByVal myReader As CReader)
    Public Event ReaderDoorLeftOpen(ByVal myReader As CReader)
    Public Event ReaderDoorLeftOpenHasClosed(ByVal myReader As CReader)
    Public Event ReaderFRXReceived(ByVal myReader As CReader)
    Public Event ReaderPanicReceived(ByVal myReader As CReader)
    Public Event ReaderFireReceived(ByVal myReader As CReader)
    Public Event SetProgressBarLength(ByVal intLength As Integer)
    Public Event IncrementProgressBar()
    '
    Public Sub New()
        ' Slots 0 through 31 give 32 entries. The integer is added first so that index i already
        ' exists when a reader is assigned. Setting List.Item past Count-1 throws instead of
        ' appending.
        For i As Integer = 0 To 31
            List.Add(i)
            Dim myReader As CReader
            myReader = CReaderFactory.FromHeadNumber(i)
            Me.ReplaceReader(myReader)
        Next
    End Sub


    Private Sub Add(ByVal aReader As CReader)
        ' The position comes from the reader's own HeadNumber rather than an argument. A reader
        ' with HeadNumber 5 overwrites slot 5, and a HeadNumber outside 0 to Count-1 throws.
        Me(aReader.HeadNumber) = aReader
    End Sub
    '
    'It's going to be helpful if we can easily replace a reader with a reader of a different 
    'Reader Type. The form can register with just one reader rather than the whole array
    Public Sub ReplaceReader(ByVal myReader As CReader)
        Me.Add(myReader)
    End Sub


    Public ReadOnly Property UpperBound() As Integer
        Get
            ' With the 32 slots from the constructor this is 31; an empty collection gives -1.
            Return Count - 1
        End Get
    End Property

    Public ReadOnly Property LowerBound() As Integer
        Get
            Return 0
        End Get
    End Property
    '
    Default Public Shadows Property Item(ByVal Index As Integer) As CReader
        Get
            Return List.Item(Index)
        End Get
        Set(ByVal Value As CReader)
            ' The reader is stored first, and then each of its events is wired to the matching sub
            ' below, which raises this array's own event with the same reader.
            List.Item(Index) = Value

            'Add events
            'Add ReaderComingOnline Event that will bubble up
            AddHandler Value.ReaderComingOnline, New CReader.ReaderComingOnlineEventHandler(AddressOf Me.subReaderComingOnline)
            'Add ReaderStatusCahnged that will bubble up
            AddHandler Value.ReaderStatusChanged, New CReader.ReaderStatusChangedEventHandler(AddressOf Me.subReaderStatusChanged)
            ' FormatMyPanel is relayed as FormatPanel, and FireAlarmReceived as
            ' ReaderFireReceived, so the array's event names differ from the reader's in these two
            ' cases.
            AddHandler Value.FormatMyPanel, New CReader.FormatMyPanelEventHandler(AddressOf Me.subFormatMyPanel)
            AddHandler Value.ReaderGoingOffline, New CReader.ReaderGoingOfflineEventHandler(AddressOf Me.subReaderGoingOffline)
            AddHandler Value.DoorForcedOpen, New CReader.DoorForcedOpenEventHandler(AddressOf Me.subReaderDoorForcedOpen)
            AddHandler Value.DoorForcedOpenHasBeenReset, New CReader.DoorForcedOpenHasBeenResetEventHandler(AddressOf Me.subReaderDoorForcedOpenHasBeenReset)
            AddHandler Value.DoorLeftOpen, New CReader.DoorLeftOpenEventHandler(AddressOf Me.subReaderDoorLeftOpen)
            AddHandler Value.DoorLeftOpenHasClosed, New CReader.DoorLeftOpenHasClosedEventHandler(AddressOf Me.subReaderDoorLeftOpenHasClosed)
            AddHandler Value.FRXReceived, New CReader.FRXReceivedEventHandler(AddressOf Me.subReaderFRXReceived)
            AddHandler Value.PanicReceived, New CReader.PanicReceivedEventHandler(AddressOf Me.subReaderPanicReceived)
            AddHandler Value.FireAlarmReceived, New CReader.FireAlarmReceivedEventHandler(AddressOf Me.subReaderFireReceived)

        End Set
    End Property
    '
    Public Sub RemoveLast()
        ' An empty collection is left unchanged instead of calling RemoveAt(-1), which would
        ' throw. Removing from the end keeps every remaining reader at the index of its slot.
        If Me.Count > 0 Then
            List.RemoveAt(Me.Count - 1)
        End If
    End Sub


    ''' <summary>
    ''' Unlike the other relays this one is Public; it only re-raises FormatPanel with the same
    ''' reader.
    ''' </summary>
    Public Sub subFormatMyPanel(ByVal myReader As CReader)
        RaiseEvent FormatPanel(myReader)
    End Sub
    '
    Private Sub subReaderGoingOffline(ByVal aReader As CReader)
        RaiseEvent ReaderGoingOffline(aReader)
    End Sub
    Private Sub subReaderComingOnline(ByVal aReader As CReader)
        RaiseEvent ReaderComingOnline(aReader)
    End Sub

    Private Sub subReaderStatusChanged(ByVal aReader As CReader)
        RaiseEvent ReaderStatusChanged(aReader)
    End Sub

    Private Sub subReaderDoorForcedOpen(ByVal aReader As CReader)
        RaiseEvent ReaderDoorForcedOpen(aReader)
    End Sub
    Private Sub subReaderDoorForcedOpenHasBeenReset(ByVal aReader As CReader)
        RaiseEvent ReaderDoorForcedOpenHasBeenReset(aReader)
    End Sub
    Private Sub subReaderDoorLeftOpen(ByVal aReader As CReader)
        RaiseEvent ReaderDoorLeftOpen(aReader)
    End Sub
    Private Sub subReaderDoorLeftOpenHasClosed(ByVal aReader As CReader)
        RaiseEvent ReaderDoorLeftOpenHasClosed(aReader)
    End Sub
    Private Sub subReaderFRXReceived(ByVal aReader As CReader)
        RaiseEvent ReaderFRXReceived(aReader)
    End Sub
    Private Sub subReaderFireReceived(ByVal aReader As CReader)
        RaiseEvent ReaderFireReceived(aReader)
    End Sub
    Private Sub subReaderPanicReceived(ByVal aReader As CReader)
        RaiseEvent ReaderPanicReceived(aReader)
    End Sub
End Class
