' Builds one TRANSACTIONS row for a reader event such as a door alarm, a change of online state or
' an input, and inserts it. The constructor captures the reader, the event type and the time, and
' composes a comment from the reader's name, its head number and text chosen by event type. It
' then starts the inherited thread, so all fields must be set before that call. WriteInfo formats
' the INSERT from the captured fields and logs any failure to a file.
Imports Singletons

Public Class CWriteReaderInfoToTransactionsTable
    Inherits CWriteToDatabaseTable

    ''' <summary>
    ''' Each value is written as its number into TRANSACTIONTYPEID, so renumbering a member changes
    ''' what rows already stored mean.
    ''' </summary>
    Public Enum TransactionTypesEnum
        Tag = 1
        Door_Forced_Open = 2
        Door_Left_Open = 3
        Reader_Going_Off_Line = 4
        Reader_Coming_On_Line = 5
        Door_Forced_Open_Has_Been_Reset = 6
        Door_Left_Open_Has_Closed = 7
        FRX_Received = 8
        Panic_Input_Activated = 9
        Fire_Input_Activated = 10
    End Enum

    Private _TransactionType As TransactionTypesEnum
    Private _Time As Date
    Private _Comment As String
    Private _Reader As CReader

    Public Sub New(ByVal TransactionTime As Date, ByVal Reader As CReader, ByVal TransactionType As TransactionTypesEnum)

        _TransactionType = TransactionType
        _Reader = Reader
        _Time = TransactionTime
        ' Every event text is appended to this prefix, e.g. reader "Front" on head 3 gives "Front
        ' (3) " and then "Front (3) forced open.".
        _Comment = _Reader.ReaderName(CThreadSafeMember.ChangeSourceEnum.NotSet) & " (" & _Reader.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) & ") "
        Select Case _TransactionType
            Case TransactionTypesEnum.Door_Forced_Open
                ' For forced-open and left-open events, the reader's recorded time replaces the
                ' TransactionTime argument.
                _Time = _Reader.DoorForcedOpenTime
                _Comment &= "forced open."
            Case TransactionTypesEnum.Door_Left_Open
                _Time = _Reader.DoorLeftOpenTime
                _Comment &= "left open."
            Case TransactionTypesEnum.Reader_Coming_On_Line
                _Comment &= "coming online."
            Case TransactionTypesEnum.Reader_Going_Off_Line
                _Comment &= "going offline."
            Case TransactionTypesEnum.Door_Forced_Open_Has_Been_Reset
                _Comment &= "forced open alarm been reset after " & TimeSpanToString(_Reader.DoorForcedOpenDuration) & "."
            Case TransactionTypesEnum.Door_Left_Open_Has_Closed
                _Comment &= "left open has closed after " & TimeSpanToString(_Reader.DoorLeftOpenDuration) & "."
            Case TransactionTypesEnum.FRX_Received
                _Comment &= "has received a Free Exit Pulse."
            Case TransactionTypesEnum.Fire_Input_Activated
                _Comment &= "has the Fire Alarm Activated."
            Case TransactionTypesEnum.Panic_Input_Activated
                _Comment &= "has the Panic Alarm Activated."
            Case Else
                ' Tag and any unlisted value land here, and the whole comment is replaced, reader
                ' prefix included; Tag gives "No comment set for TransactionType=1".
                _Comment = "No comment set for TransactionType=" & _TransactionType
        End Select

        ' A background thread does not keep the process alive. Start comes last so the thread sees
        ' every field already set.
        _Thread.IsBackground = True
        _Thread.Start()
    End Sub

    Protected Overloads Overrides Sub WriteInfo()
        Dim SDatabase As String
        Dim ex As Exception

        Try
            ' Doubling single quotes keeps the comment inside its SQL literal. TAGNO is always 0
            ' for reader events.
            SDatabase = "INSERT INTO TRANSACTIONS (READERID, TRANSACTIONTIME, COMMENTS, TRANSACTIONTYPEID, READERINTERNALHEADNUMBER, TAGNO) VALUES (" _
                       & _Reader.ID(CThreadSafeMember.ChangeSourceEnum.NotSet) & ",'" _
                       & DateToString(_Time) & "' ,'" _
                       & Replace(_Comment, "'", "''") & "', " _
                       & _TransactionType & ", " _
                       & _Reader.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) & ", 0)"

            _DBMan.Execute(SDatabase)
        Catch ex
            ' The error is logged to the file. This runs on its own thread, which has no caller to
            ' rethrow to.
            CErrorManager.WriteToFile("CWriteReaderInfoToTransactionsTable_WriteInfo: " & ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Sub
End Class
