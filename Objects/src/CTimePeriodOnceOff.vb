' Tests a fixed, one-time window: access is decided by comparing the full date and time against
' the stored bounds. The list view shows both bounds with their year, because the window happens
' only once.
Imports System.Windows.Forms
Imports Singletons

<Serializable()> Public Class CTimePeriodOnceOff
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
        ' The start is inclusive and the end exclusive. For example, a window from 2023-05-01
        ' 08:00 to 2023-05-01 17:00 gives 08:00 inside and 17:00 outside.
        If CalculationDate >= MyBase.TimeFrom Then
            If CalculationDate < MyBase.TimeTo Then
                Select Case MyBase.AccessType
                    Case PreventAllowAccessEnum.Allow
                        Return True
                    Case PreventAllowAccessEnum.Prevent
                        Return False
                End Select
            End If
        End If

        ' Outside the window the access type is inverted, so an Allow period denies access and a
        ' Prevent period grants it.
        Select Case MyBase.AccessType
            Case PreventAllowAccessEnum.Allow
                Return False
            Case PreventAllowAccessEnum.Prevent
                Return True
        End Select
    End Function

    Public Overrides ReadOnly Property Type() As CTimePeriodBase.TimePeriodType
        Get
            Return CTimePeriodBase.TimePeriodType.Once_Off
        End Get
    End Property

    Protected Overrides Sub SetListViewSubItems(ByRef itm As System.Windows.Forms.ListViewItem, ByVal lvcColumn As CListViewColumn)
        Select Case lvcColumn.ColumnName.ToUpper
            Case "APPLIES FROM"
                itm.SubItems.Add(MyBase.TimeFrom.ToString("yyyy/MM/dd H:mm:ss"))
            Case "APPLIES TO"
                itm.SubItems.Add(MyBase.TimeTo.ToString("yyyy/MM/dd H:mm:ss"))
            Case "DAYS"
                itm.SubItems.Add("N/A")
        End Select
    End Sub

#End Region

End Class
