' Base class for access time periods that load from and save to the TimePeriods table, with
' concrete types for weekly, annual and once-off windows. Records are built through the shared
' Initialise overloads, which choose the subclass from the TimePeriodType column and then fill the
' fields through Instantiate. Save writes the same columns back and assigns the new ID after an
' insert. ModifyTo copies every field into a different subclass, and subclasses supply only the
' access test and their own list view columns.
Imports System.Windows.Forms
Imports Singletons

<Serializable()> Public MustInherit Class CTimePeriodBase

    Private _AccessType As PreventAllowAccessEnum
    Private _AppliesToAllTags As Boolean
    ''' <summary>
    ''' -1 marks a period with no database row yet, so Save inserts it.
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' Protected so that subclasses can read the stored bounds. Assigning through the TimeFrom and
    ''' TimeTo properties also applies ValidateDate.
    ''' </summary>
    Protected _TimeFrom As DateTime
    Protected _TimeTo As DateTime

    Private _Name As String
    Private _Description As String

    ''' <summary>
    ''' The members have the default values Allow = 0 and Prevent = 1. Save stores these integers in
    ''' the AllowAccess column, and Instantiate reads them back from it.
    ''' </summary>
    Enum PreventAllowAccessEnum
                Allow
                Prevent
            End Enum

    ''' <summary>
    ''' Weekly = 0, Annual = 1 and Once_Off = 2. Save stores these values in the TimePeriodType
    ''' column, and Initialise switches on them to pick the subclass.
    ''' </summary>
    Enum TimePeriodType As Byte
        Weekly
        Annual
        Once_Off
    End Enum

#Region " Methods to be implemented by the child classes "

    Public MustOverride ReadOnly Property Type() As TimePeriodType
    Public MustOverride Function AllowAccess(ByVal CalculationDate As DateTime) As Boolean

#End Region

