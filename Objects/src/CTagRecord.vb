''' <summary>
''' Packs one tag's access data into the byte record built by Value. The constructor does all the
''' database work. It reads the tag's per-reader rows to build the head bitmasks and 32 per-head APB
''' and limited-uses settings, then reads up to four limited-uses counters. Value only concatenates
''' the stored fields in a fixed order.
''' </summary>
Public Class CTagRecord

    Private _TagNumber As New CFrame()

    Private _IdentityNumber As New CFrame()
    Private _TagIndex As New CFrame()

    Private _RemoteHeadAssociation As Long
    Private _OfflineHeadAssociation As Long
    Private _ControllerInterface As Byte
    Private _TagRights As Byte
    Private _TimeZones As Byte
    Private _APBZoneStatus As Byte
    Private _LUCounter1 As New CFrame
    Private _LUCounter2 As New CFrame
    Private _LUCounter3 As New CFrame
    Private _LUCounter4 As New CFrame

    ''' <summary>
    ''' Holds indexes 0 to 31, one per head. A row's readerid of 1 to 32 maps to index readerid
    ''' minus 1.
    ''' </summary>
    Private HeadAPBLUSettings(31) As CAPBLimitedUsesSettings

    Private Sub New()

    End Sub

    Public Sub New(ByVal TagNumber As Long, ByVal TagRights As Byte, ByVal IdentityNumber As Integer, ByVal TagIndex As Integer, ByVal CurrentAPBLevel As Byte, ByVal DBMan As DatabaseManager.CDatabaseManager)
        Dim Counter As Integer
        Dim CounterValue As Object
        Dim RS As DatabaseManager.CRecordSet
        Dim b As Boolean = False
        Dim I As Integer, HeadNumber As Integer

        ' Every head starts with default settings, so a head without a tagsreaders row still
        ' yields a byte in Value.
        For I = HeadAPBLUSettings.GetLowerBound(0) To HeadAPBLUSettings.GetUpperBound(0)
            HeadAPBLUSettings(I) = New CAPBLimitedUsesSettings
        Next I

        Me._TagNumber.AppendWord(CCommandFrame.DecryptTagSerialNumber(TagNumber), 4)
        Me._IdentityNumber.AppendWord(IdentityNumber, 2)
        Me._TagIndex.AppendWord(TagIndex, 2)

        Me._APBZoneStatus = CByte(2 ^ CurrentAPBLevel - 1)
        Me._TagRights = TagRights

        RS = DBMan.GetRecordSet()
        RS.Open("Select * from tagsreaders where tagno=" & TagNumber & " ORDER BY ReaderID", DBMan.getConnection(), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
        Do While Not RS.EOF
            ' Example: readerid 3 gives HeadNumber 2, so bit value 4 is ORed into the remote or
            ' offline mask when that flag is set.
            HeadNumber = CInt(RS.FieldValue("readerid") - 1)
            If CObject.BoolCharConversion(RS.FieldValue("Access")) Then Me._RemoteHeadAssociation = Me._RemoteHeadAssociation Or (2 ^ HeadNumber)
            If CObject.BoolCharConversion(RS.FieldValue("OfflineAssociation")) Then Me._OfflineHeadAssociation = Me._OfflineHeadAssociation Or (2 ^ HeadNumber)
            If CObject.BoolCharConversion(RS.FieldValue("LimitedUsesEnabled")) Then
                HeadAPBLUSettings(HeadNumber) = New CAPBLimitedUsesSettings(CByte(RS.FieldValue("limitedusescounter")), CChar(RS.FieldValue("apbstructuredfreefall")), CChar(RS.FieldValue("apbinout")), CByte(RS.FieldValue("apblevel")), CObject.BoolCharConversion(RS.FieldValue("APBEnabled")))

            Else
                ' With limited uses off, the counter is passed as 0. The APB fields are taken from
                ' the row either way.
                HeadAPBLUSettings(HeadNumber) = New CAPBLimitedUsesSettings(0, CChar(RS.FieldValue("apbstructuredfreefall")), CChar(RS.FieldValue("apbinout")), CByte(RS.FieldValue("apblevel")), CObject.BoolCharConversion(RS.FieldValue("APBEnabled")))
            End If
            If CObject.BoolCharConversion(RS.FieldValue("LimitedUsesEnabled")) Or CObject.BoolCharConversion(RS.FieldValue("APBEnabled")) Then b = True

            ' Each row overwrites this value, so the one from the last row, which has the highest
            ' ReaderID, is kept.
            Me._ControllerInterface = CByte(RS.FieldValue("ControllerRelay"))
            RS.MoveNext()
        Loop

        ' Status becomes 128 when any row has limited uses or APB enabled, and 0 otherwise. This
        ' replaces the level-based value set earlier.
        If b Then Me._APBZoneStatus = 128 Else Me._APBZoneStatus = 0

        RS.Close()

        RS.Open("Select * from tagscounters where tagno=" & TagNumber & " ORDER BY CounterNumber", DBMan.getConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, -1)
        Counter = 1

        If RS.RecordCount > 0 Then
            ' Runs until the rows are used up and Counter has wrapped back to 1, so counters 1 to
            ' 4 each get a word per pass. Rows are expected in ascending CounterNumber order, and
            ' a missing number yields 0. Example: rows for counters 1 and 3 give value, 0, value,
            ' 0.
            Do While Not RS.EOF OrElse Counter <> 1
                If Not RS.EOF AndAlso RS.Fields("CounterNumber").Value = Counter Then
                    CounterValue = RS.FieldValue("CounterCurrentValue")
                    RS.MoveNext()
                Else
                    CounterValue = 0
                End If
                Select Case Counter
                    Case 1
                        Me._LUCounter1.AppendWord(CounterValue, 2)
                    Case 2
                        Me._LUCounter2.AppendWord(CounterValue, 2)
                    Case 3
                        Me._LUCounter3.AppendWord(CounterValue, 2)
                    Case 4
                        Me._LUCounter4.AppendWord(CounterValue, 2)
                End Select

                Counter += 1

                If Counter > 4 Then Counter = 1
            Loop
        Else
            ' With no counter rows, each counter still gets a single zero word, so all four
            ' counter fields exist for Value.
            Me._LUCounter1.AppendWord(0, 2)
            Me._LUCounter2.AppendWord(0, 2)
            Me._LUCounter3.AppendWord(0, 2)
            Me._LUCounter4.AppendWord(0, 2)
        End If
        RS.Close()
        RS = Nothing
    End Sub

    Public Function Value() As Byte()
        Dim TempFrame As CFrame
        Dim O As CFrame
        Dim I As Integer

        TempFrame = New CFrame(Me._TagIndex.GetReverseByteArray)
        TempFrame.AddRange(Me._TagNumber.GetReverseByteArray)
        TempFrame.AddRange(Me._IdentityNumber.GetReverseByteArray)
        ' O is reused: after the remote mask is added, SetFrame replaces its content with the
        ' offline mask.
        O = New CFrame(Bytes.WordToBytes(Me._RemoteHeadAssociation, 4))
        TempFrame.AddRange(O.GetReverseByteArray)
        O.SetFrame = Bytes.WordToBytes(Me._OfflineHeadAssociation, 4)
        TempFrame.AddRange(O.GetReverseByteArray)
        O = Nothing

        TempFrame.AppendByte(Me._ControllerInterface)
        TempFrame.AppendByte(Me._TagRights)
        TempFrame.AppendByte(Me._TimeZones)
        TempFrame.AppendByte(Me._APBZoneStatus)
        TempFrame.AddRange(Me._LUCounter1.GetReverseByteArray)
        TempFrame.AddRange(Me._LUCounter2.GetReverseByteArray)
        TempFrame.AddRange(Me._LUCounter3.GetReverseByteArray)
        TempFrame.AddRange(Me._LUCounter4.GetReverseByteArray)

        ' Appends one byte per head in head order, 32 in all, after the four counters.
        For I = Me.HeadAPBLUSettings.GetLowerBound(0) To Me.HeadAPBLUSettings.GetUpperBound(0)
            TempFrame.AppendByte(Me.HeadAPBLUSettings(I).Value)
        Next

        Return (TempFrame.GetByteArray)

    End Function


End Class
