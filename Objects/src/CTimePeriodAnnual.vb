' Decides whether a window that repeats every year allows access at a given moment, and formats
' that window for a list view. Only the month, day and time of day of the stored bounds are used,
' because the year is always taken from the date being tested.
Imports System.Windows.Forms
Imports Singletons

<Serializable()> Public Class CTimePeriodAnnual
    Inherits CTimePeriodBase

#Region "Constructor "

    Protected Friend Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal rs As DatabaseManager.CRecordSet)
        MyBase.New()
        MyBase.Instantiate(rs)
    End Sub

#End Region

#Region " Public Properties "

    Public Overrides Function AllowAccess(ByVal CalculationDate As Date) As Boolean

        ' Starting at day 1 and adding Day - 1 days keeps a 29 February bound usable in any year:
        ' in 2023 it becomes 1 February plus 28 days, which is 1 March. For example, From 24
        ' December 08:00 tested at 2023-12-25 10:00 gives a start of 2023-12-24 08:00.
        If (CalculationDate >= New DateTime(CalculationDate.Year, Me.TimeFrom.Month, 1, Me.TimeFrom.Hour, Me.TimeFrom.Minute, Me.TimeFrom.Second).AddDays(Me.TimeFrom.Day - 1)) Then
            If (CalculationDate < New DateTime(CalculationDate.Year, Me.TimeTo.Month, 1, Me.TimeTo.Hour, Me.TimeTo.Minute, Me.TimeTo.Second).AddDays(Me.TimeTo.Day - 1)) Then
                Select Case MyBase.AccessType
                    Case PreventAllowAccessEnum.Allow
                        Return True
                    Case PreventAllowAccessEnum.Prevent
                        Return False
                End Select
            End If
        End If

        ' Outside the window the stored access type is inverted, so an Allow period denies access
        ' and a Prevent period grants it.
        Select Case MyBase.AccessType
            Case PreventAllowAccessEnum.Allow
                Return False
            Case PreventAllowAccessEnum.Prevent
                Return True
        End Select
    End Function

    Public Overrides ReadOnly Property Type() As CTimePeriodBase.TimePeriodType
        Get
            Return CTimePeriodBase.TimePeriodType.Annual
        End Get
    End Property

    Protected Overrides Sub SetListViewSubItems(ByRef itm As System.Windows.Forms.ListViewItem, ByVal lvcColumn As CListViewColumn)
        Select Case lvcColumn.ColumnName.ToUpper
            Case "APPLIES FROM"
                ' No year is shown because the window recurs every year.
                itm.SubItems.Add(MyBase.TimeFrom.ToString("d MMMM H:mm:ss"))
            Case "APPLIES TO"
                itm.SubItems.Add(MyBase.TimeTo.ToString("d MMMM H:mm:ss"))
            Case "DAYS"
                itm.SubItems.Add("N/A")
        End Select
    End Sub

#End Region

End Class