#Region "Constructor "
    ''' <summary>
    ''' Loads a single row by ID with a forward-only, read-only cursor. If no row is loaded, _ID
    ''' stays -1.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        _ID = -1

        Dim rs As DatabaseManager.CRecordSet = DatabaseManager.CDatabaseManager.GetInstance.GetRecordSet
        With rs
            .Open("Select * from timeperiods where id=" & ID, Nothing, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            Me.Instantiate(rs:=rs)

            .Close()
        End With
        rs = Nothing
    End Sub

    Protected Sub New()
        _ID = -1
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Reads the current row of an already opened recordset and does not move the cursor. Each date
    ''' column is combined with its matching time column.
    ''' </summary>
    Protected Sub Instantiate(ByVal rs As DatabaseManager.CRecordSet)
        With rs
            ID = CInt(.FieldValue("ID", Nothing))
            AppliesToAllTags = CBool(CObject.BoolCharConversion(.FieldValue("ApplyToAllTags", Nothing)))
            AccessType = CInt(.FieldValue("AllowAccess", Nothing))
            Name = CStr(.FieldValue("TimePeriodName", Nothing))
            Description = CStr(.FieldValue("Description", Nothing))
            ' The date part comes from DateIn and the clock time from TimeIn. For example, DateIn
            ' 2023-05-01 with TimeIn 08:30:00 gives 2023-05-01 08:30:00.
            Me.TimeFrom = New DateTime(CDate(.FieldValue("DateIn", Nothing)).Year, CDate(.FieldValue("DateIn", Nothing)).Month, CDate(.FieldValue("DateIn", Nothing)).Day, CDate(.FieldValue("TimeIn", Nothing)).Hour, CDate(.FieldValue("TimeIn", Nothing)).Minute, CDate(.FieldValue("TimeIn", Nothing)).Second)
            Me.TimeTo = New DateTime(CDate(.FieldValue("DateOut", Nothing)).Year, CDate(.FieldValue("DateOut", Nothing)).Month, CDate(.FieldValue("DateOut", Nothing)).Day, CDate(.FieldValue("TimeOut", Nothing)).Hour, CDate(.FieldValue("TimeOut", Nothing)).Minute, CDate(.FieldValue("TimeOut", Nothing)).Second)
        End With
    End Sub

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property AccessType() As PreventAllowAccessEnum
        Get
            Return _AccessType
        End Get
        Set(ByVal Value As PreventAllowAccessEnum)
            _AccessType = Value
        End Set
    End Property

    Public Property AppliesToAllTags() As Boolean
        Get
            Return _AppliesToAllTags
        End Get
        Set(ByVal Value As Boolean)
            _AppliesToAllTags = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
        End Set
    End Property

    ''' <summary>
    ''' A value in year 1 is a bare time of day, so today's date is used with that time. For
    ''' example, 0001-01-01 17:00 becomes today at 17:00. Any other value is kept as it is.
    ''' </summary>
    Private Function ValidateDate(ByVal Value As DateTime) As DateTime
        If Value.Year = 1 Then
            Return New DateTime(Now.Year, Now.Month, Now.Day, Value.Hour, Value.Minute, Value.Second())
        Else
            Return Value
        End If
    End Function

    Public Property TimeFrom() As DateTime
        Get
            Return _TimeFrom
        End Get
        Set(ByVal Value As DateTime)
            _TimeFrom = ValidateDate(Value)
        End Set
    End Property

    Public Property TimeTo() As DateTime
        Get
            Return _TimeTo
        End Get
        Set(ByVal Value As DateTime)
            _TimeTo = ValidateDate(Value)
        End Set
    End Property


#End Region

#Region " Modify To "

    ''' <summary>
    ''' Copies the fields through the property setters, so ValidateDate runs again. The ID is copied
    ''' too, which means a converted period that is saved updates the original row.
    ''' </summary>
    Protected Sub Clone(ByVal otherTimePeriod As CTimePeriodBase)
        Me.AccessType = otherTimePeriod.AccessType
        Me.AppliesToAllTags = otherTimePeriod.AppliesToAllTags
        Me.Description = otherTimePeriod.Description
        Me.ID = otherTimePeriod.ID
        Me.Name = otherTimePeriod.Name
        Me.TimeFrom = otherTimePeriod.TimeFrom
        Me.TimeTo = otherTimePeriod.TimeTo
    End Sub

    ''' <summary>
    ''' When the type changes, returns a new object of the requested subclass. Because Save writes
    ''' Me.Type, saving that object also changes the stored TimePeriodType.
    ''' </summary>
    Public Function ModifyTo(ByVal NewType As TimePeriodType) As CTimePeriodBase
        ' Check to make sure that we don't need to do any conversion.
        If NewType = Me.Type Then Return Me

        Dim newTP As CTimePeriodBase
        Select Case NewType
            Case TimePeriodType.Annual
                newTP = New CTimePeriodAnnual()
            Case TimePeriodType.Once_Off
                newTP = New CTimePeriodOnceOff()
            Case TimePeriodType.Weekly
                newTP = New CTimePeriodWeekly()
        End Select

        If Not newTP Is Nothing Then
            newTP.Clone(Me)
        End If

        ' If NewType matches no case, newTP stays Nothing and Nothing is returned.
        Return newTP
    End Function

#End Region

#Region " Shared methods - Initialise "
    ''' <summary>
    ''' Builds a period from the recordset's current row. When RecordCount is 0, or the type value
    ''' matches no case, the function ends without a Return and gives Nothing.
    ''' </summary>
    Public Shared Function Initialise(ByVal rs As DatabaseManager.CRecordSet) As CTimePeriodBase
        If rs.RecordCount() > 0 Then
            Select Case CInt(rs.FieldValue("TimePeriodType", Nothing))
                Case TimePeriodType.Annual
                    Return New CTimePeriodAnnual(rs)
                Case TimePeriodType.Once_Off
                    Return New CTimePeriodOnceOff(rs)
                Case TimePeriodType.Weekly
                    Return New CTimePeriodWeekly(rs)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Creates an empty period of the requested type with ID -1, ready to be filled in and saved as
    ''' a new row.
    ''' </summary>
    Public Shared Function Initialise(ByVal TimePeriod As TimePeriodType) As CTimePeriodBase
        Select Case TimePeriod
            Case TimePeriodType.Annual
                Return New CTimePeriodAnnual
            Case TimePeriodType.Once_Off
                Return New CTimePeriodOnceOff
            Case TimePeriodType.Weekly
                Return New CTimePeriodWeekly
        End Select
    End Function

    ''' <summary>
    ''' Opens the row with a keyset cursor and hands it to the recordset overload. The Finally block
    ''' closes the recordset even when loading throws.
    ''' </summary>
    Public Shared Function Initialise(ByVal ID As Integer) As CTimePeriodBase
        Dim rsTP As DatabaseManager.CRecordSet
        Dim TmePriod As CTimePeriodBase

        Try
            rsTP = DatabaseManager.CDatabaseManager.GetInstance.GetRecordSet()
            rsTP.Open("Select * from TimePeriods where id=" & ID, rsTP.ActiveConnection, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            TmePriod = CTimePeriodBase.Initialise(rsTP)
        Finally
            rsTP.Close()
            rsTP = Nothing
        End Try
        Return TmePriod
    End Function

#End Region

#Region " Methods "
    ''' <summary>
    ''' Inserts or updates depending on whether a row with this ID exists. It returns True on
    ''' success. On an exception it reports the error and returns the Boolean default, False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim rs As DatabaseManager.CRecordSet
        Dim database As DatabaseManager.CDatabaseManager

        database = DatabaseManager.CDatabaseManager.GetInstance()

        Dim bNew As Boolean

        Try
            rs = database.GetRecordSet()
            bNew = False

            ' For an unsaved period the ID is -1, which matches no row, so the code takes the
            ' insert path.
            rs.Open("Select * from TimePeriods where ID=" & ID, rs.ActiveConnection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockOptimistic)

            If rs.RecordCount() = 0 Then
                rs.AddNew()
                bNew = True
            End If

            rs.FieldValue("ApplyToAllTags", Nothing) = CObject.BoolCharConversion(Me.AppliesToAllTags)
            rs.FieldValue("AllowAccess", Nothing) = Me.AccessType
            ' Times and dates are written as separate strings, HH:mm:ss and yyyy/MM/dd. These are
            ' the same column pairs that Instantiate recombines.
            rs.FieldValue("TimeIn", Nothing) = Me.TimeFrom.ToString("HH:mm:ss")
            rs.FieldValue("TimeOut", Nothing) = Me.TimeTo.ToString("HH:mm:ss")
            rs.FieldValue("DateIn", Nothing) = Me.TimeFrom.Date.ToString("yyyy/MM/dd")
            rs.FieldValue("DateOut", Nothing) = Me.TimeTo.Date.ToString("yyyy/MM/dd")
            rs.FieldValue("TimePeriodType", Nothing) = Me.Type
            rs.FieldValue("TimePeriodName", Nothing) = Me.Name
            rs.FieldValue("Description", Nothing) = Me.Description

            ' Called before Update so that a subclass can write extra columns in the same insert
            ' or update.
            SetAnyOtherValues(rs:=rs)

            rs.Update()

            ' The new row's ID is the one the database gave this insert, read back into the row.
            If bNew Then
                Me.ID = CInt(rs.FieldValue("ID", Nothing))
            End If
            Return True

        Catch ex As Exception
            CErrorManager.ReportError(ex, CErrorManager.ErrorLevels.Major)
        Finally
            rs.Close()
            rs = Nothing
        End Try
    End Function

