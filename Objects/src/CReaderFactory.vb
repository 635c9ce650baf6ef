''' <summary>
''' Builds CReader objects from a reader ID, a head number or a recordset row. It returns a
''' CController for head number 0 and a plain CReader otherwise. FromID runs the lookup query and
''' hands the resulting row to FromRecordSet.
''' </summary>
Public Class CReaderFactory
    Public Shared Function FromID(ByVal dbID As Integer) As CReader
        Dim DBMan As DatabaseManager.CDatabaseManager
        Dim RS As DatabaseManager.CRecordSet

        Try
            DBMan = DatabaseManager.CDatabaseManager.GetInstance
            RS = DBMan.GetRecordSet()
            RS.Open("Select * from readers where " & CReader.DBFieldName.ID.ToString & " = " & dbID, DBMan.getConnection(), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
            If RS.RecordCount > 0 Then
                Return (CReaderFactory.FromRecordSet(RS))
            Else
                ' An unmatched ID is raised as an error rather than returned as Nothing, and the
                ' Finally block still closes the recordset.
                Throw New System.ApplicationException("Reader with ID=" & dbID & " does not exist in the database.")
            End If
        Catch ex As System.Exception
            Throw ex
        Finally
            ' RS is still Nothing if getting the manager or the recordset failed, so the close is
            ' guarded.
            If Not RS Is Nothing Then
                RS.Close()
                RS = Nothing
            End If
        End Try

    End Function
    Public Shared Function FromHeadNumber(ByVal HeadNumber As Integer) As CReader
        Try
            If HeadNumber = 0 Then
                Return (New CController())
            Else
                Return (New CReader(HeadNumber))
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads only the current row. The caller keeps ownership of rs, which is neither advanced nor
    ''' closed here.
    ''' </summary>
    Public Shared Function FromRecordSet(ByVal rs As DatabaseManager.CRecordSet) As CReader
        ' Same head-0 rule as FromHeadNumber, applied to the current row's HeadNumber column.
        If rs.FieldValue(CReader.DBFieldName.HeadNumber.ToString) = 0 Then
            Return (New CController(rs))
        Else
            Return (New CReader(rs))
        End If
    End Function
End Class
