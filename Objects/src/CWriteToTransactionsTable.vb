' Records a tag read reported by a head status request as a TRANSACTIONS row. The constructor
' stores the request and starts the inherited thread. WriteInfo looks up the tag's employee, then
' resolves the head address to a reader ID through the readers singleton, refreshing that list
' once if the address is missing. It then inserts one row. An unresolved head gets READERID -1 and
' a "not found" comment with the short denial reason. A resolved head gets its ID and the verbose
' reason. Failures are logged to a file, and the recordset is closed on both paths.
Imports Objects.Commands
Imports Singletons

Public Class CWriteToTransactionsTable
    Inherits CWriteToDatabaseTable

    ''' <summary>
    ''' Supplies the tag number, head address, time, access flag, ack status and both denial reasons
    ''' used in the insert.
    ''' </summary>
    Private _HeadStatusRequest As CComHeadStatusRequest

    Public Sub New(ByVal HeadStatusRequest As CComHeadStatusRequest)
        _HeadStatusRequest = HeadStatusRequest
        _Thread.Start()
    End Sub

    Protected Overloads Overrides Sub WriteInfo()
        Dim RecSet As DatabaseManager.CRecordSet
        Dim SelectStatement As String
        Dim SDatabase As String
        ' These defaults (0 and empty strings) go into the row when no employee owns the tag, so
        ' unknown tags are still recorded.
        Dim TagNumber As Long = 0
        Dim EmployeeNumber As String = ""
        Dim KnownAs As String = ""
        Dim LastName As String = ""
        Dim FirstName As String = ""
        Dim EmployeeID As Long = 0
        Dim DeviceAddress As Integer = 0
        Dim ReaderID As Long
        ' The time comes from the request, not from when the insert runs.
        Dim TransactionDateTime As Date = _HeadStatusRequest.TransactionTime

        Dim Readers As CReadersSingleton = CReadersSingleton.GetInstance
        Dim Tags As CTagObjects = CTagObjects.GetInstance

        Try
            RecSet = _DBMan.GetRecordSet
            TagNumber = _HeadStatusRequest.TagSerialNumber
            DeviceAddress = _HeadStatusRequest.HeadAddress
            Dim TransactionTimeString As String = DateToString(TransactionDateTime)

            SelectStatement = "SELECT e2.KNOWNAS, E2.FIRSTNAME, E2.LASTNAME, e2.EMPLOYEENUMBER, e2.ID FROM EMPTAGS E6 JOIN EMPLOYEES E2 ON E6.EMPID = E2.ID WHERE TAGNO=" & TagNumber
            ' A static cursor gives ADO a real RecordCount; a forward-only cursor would report -1
            ' and fail the check below.
            RecSet.Open(SelectStatement, _DBMan.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
            ' If several employees share the tag, only the first row returned is used.
            If RecSet.RecordCount > 0 Then
                KnownAs = RecSet.FieldValue("KNOWNAS", Nothing)
                FirstName = RecSet.FieldValue("FIRSTNAME", Nothing)
                LastName = RecSet.FieldValue("LASTNAME", Nothing)
                EmployeeNumber = RecSet.FieldValue("EMPLOYEENUMBER", Nothing)
                EmployeeID = RecSet.FieldValue("ID", Nothing)
            End If

            ' An ID of -1 marks a head address that is not in the reader list. The list is
            ' refreshed once and the lookup is retried. A head outside the list, such as the
            ' take-up head (254), has no reader and counts as -1 too.
            ReaderID = If(Readers.GetReader(DeviceAddress) Is Nothing, -1, Readers.GetReader(DeviceAddress).ID(CThreadSafeMember.ChangeSourceEnum.NotSet))

            If ReaderID = -1 Then
                ' Reloads the reader list so a head added since the last load can resolve on the
                ' retry.
                CReadersSingleton.RefreshReaders()
                ReaderID = If(Readers.GetReader(DeviceAddress) Is Nothing, -1, Readers.GetReader(DeviceAddress).ID(CThreadSafeMember.ChangeSourceEnum.NotSet))
                If ReaderID = -1 Then
                    ' For head 254 this comment starts "Remote Slave Head Number 254 not found in
                    ' database. ", then the short reason. PROJECTID 0, CHANGED '' and CHANGEDBY 0
                    ' are fixed. TRANSFERALLOWED comes from AccessAllowed, and ERROR holds the ack
                    ' status name with underscores turned to spaces.
                    SDatabase = "INSERT INTO TRANSACTIONS " _
                               & "(READERID, TAGNO, TRANSACTIONTIME, COMMENTS, " _
                               & "PROJECTID, CHANGED, CHANGEDBY, TRANSFERALLOWED, ERROR, " _
                               & "TRANSACTIONTYPEID, EMPID, EMPLASTNAME, EMPFIRSTNAME, " _
                               & "EMPKNOWNAS, EMPNO, READERINTERNALHEADNUMBER) " _
                               & "VALUES " _
                               & "(-1," & TagNumber & ", '" _
                               & TransactionTimeString & "','Remote Slave Head Number " _
                               & DeviceAddress & " not found in database. " & Replace(_HeadStatusRequest.ShortAccessDeniedReason, "'", "''") & "', " _
                               & "0,'',0,'" & CObject.BoolCharConversion(_HeadStatusRequest.AccessAllowed) & "','" _
                               & _HeadStatusRequest.AckStatus.ToString.Replace("_", " ") & "'," _
                               & CWriteReaderInfoToTransactionsTable.TransactionTypesEnum.Tag & "," _
                               & EmployeeID & ", '" & Replace(LastName, "'", "''") & "','" & Replace(FirstName, "'", "''") & "','" _
                               & Replace(KnownAs, "'", "''") & "','" & Replace(EmployeeNumber, "'", "''") & "'," & DeviceAddress & ")"
                End If
            End If

            ' This branch is reached when the first lookup or the retry finds the reader. Together
            ' with the branch above, SDatabase is assigned on every path.
            If ReaderID <> -1 Then
                SDatabase = "INSERT INTO TRANSACTIONS " _
                           & "(READERID, TAGNO, TRANSACTIONTIME, COMMENTS, " _
                           & "PROJECTID, CHANGED, CHANGEDBY, TRANSFERALLOWED, ERROR, " _
                           & "TRANSACTIONTYPEID, EMPID, EMPLASTNAME, EMPFIRSTNAME, " _
                           & "EMPKNOWNAS, EMPNO, READERINTERNALHEADNUMBER) " _
                           & "VALUES (" _
                           & ReaderID & "," _
                           & TagNumber & ", '" & TransactionTimeString & "','" _
                           & Replace(_HeadStatusRequest.VerboseAccessDeniedReason, "'", "''") & "', " _
                           & "0,'',0,'" & CObject.BoolCharConversion(_HeadStatusRequest.AccessAllowed) & "','" _
                           & _HeadStatusRequest.AckStatus.ToString.Replace("_", " ") & "'," _
                           & CWriteReaderInfoToTransactionsTable.TransactionTypesEnum.Tag & "," _
                           & EmployeeID & ", '" & Replace(LastName, "'", "''") & "','" & Replace(FirstName, "'", "''") & "','" _
                           & Replace(KnownAs, "'", "''") & "','" & Replace(EmployeeNumber, "'", "''") & "'," & DeviceAddress & ")"
            End If

            ' Exactly one INSERT runs per request. TRANSACTIONTYPEID is always Tag (1) here.
            _DBMan.Execute(SDatabase)

            ' The recordset is closed after the insert succeeds. On an exception, Finally
            ' closes it before dropping the reference.
            If Not RecSet Is Nothing AndAlso RecSet.State = ADODB.ObjectStateEnum.adStateOpen Then
                RecSet.Close()
            End If

        Catch ex As Exception
            ' The error is logged to the file. This runs on its own thread, which has no caller to
            ' rethrow to.
            CErrorManager.WriteToFile("WriteInfoToDatabase: " & ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        Finally
            ' After a successful insert the recordset is already closed, so this only acts when an
            ' exception skipped the close above.
            If Not RecSet Is Nothing AndAlso RecSet.State = ADODB.ObjectStateEnum.adStateOpen Then
                RecSet.Close()
            End If
            ' The reference is dropped on every exit, success or failure.
            RecSet = Nothing
        End Try

    End Sub


End Class
