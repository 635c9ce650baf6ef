' Copies one tag's in-memory state into three database tables: its main row, one row per reader,
' and its four counter rows. Each class keeps the tag it is given and starts the inherited thread
' from its constructor. Each WriteInfo override opens the rows for that tag number, adds a row
' where none exists, and changes only the fields whose stored value differs from the tag. It saves
' with Update only when something changed. Any exception inside the Try is passed to ReportError
' as a Major error, with its message and stack trace, instead of being rethrown.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Security.AccessControl
Imports System.Diagnostics
Imports Singletons.CErrorManager
Imports Objects.CThreadSafeMember
Imports DatabaseManager

#Region "CWriteToEmpTagsTable"

Public Class CWriteToEmpTagsTable
    Inherits CWriteToDatabaseTable

    ''' <summary>
    ''' Tag whose fields are written; read by WriteInfo and flagged there once its row is saved.
    ''' </summary>
    Private _Tag As CTagObject

    Public Sub New(ByVal Tag As CTagObject)
        MyBase.New()

        ' The tag is stored before the thread is started, so anything that thread runs already
        ' sees it.
        _Tag = Tag

        _Thread.Start()
    End Sub

    Protected Overrides Sub WriteInfo()
        Try
            Dim RS As CRecordSet
            Dim SQL As String
            Dim bUpdate As Boolean = False

            RS = _DBMan.GetRecordSet

            ' Tag numbers are unique per row in this table, so the query yields either no row or
            ' the one row to compare against.
            SQL = "Select * from emptags where tagno=" & _Tag.TagNumber()

            RS.Open(SQL, _DBMan.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            ' When the tag has no row yet, a new one is added with TagNo set, and bUpdate forces
            ' the save even if no later field differs.
            If RS.RecordCount = 0 Then
                RS.AddNew()
                RS.FieldValue("TagNo") = _Tag.TagNumber
                bUpdate = True
            End If

            If RS.FieldValue("TagRights") <> _Tag.TagRights Then
                RS.FieldValue("TagRights") = _Tag.TagRights
                bUpdate = True
            End If

            If RS.FieldValue("IdentityNumber") <> _Tag.IdentityNumber Then
                RS.FieldValue("IdentityNumber") = _Tag.IdentityNumber
                bUpdate = True
            End If

            If RS.FieldValue("TagIndex") <> _Tag.TagIndex Then
                RS.FieldValue("TagIndex") = _Tag.TagIndex
                bUpdate = True
            End If

            If RS.FieldValue("CurrentAPBLevel") <> _Tag.CurrentAPBLevel Then
                RS.FieldValue("CurrentAPBLevel") = _Tag.CurrentAPBLevel
                bUpdate = True
            End If
            ' Boolean fields are stored as characters, so both sides are compared after going
            ' through BoolCharConversion.
            If RS.FieldValue("Deleted") <> CObject.BoolCharConversion(_Tag.Deleted) Then
                RS.FieldValue("Deleted") = CObject.BoolCharConversion(_Tag.Deleted)
                bUpdate = True
            End If

            ' Writing the row always leaves Changed holding the converted False value.
            If RS.FieldValue("Changed") <> CObject.BoolCharConversion(False) Then
                RS.FieldValue("Changed") = CObject.BoolCharConversion(False)
                bUpdate = True
            End If

            If bUpdate Then
                RS.Update()
            End If

            RS.Close()
            RS = Nothing

            ' The sync flag is cleared only after a successful write, so an exception earlier
            ' leaves it set.
            _Tag.SyncToDatabase(ChangeSourceEnum.Neither) = False
        Catch ex As Exception
            ReportError(ErrorLevels.Major, ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

End Class

#End Region

#Region "CWriteToTagsReadersTable"

Public Class CWriteToTagsReadersTable
    Inherits CWriteToDatabaseTable

    Private _Tag As CTagObject

    Public Sub New(ByVal Tag As CTagObject)
        MyBase.New()

        _Tag = Tag

        _Thread.Start()
    End Sub

    Protected Overrides Sub WriteInfo()
        Dim RS As CRecordSet = _DBMan.GetRecordSet
        Dim bUpdate As Boolean = False
        ' Head numbers of online and database readers start as the list of readers that may need a
        ' new row; this setup sits outside the Try, so a failure here is not reported by
        ' ReportError.
        Dim DatabaseReaders As ArrayList = CReadersSingleton.GetInstance.getOnlineAndDatabaseReaders
        Dim TagReadersList As New ArrayList

        For Each r As CReader In DatabaseReaders
            TagReadersList.Add(r.HeadNumber)
        Next

        Try
            RS.Open("Select * from tagsreaders where tagno=" & _Tag.TagNumber(), _DBMan.getConnection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' Each existing row for the tag is matched to the tag's record for its ReaderID, and
            ' that ID is removed from the list. For example, with readers 1, 2 and 3 and stored
            ' rows for 1 and 3, only 2 is left afterwards for the insert loop.
            While Not RS.EOF
                Dim TagReader As CTagReaderRecord = _Tag.TagReaderRecords(RS.FieldValue("ReaderID"))
                TagReadersList.Remove(RS.FieldValue("ReaderID"))
                ' Rows for readers with no record on the tag are left as they are: never changed
                ' and never deleted.
                If TagReader IsNot Nothing Then
                    'need to check with records that have been updated, that no extra updates have been made
                    If RS.FieldValue("Access") <> CObject.BoolCharConversion(TagReader.AllowAccess) Then
                        RS.FieldValue("Access") = CObject.BoolCharConversion(TagReader.AllowAccess)
                        bUpdate = True
                    End If

                    If RS.FieldValue("LimitedUsesCounter") <> TagReader.LimitedUsesCounter Then
                        RS.FieldValue("LimitedUsesCounter") = TagReader.LimitedUsesCounter
                        bUpdate = True
                    End If

                    If RS.FieldValue("APBLevel") <> TagReader.APBLevel Then
                        RS.FieldValue("APBLevel") = TagReader.APBLevel
                        bUpdate = True
                    End If

                    If RS.FieldValue("APBEnabled") <> CObject.BoolCharConversion(TagReader.APBEnabled) Then
                        RS.FieldValue("APBEnabled") = CObject.BoolCharConversion(TagReader.APBEnabled)
                        bUpdate = True
                    End If

                    If RS.FieldValue("LimitedUsesEnabled") <> CObject.BoolCharConversion(TagReader.LimitedUsesEnabled) Then
                        RS.FieldValue("LimitedUsesEnabled") = CObject.BoolCharConversion(TagReader.LimitedUsesEnabled)
                        bUpdate = True
                    End If

                    If RS.FieldValue("APBInOut") <> TagReader.GetAPBUpDownString Then
                        RS.FieldValue("APBInOut") = TagReader.GetAPBUpDownString
                        bUpdate = True
                    End If

                    If RS.FieldValue("APBStructuredFreeFall") <> TagReader.GetAPBStructuredFreefallString Then
                        RS.FieldValue("APBStructuredFreeFall") = TagReader.GetAPBStructuredFreefallString
                        bUpdate = True
                    End If

                    If RS.FieldValue("ControllerRelay") <> TagReader.Relay Then
                        RS.FieldValue("ControllerRelay") = TagReader.Relay
                        bUpdate = True
                    End If


                    If RS.FieldValue("OfflineAssociation") <> CObject.BoolCharConversion(TagReader.OfflineAssociation()) Then
                        RS.FieldValue("OfflineAssociation") = CObject.BoolCharConversion(TagReader.OfflineAssociation())
                        bUpdate = True
                    End If

                    If RS.FieldValue("TimedAPBEnabled") <> CObject.BoolCharConversion(TagReader.TimedAPBEnabled) Then
                        RS.FieldValue("TimedAPBEnabled") = CObject.BoolCharConversion(TagReader.TimedAPBEnabled)
                        bUpdate = True
                    End If

                    If RS.FieldValue("TimedAPBTime") <> TagReader.TimedAPBTime Then
                        RS.FieldValue("TimedAPBTime") = TagReader.TimedAPBTime
                        bUpdate = True
                    End If

                    ' Saves the current row before MoveNext, so each matched row is written while
                    ' it is still current.
                    If bUpdate Then
                        RS.Update()
                    End If
                End If

                RS.MoveNext()
            End While

            ' bUpdate is reset here so the insert loop decides on its own whether a final Update
            ' is needed.
            bUpdate = False
            'write the new tags;

            For Each I As Integer In TagReadersList
                Dim TagReader As CTagReaderRecord = _Tag.TagReaderRecords(I)
                ' A reader that is left in the list but has no record on the tag gets no row.
                If TagReader IsNot Nothing Then
                    bUpdate = True
                    RS.AddNew()

                    ' A new row is filled with every column from the tag's record, using the same
                    ' conversions as the update branch above.
                    RS.FieldValue("TagNo") = _Tag.TagNumber
                    RS.FieldValue("ReaderID") = TagReader.HeadNumber
                    RS.FieldValue("Access") = CObject.BoolCharConversion(TagReader.AllowAccess)
                    RS.FieldValue("LimitedUsesCounter") = TagReader.LimitedUsesCounter
                    RS.FieldValue("APBLevel") = TagReader.APBLevel
                    RS.FieldValue("APBEnabled") = CObject.BoolCharConversion(TagReader.APBEnabled)
                    RS.FieldValue("LimitedUsesEnabled") = CObject.BoolCharConversion(TagReader.LimitedUsesEnabled)
                    RS.FieldValue("APBInOut") = TagReader.GetAPBUpDownString
                    RS.FieldValue("APBStructuredFreeFall") = TagReader.GetAPBStructuredFreefallString
                    RS.FieldValue("ControllerRelay") = TagReader.Relay
                    RS.FieldValue("OfflineAssociation") = CObject.BoolCharConversion(TagReader.OfflineAssociation)
                    RS.FieldValue("TimedAPBEnabled") = CObject.BoolCharConversion(TagReader.TimedAPBEnabled)
                    RS.FieldValue("TimedAPBTime") = TagReader.TimedAPBTime

                End If
            Next

            ' A single Update follows the loop, so it runs only if at least one row was added.
            If bUpdate Then
                RS.Update()
            End If

            RS.Close()
            RS = Nothing
        Catch ex As Exception
            ReportError(ErrorLevels.Major, ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
End Class

#End Region

#Region "CWriteToTagsCountersTable"

Public Class CWriteToTagsCountersTable
    Inherits CWriteToDatabaseTable

    Private _Tag As CTagObject

    Public Sub New(ByVal Tag As CTagObject)
        MyBase.New()

        _Tag = Tag

        _Thread.Start()
    End Sub

    Protected Overrides Sub WriteInfo()
        Try
            Dim RS As CRecordSet = _DBMan.GetRecordSet
            Dim bUpdate As Boolean = False

            ' Counters are numbered 1 to 4 and each has its own row. For tag 57 the loop opens
            ' tagno=57 and counternumber=1, then 2, 3 and 4 in turn.
            For I As Integer = 1 To 4

                ' Reset for each counter, so a change in one counter does not cause another
                ' counter's row to be saved.
                bUpdate = False
                'need to check with records that have been updated, that no extra updates have been made

                Dim SQL As String = "Select * from tagscounters where tagno=" & _Tag.TagNumber() & " and counternumber=" & I

                RS.Open(SQL, _DBMan.getConnection, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


                ' A missing counter row is added with its key columns set, and the save is forced.
                If RS.RecordCount = 0 Then
                    RS.AddNew()
                    RS.FieldValue("TagNo") = _Tag.TagNumber
                    RS.FieldValue("CounterNumber") = I
                    bUpdate = True
                End If


                If RS.FieldValue("CounterCurrentValue") <> _Tag.CounterCurrentValue(I) Then
                    RS.FieldValue("CounterCurrentValue") = _Tag.CounterCurrentValue(I)
                    bUpdate = True
                End If


                If RS.FieldValue("CounterPreviousValue") <> _Tag.CounterPreviousValue(I) Then
                    RS.FieldValue("CounterPreviousValue") = _Tag.CounterPreviousValue(I)
                    bUpdate = True
                End If


                If RS.FieldValue("CounterName") <> _Tag.CounterName(I) Then
                    RS.FieldValue("CounterName") = _Tag.CounterName(I)
                    bUpdate = True
                End If

                ' Each counter is saved before the next one is opened. If an exception occurs
                ' partway through, the counters already written stay written.
                If bUpdate Then
                    RS.Update()
                End If
                ' The one record set is closed after each counter so it can be opened again with
                ' the next query.
                RS.Close()

            Next

            RS = Nothing
        Catch ex As Exception
            ReportError(ErrorLevels.Major, ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub
End Class

#End Region
