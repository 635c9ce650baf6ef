' Decides whether an employee may pass at an area at the transaction time, using three tables read
' into memory: employee to access group, area and group to time period, and the time period
' windows. AllowAccess chains them: it takes the employee's enabled groups, then each group's
' periods for the area, then tests each period's day and time window, and writes an allowed or
' denied reason onto the head status request. The tables are loaded when CTimeBarring is built and
' are replaced whole by the Refresh methods, so database changes appear only after a refresh. A
' Shared mutex serialises construction and refresh.
Option Explicit On
Imports DatabaseManager
Imports System.Threading
Imports ADODB
Public Class CTimeBarring

    ''' <summary>
    ''' Shared, so construction and refresh wait on each other across all instances; the lookup
    ''' methods do not take it and use whichever table object the field holds.
    ''' </summary>
    Private Shared _mu As New Mutex

    Dim _AccessGroupEmpTable As CAccessGroupEmpTable
    Dim _AccessTable As CAccessTable
    Dim _TimePeriodsTable As CTimePeriodsTable
    Enum TimeBarringTablesEnum
        Access
        AccessGroupEmp
        TimePeriods
    End Enum

    Public Sub New()
        Try
            _mu.WaitOne()
            _AccessGroupEmpTable = New CAccessGroupEmpTable
            _AccessTable = New CAccessTable
            _TimePeriodsTable = New CTimePeriodsTable
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' True only when the employee has at least one row in an enabled group; no rows, or only
    ''' disabled groups, leave the default False.
    ''' </summary>
    Public Function EmployeeHasTimeBarringAssociated(ByVal EmpID As Integer) As Boolean
        Dim retVal As Boolean
        Dim AccessGroups As ArrayList

        If _AccessGroupEmpTable.EmployeesAccessGroups(EmpID, AccessGroups) Then
            If Not AccessGroups.Count <= 0 Then
                Return True
            End If
        End If

        Return retVal
    End Function
    ''' <summary>
    '''  Returns if the transaction is allowed based on transaction time, employee and area ID.
    ''' </summary>
    ''' <param name="EmpID"></param>
    ''' <param name="AreaID"></param>
    Public Function AllowAccess(ByVal EmpID As Integer, ByVal AreaID As Integer, ByRef HeadStatusRequest As Objects.Commands.CComHeadStatusRequest) As Boolean
        Dim retVal As Boolean = False

        Dim AccessGroups As ArrayList

        ' There are three outcomes. An employee with no group rows is allowed, because
        ' time-barring does not apply. One whose groups are all disabled is denied. Otherwise
        ' access is allowed once any enabled group has no periods for this area or has a period
        ' containing the transaction time. Example: groups {2, 4}, group 2 has period 7 (Monday
        ' 08:00-17:00), group 4 has none for the area; a Sunday transaction fails period 7, but
        ' group 4 allows it.
        If _AccessGroupEmpTable.EmployeesAccessGroups(EmpID, AccessGroups) Then

            If Not AccessGroups.Count <= 0 Then
                For Each AccessGroupID As Integer In AccessGroups
                    Dim TimePeriods As ArrayList = _AccessTable.GetTimePeriods(AreaID, AccessGroupID)

                    If TimePeriods.Count > 0 Then
                        For Each TimePeriodID As Integer In TimePeriods
                            If _TimePeriodsTable.TimedAccessAllowed(TimePeriodID, HeadStatusRequest.TransactionTime) Then
                                retVal = True
                                Exit For
                            End If
                        Next
                        ' The inner Exit For leaves only the period loop; this check also stops
                        ' the group loop once a period has matched.
                        If retVal Then Exit For
                    Else
                        'No time periods exist for this area and access group. 
                        'No timebarring is in effect for this given AG / Area
                        retVal = True
                        Exit For
                    End If
                Next
                ' A reason is written only when the employee has group rows; with no rows only
                ' True is returned and HeadStatusRequest is left untouched.
                If retVal Then
                    HeadStatusRequest.SetAccessAllowedReason(Objects.Commands.CComHeadStatusRequest.AccessAllowedInfoEnum.Time_Barring_Enabled, "")
                Else
                    'Deny traffic
                    HeadStatusRequest.SetAccessDeniedReason(Objects.Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Time_Barred, "Time-barring in effect")
                End If
            Else
                'Deny Access:  Access groups access disabled?
                HeadStatusRequest.SetAccessDeniedReason(Objects.Commands.CComHeadStatusRequest.AccessDeniedReasonEnum.Time_Barred, "Access groups access disabled?")
            End If
        Else
            'Allow Access: Time-barring not enabled.
            retVal = True
        End If

        Return retVal
    End Function

#Region "Refresh"
    ''' <summary>
    ''' Each Refresh method reloads one table with a full query and replaces its field, leaving the
    ''' other two tables as they were.
    ''' </summary>
    Public Sub RefreshAccessTable()
        Try
            _mu.WaitOne()
            _AccessTable = New CAccessTable
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Sub RefreshAccessGroupEmpTable()
        Try
            _mu.WaitOne()
            _AccessGroupEmpTable = New CAccessGroupEmpTable
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub

    Public Sub RefreshTimePeriodsTable()
        Try
            _mu.WaitOne()
            _TimePeriodsTable = New CTimePeriodsTable
        Finally
            _mu.ReleaseMutex()
        End Try
    End Sub
#End Region

#Region "Offline Time-Barring Databases"
    ''' <summary>
    ''' Rows of accessgroupemp joined to accessgroups, so each employee-group link carries the
    ''' group's DISABLED flag as converted by CObject.BoolCharConversion.
    ''' </summary>
    Private Class CAccessGroupEmpTable
        Private Class CAccessGroupEmpRecord
            Public Sub New(ByVal AccessGroupID As Integer, ByVal EmpID As Integer, ByVal Disabled As Boolean)
                Me.New()

                _AccessGroupID = AccessGroupID
                _EmpID = EmpID
                _Disabled = Disabled
            End Sub
            Private Sub New()

            End Sub

            Private _AccessGroupID As Integer
            Property AccessGroupID() As Integer
                Get
                    Return _AccessGroupID
                End Get
                Set(ByVal Value As Integer)
                    _AccessGroupID = Value
                End Set
            End Property

            Private _EmpID As Integer
            Property EmpID() As Integer
                Get
                    Return _EmpID
                End Get
                Set(ByVal Value As Integer)
                    _EmpID = Value
                End Set
            End Property

            Private _Disabled As Integer
            Property Disabled() As Boolean
                Get
                    Return _Disabled
                End Get
                Set(ByVal Value As Boolean)
                    _Disabled = Value
                End Set
            End Property
        End Class

        Private Records As New ArrayList
        Public Sub New()

            Dim DatabaseManager As CDatabaseManager = CDatabaseManager.GetInstance
            Dim MyRecordSet As CRecordSet = DatabaseManager.GetRecordSet
            Dim SQLString As String
            SQLString = "select age.*, ag.DISABLED from accessgroupemp age join accessgroups ag on age.ACCESSGROUPID = ag.ID"
            MyRecordSet.Open(SQLString, DatabaseManager.getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            Do Until MyRecordSet.EOF
                Records.Add(New CAccessGroupEmpRecord(CType(MyRecordSet.FieldValue("AccessGroupID"), Integer), _
                                                      CType(MyRecordSet.FieldValue("EmpID"), Integer), _
                                                      CObject.BoolCharConversion(MyRecordSet.FieldValue("Disabled", 0)) _
                                                      ))
                MyRecordSet.MoveNext()
            Loop
            MyRecordSet.Close()
            MyRecordSet = Nothing
        End Sub
        'Returns if time-barring is enabled for employee ID.
        Public Function EmployeesAccessGroups(ByVal EmpID As Integer, ByRef pEmployeesAccessGroups As ArrayList) As Boolean
            Dim retVal As Boolean = False
            pEmployeesAccessGroups = New ArrayList

            For Each AccessGroupEmpRecord As CAccessGroupEmpRecord In Me.Records
                If AccessGroupEmpRecord.EmpID = EmpID Then
                    retVal = True
                    If AccessGroupEmpRecord.Disabled = False Then
                        pEmployeesAccessGroups.Add(AccessGroupEmpRecord.AccessGroupID)
                    End If
                End If
            Next
            Return retVal
        End Function

    End Class

    ''' <summary>
    ''' Holds every row of the access table. GetTimePeriods filters on both area and group and
    ''' returns the matching TimePeriodIDs in table order. An empty result is what AllowAccess reads
    ''' as no restriction.
    ''' </summary>
    Private Class CAccessTable
        Private Class CAccessTableRecord
            Public Sub New(ByVal ID As Integer, ByVal AreaID As Integer, ByVal AccessGroupID As Integer, ByVal TimePeriodID As Integer)
                Me.New()

                _ID = ID
                _AreaID = AreaID
                _AccessGroupID = AccessGroupID
                _TimePeriodID = TimePeriodID
            End Sub
            Private Sub New()

            End Sub

            Private _ID As Integer
            Property ID() As Integer
                Get
                    Return _ID
                End Get
                Set(ByVal Value As Integer)
                    _ID = Value
                End Set
            End Property

            Private _AreaID As Integer
            Property AreaID() As Integer
                Get
                    Return _AreaID
                End Get
                Set(ByVal Value As Integer)
                    _AreaID = Value
                End Set
            End Property
            Private _AccessGroupID As Integer
            Property AccessGroupID() As Integer
                Get
                    Return _AccessGroupID
                End Get
                Set(ByVal Value As Integer)
                    _AccessGroupID = Value
                End Set
            End Property
            Private _TimePeriodID As Integer
            Property TimePeriodID() As Integer
                Get
                    Return _TimePeriodID
                End Get
                Set(ByVal Value As Integer)
                    _TimePeriodID = Value
                End Set
            End Property
        End Class

        Private Records As ArrayList
        Public Sub New()
            Dim DatabaseManager As CDatabaseManager = CDatabaseManager.GetInstance
            Dim MyRecordSet As CRecordSet = DatabaseManager.GetRecordSet
            Records = New ArrayList
            MyRecordSet.Open("Select * from access", DatabaseManager.getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            Do Until MyRecordSet.EOF
                Records.Add(New CAccessTableRecord(CType(MyRecordSet.FieldValue("ID"), Integer), _
                                                   CType(MyRecordSet.FieldValue("AreaID"), Integer), _
                                                   CType(MyRecordSet.FieldValue("AccessGroupID"), Integer), _
                                                   CType(MyRecordSet.FieldValue("TimePeriodID"), Integer) _
                                                   ))
                MyRecordSet.MoveNext()
            Loop
            MyRecordSet.Close()
            MyRecordSet = Nothing
        End Sub
        Public Function GetTimePeriods(ByVal AreaID As Integer, ByVal AccessGroupID As Integer) As ArrayList
            Dim retVal As New ArrayList
            For Each AccessRecord As CAccessTableRecord In Me.Records
                If AccessRecord.AccessGroupID = AccessGroupID And _
                    AccessRecord.AreaID = AreaID Then

                    retVal.Add(AccessRecord.TimePeriodID)
                End If
            Next
            Return retVal
        End Function
    End Class

    ''' <summary>
    ''' Time period windows, each joined to its day name from DAYSOFTHEWEEK. TimedAccessAllowed is
    ''' True if any loaded row with the given ID contains the transaction time, and False for an ID
    ''' that is not loaded.
    ''' </summary>
    Private Class CTimePeriodsTable
        Public Class CTimePeriodRecord
            Public Sub New(ByVal pID As Integer, ByVal pTimeIn As DateTime, ByVal pTimeOut As DateTime, ByVal pAccessDay As String)
                _ID = pID
                _TimeIn = pTimeIn
                _TimeOut = pTimeOut
                _AccessDay = pAccessDay
            End Sub

            Private Sub New()

            End Sub

            Private _ID As Integer
            Public Property ID() As Integer
                Get
                    Return _ID
                End Get
                Set(ByVal value As Integer)
                    _ID = value
                End Set
            End Property

            Private _TimeIn As DateTime
            Public Property TimeIn() As DateTime
                Get
                    Return _TimeIn
                End Get
                Set(ByVal value As DateTime)
                    _TimeIn = value
                End Set
            End Property

            Private _TimeOut As DateTime
            Public Property TimeOut() As DateTime
                Get
                    Return _TimeOut
                End Get
                Set(ByVal value As DateTime)
                    _TimeOut = value
                End Set
            End Property

            Private _AccessDay As String
            Public Property AccessDay() As String
                Get
                    Return _AccessDay
                End Get
                Set(ByVal value As String)
                    _AccessDay = value
                End Set
            End Property

            ''' <summary>
            ''' Compares the stored day name, upper-cased, with the transaction's day. Group names
            ''' cover several days: WEEK DAYS uses the DayOfWeek order Sunday = 0 through Saturday =
            ''' 6, so Monday to Friday is a range. Any other name gives False, and AccessDay must
            ''' not be Nothing because ToUpper is called on it.
            ''' </summary>
            Private Function CheckCorrectDay(ByVal myDayOfWeek As DayOfWeek) As Boolean
                Select Case AccessDay.ToUpper
                    Case "SUNDAY"
                        If myDayOfWeek = DayOfWeek.Sunday Then
                            Return True
                        End If
                    Case "MONDAY"
                        If myDayOfWeek = DayOfWeek.Monday Then
                            Return True
                        End If
                    Case "TUESDAY"
                        If myDayOfWeek = DayOfWeek.Tuesday Then
                            Return True
                        End If
                    Case "WEDNESDAY"
                        If myDayOfWeek = DayOfWeek.Wednesday Then
                            Return True
                        End If
                    Case "THURSDAY"
                        If myDayOfWeek = DayOfWeek.Thursday Then
                            Return True
                        End If
                    Case "FRIDAY"
                        If myDayOfWeek = DayOfWeek.Friday Then
                            Return True
                        End If
                    Case "SATURDAY"
                        If myDayOfWeek = DayOfWeek.Saturday Then
                            Return True
                        End If
                    Case "EVERY DAY"
                        Return True
                    Case "WEEK DAYS"
                        If myDayOfWeek >= DayOfWeek.Monday And myDayOfWeek <= DayOfWeek.Friday Then
                            Return True
                        End If
                    Case "WEEKEND DAYS"
                        If myDayOfWeek = DayOfWeek.Sunday Or myDayOfWeek = DayOfWeek.Saturday Then
                            Return True
                        End If
                End Select
                Return False
            End Function

            ''' <summary>
            ''' The day tested is the transaction's own day, also in the part of a window after
            ''' midnight. For a Monday 18:00-07:00 period, Monday 23:00 and Monday 03:00 pass, but
            ''' Tuesday 03:00 is judged only against Tuesday's periods.
            ''' </summary>
            Public Function WithinTimePeriod(ByVal txTime As DateTime) As Boolean
                'DO Day section
                If CheckCorrectDay(txTime.DayOfWeek) Then
                    ' Only the times of day are compared here, so the dates stored with TimeIn
                    ' and TimeOut do not decide which branch runs.
                    If Me.TimeOut.TimeOfDay >= Me.TimeIn.TimeOfDay Then
                        'TX Time is during the same day
                        If txTime.TimeOfDay.Subtract(TimeIn.TimeOfDay).TotalSeconds > 0 And _
                        TimeOut.TimeOfDay.Subtract(txTime.TimeOfDay).TotalSeconds > 0 Then
                            ' Both ends are exclusive: for 08:00-17:00, exactly 08:00:00 gives
                            ' zero seconds and fails, while 12:30 passes. Equal TimeIn and TimeOut
                            ' take this branch and can never pass.
                            Return True
                        End If
                    Else
                        'TimeIn was the previous day 6pm-7am, therefore crossed midnight.
                        'TX Time is from TimeIn until midnight
                        If txTime.TimeOfDay.Subtract(TimeIn.TimeOfDay).TotalSeconds > 0 Or _
                        TimeOut.TimeOfDay.Subtract(txTime.TimeOfDay).TotalSeconds > 0 Then
                            'TX Time is from Midnight until TimeOut
                            Return True
                        End If
                    End If
                End If
                ' In the overnight branch either test is enough: for 18:00-07:00, 23:00 passes the
                ' first, 03:00 the second, and 12:00 neither, so it falls through to False.
                Return False
            End Function
        End Class

        Private Records As New ArrayList
        Public Sub New()
            Dim DatabaseManager As CDatabaseManager = CDatabaseManager.GetInstance
            Dim MyRecordSet As CRecordSet = DatabaseManager.GetRecordSet
            ' TimeIn and TimeOut are read as DateTime, but WithinTimePeriod uses only their time
            ' of day.
            Dim SQLStr As String = "select t1.id, t1.TIMEIN, t1.TIMEOUT, dayname from timeperiods t1 join DAYSOFTHEWEEK on daysoftheweek.ID = t1.DAYOFWEEKID"
            MyRecordSet.Open(SQLStr, DatabaseManager.getConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            Do Until MyRecordSet.EOF
                Records.Add(New CTimePeriodRecord(CType(MyRecordSet.FieldValue("ID"), Integer), _
                                                  CType(MyRecordSet.FieldValue("TimeIn"), DateTime), _
                                                  CType(MyRecordSet.FieldValue("TimeOut"), DateTime), _
                                                  CType(MyRecordSet.FieldValue("dayname"), String) _
                                                  ))
                MyRecordSet.MoveNext()
            Loop
            MyRecordSet.Close()
            MyRecordSet = Nothing
        End Sub

        Public Function TimedAccessAllowed(ByVal TimePeriodID As Integer, ByVal TXTime As DateTime) As Boolean
            For Each TimePeriodRecord As CTimePeriodRecord In Me.Records
                If TimePeriodRecord.ID = TimePeriodID AndAlso _
                    TimePeriodRecord.WithinTimePeriod(TXTime) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
#End Region

End Class