#Region " Overrideables "

    ''' <summary>
    ''' Does nothing here. Subclasses that store more columns override it.
    ''' </summary>
    Protected Overridable Sub SetAnyOtherValues(ByRef rs As DatabaseManager.CRecordSet)
    End Sub

#End Region

#End Region

#Region " Listview Related "

    ''' <summary>
    ''' Builds one list view item with a cell for each known column, in the order the columns are
    ''' given. The NAME column sets the item text, and each other column appends a subitem. A column
    ''' name that matches no case adds nothing.
    ''' </summary>
    Public Function GetListViewItem(ByVal lvcColumnHeaders As System.Collections.ArrayList) As System.Windows.Forms.ListViewItem
        Dim itm As New System.Windows.Forms.ListViewItem
        Dim col As CListViewColumn

        For Each col In lvcColumnHeaders
            Select Case col.ColumnName.ToUpper
                Case "NAME"
                    itm.Text = Me.Name
                Case "DESCRIPTION"
                    itm.SubItems.Add(Me.Description)
                Case "TYPE"
                    itm.SubItems.Add(Singletons.VariousFunctions.EnumToString(GetType(TimePeriodType), Me.Type))
                ' The three time-related columns depend on the period type, so the subclass
                ' formats them.
                Case "APPLIES FROM"
                    SetListViewSubItems(itm, col)
                Case "APPLIES TO"
                    SetListViewSubItems(itm, col)
                Case "DAYS"
                    SetListViewSubItems(itm, col)
                Case "APPLY TO ALL TAGS"
                    itm.SubItems.Add(CStr(Me.AppliesToAllTags))
                Case "ALLOW ACCESS"
                    itm.SubItems.Add(Me.AccessType.ToString())
            End Select
        Next col

        ' The ID is placed in the Tag only for rows that have been saved, so unsaved periods have
        ' no Tag.
        If Me.ID > 0 Then itm.Tag = Me.ID
        Return itm
    End Function

    Protected MustOverride Sub SetListViewSubItems(ByRef itm As System.Windows.Forms.ListViewItem, ByVal lvcColumn As CListViewColumn)

#End Region

    ''' <summary>
    ''' Evaluates access at the current local time.
    ''' </summary>
    Public Function AllowAccess() As Boolean
        Return AllowAccess(Now())
    End Function
End Class
