Imports Singletons
Imports System.Windows.Forms

<Serializable()> Public Class CTimePeriodWeekly
	Inherits CTimePeriodBase
	<Flags()> Public Enum DaysOfWeek
		Sunday = 1
		Monday = 2
		Tuesday = 4
		Wednesday = 8
		Thursday = 16
		Friday = 32
		Saturday = 64
	End Enum

	Private _Days As DaysOfWeek

	Protected Friend Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal rs As DatabaseManager.CRecordSet)
		Instantiate(rs)
		Me.Days(rs.Fields("TimePeriodType").Value) = CType(rs.FieldValue("DayOfWeekID"), DaysOfWeek)
	End Sub

	Protected Overrides Sub SetAnyOtherValues(ByRef rs As DatabaseManager.CRecordSet)
		rs.FieldValue("DayOfWeekID") = Me.Days()
	End Sub

	Protected Property Days(Optional ByVal TimePeriodType As Object = Nothing) As DaysOfWeek
		Get
			Return _Days
		End Get
		Set(ByVal Value As DaysOfWeek)
			If TypeOf TimePeriodType Is DBNull Then
				Select Case Value
					Case DaysOfWeek.Sunday, DaysOfWeek.Monday
						_Days = Value
					Case DaysOfWeek.Sunday Or DaysOfWeek.Monday
						_Days = DaysOfWeek.Tuesday
					Case DaysOfWeek.Tuesday
						_Days = DaysOfWeek.Wednesday
					Case DaysOfWeek.Sunday Or DaysOfWeek.Tuesday
						_Days = DaysOfWeek.Thursday
					Case DaysOfWeek.Monday Or DaysOfWeek.Tuesday
						_Days = DaysOfWeek.Friday
					Case DaysOfWeek.Sunday Or DaysOfWeek.Monday Or DaysOfWeek.Tuesday
						_Days = DaysOfWeek.Saturday
					Case DaysOfWeek.Wednesday
						_Days = DaysOfWeek.Sunday Or DaysOfWeek.Monday Or DaysOfWeek.Tuesday Or DaysOfWeek.Wednesday Or DaysOfWeek.Thursday Or DaysOfWeek.Friday Or DaysOfWeek.Saturday
					Case DaysOfWeek.Sunday Or DaysOfWeek.Wednesday
						_Days = DaysOfWeek.Monday Or DaysOfWeek.Tuesday Or DaysOfWeek.Wednesday Or DaysOfWeek.Thursday Or DaysOfWeek.Friday
					Case DaysOfWeek.Monday Or DaysOfWeek.Wednesday
						_Days = DaysOfWeek.Sunday Or DaysOfWeek.Saturday
				End Select
			Else
				_Days = Value
			End If
		End Set
	End Property

	Protected Sub SetDay(ByVal NewDay As DaysOfWeek)
		If IsDayNotSet(NewDay) = True Then
			Me.Days() = CType(Me.Days() + NewDay, DaysOfWeek)
		End If
	End Sub

	Protected Sub ClearDay(ByVal ClearDay As DaysOfWeek)
		If IsDaySet(ClearDay) = True Then
			Me.Days() = CType(Me.Days() - ClearDay, DaysOfWeek)
		End If
	End Sub

	Protected Function IsDaySet(ByVal aDay As DaysOfWeek) As Boolean
		If (Me.Days() And aDay) = aDay Then
			Return True
		End If
	End Function

	Protected Function IsDaySet(ByVal aDay As DayOfWeek) As Boolean
		Dim TheDayOfWeek As DaysOfWeek
		TheDayOfWeek = CType(2 ^ aDay, DaysOfWeek)
		If (Me.Days() And TheDayOfWeek) = TheDayOfWeek Then
			Return True
		End If
	End Function

	Protected Function IsDayNotSet(ByVal aDay As DaysOfWeek) As Boolean
		If (Me.Days() And aDay) <> aDay Then
			Return True
		End If
	End Function


	Public Sub InitializeTreeView(ByRef aTreeView As TreeView)
		Dim aDay As DaysOfWeek = DaysOfWeek.Sunday
		'--- The days are defined as powers of 2 from 0 to 6 with Sunday thru Saturday from 2^0 ... 2^6
		'---	Applying the above to 2^day allows us to test if the day is set by just INT(bitwise-) AND the result to the day
		Do
			If Me.IsDaySet(aDay) = True Then
				Me.GetTreeViewNode(aTreeView.Nodes, aDay.ToString).Checked = True
			End If
			aDay = CType(aDay * 2, DaysOfWeek)
		Loop While aDay <= DaysOfWeek.Saturday
	End Sub

	Private Function GetTreeViewNode(ByVal aTreeViewCollection As TreeNodeCollection, ByVal Text As String) As TreeNode
		Dim aNode As TreeNode
		For Each aNode In aTreeViewCollection
			If aNode.Text = Text Then
				Return aNode
			Else
				If aNode.GetNodeCount(False) > 0 Then
					Dim MyNode As TreeNode
					MyNode = Me.GetTreeViewNode(aNode.Nodes, Text)
					If Not MyNode Is Nothing Then
						Return MyNode
					End If
				End If
			End If
		Next
	End Function


	Public Sub SetDays(ByRef aTreeView As TreeView)
		Me.Days() = 0	'--- Reset
		Dim aDay As DaysOfWeek = DaysOfWeek.Sunday
		'--- The days are defined as powers of 2 from 0 to 6 with Sunday thru Saturday from 2^0 ... 2^6
		'---   Applying the above to 2^day allows us to test if the day is set by just INT(bitwise-) AND the result to the day
		Do
			If Me.GetTreeViewNode(aTreeView.Nodes, aDay.ToString).Checked = True Then
				' no matter what we get here we will turn the appropriate bit on
				Me.SetDay(aDay)
			End If
			aDay = CType(aDay * 2, DaysOfWeek)
		Loop While aDay <= DaysOfWeek.Saturday
	End Sub

	Public Overrides Function AllowAccess(ByVal CalculationDate As Date) As Boolean
		'---	Big Note here is that it is assumed that the time periods do not cross over midnight
		'---	If the day is valid then check the time
		'---	We do this in  date terms, check the entire date and time 
		If Me.IsDaySet(CalculationDate.DayOfWeek) = True Then
			If CalculationDate >= New Date( _
			CalculationDate.Year, _
			CalculationDate.Month, _
			CalculationDate.Day, _
			TimeFrom.Hour, _
			TimeFrom.Minute, _
			TimeFrom.Second) AndAlso _
			CalculationDate < New Date( _
			CalculationDate.Year, _
			CalculationDate.Month, _
			CalculationDate.Day, _
			TimeTo.Hour, _
			TimeTo.Minute, _
			TimeTo.Second) Then

				Select Case Me.AccessType()
					Case CTimePeriodBase.PreventAllowAccessEnum.Allow
						Return True
					Case CTimePeriodBase.PreventAllowAccessEnum.Prevent
						Return False
				End Select
			End If
			'--- Outside the time window on a selected day the period gives the reverse, as on other days
			Return Me.AccessType() = CTimePeriodBase.PreventAllowAccessEnum.Prevent
		Else
			'--- NOTE that this is the result of Not allowing access for this day
			Select Case Me.AccessType()
				Case CTimePeriodBase.PreventAllowAccessEnum.Allow
					Return False
				Case CTimePeriodBase.PreventAllowAccessEnum.Prevent
					Return True
			End Select
		End If
	End Function

	Public Overrides ReadOnly Property Type() As Objects.CTimePeriodBase.TimePeriodType
		Get
			Return CTimePeriodBase.TimePeriodType.Weekly
		End Get
	End Property

	Protected Overrides Sub SetListViewSubItems(ByRef itm As System.Windows.Forms.ListViewItem, ByVal lvcColumn As Singletons.CListViewColumn)
		Select Case lvcColumn.ColumnName.ToUpper
			Case "APPLIES FROM"
				itm.SubItems.Add(TimeFrom.ToString("H:mm:ss"))
			Case "APPLIES TO"
				itm.SubItems.Add(TimeTo.ToString("H:mm:ss"))
			Case "DAYS"
				itm.SubItems.Add(Me.DaysToString())
		End Select
	End Sub

	Private Function DaysToString(Optional ByVal Days As DaysOfWeek = -1) As String
		Dim strResult As String
		If Days = -1 Then
			Days = Me.Days
		End If
		strResult = ""
		If (Days And DaysOfWeek.Sunday) = DaysOfWeek.Sunday Then
			strResult = strResult & "Su, "
		End If
		If (Days And DaysOfWeek.Monday) = DaysOfWeek.Monday Then
			strResult = strResult & "Mo, "
		End If
		If (Days And DaysOfWeek.Tuesday) = DaysOfWeek.Tuesday Then
			strResult = strResult & "Tu, "
		End If
		If (Days And DaysOfWeek.Wednesday) = DaysOfWeek.Wednesday Then
			strResult = strResult & "We, "
		End If
		If (Days And DaysOfWeek.Thursday) = DaysOfWeek.Thursday Then
			strResult = strResult & "Th, "
		End If
		If (Days And DaysOfWeek.Friday) = DaysOfWeek.Friday Then
			strResult = strResult & "Fr, "
		End If
		If (Days And DaysOfWeek.Saturday) = DaysOfWeek.Saturday Then
			strResult = strResult & "Sa, "
		End If

		If strResult = "" Then
			strResult = "None Set"
		End If
		Return strResult.TrimEnd(","c, " "c)
	End Function

End Class
