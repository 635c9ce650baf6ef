' Manages a list of filter rows, each a CFilterObject whose five controls form one horizontal row
' in a panel that the caller passes in. addFilter and deleteFilter only append or drop the last
' row, so each row's Index stays equal to its list position. Row events go from each CFilterObject
' through the inner list to this class, which raises them again without an index, and raises
' AddNewFilter only when it comes from the last row. The two selection-string methods then walk
' the rows in order.
Imports System.Windows.Forms

Public Class CFilter
#Region "contained instances"
    Private WithEvents Filters As CFiltersArrayList

    ''' <summary>
    ''' ArrayList typed to CFilterObject that subscribes to each added row's three events and raises
    ''' them again, so the outer class needs one subscription rather than one per row.
    ''' </summary>
    Private Class CFiltersArrayList
        Inherits ArrayList
        Public Event SelectedIndexChanged()
        Public Event AddNewFilter(ByVal index As Integer)
        Public Event RemoveFilter(ByVal index As Integer)
        Default Public Shadows Property Item(ByVal i As Integer) As CFilterObject
            Get
                Return CType(MyBase.Item(i), CFilterObject)
            End Get
            Set(ByVal Value As CFilterObject)
                MyBase.Item(i) = Value
            End Set
        End Property

        Public Shadows Function Add(ByVal item As CFilterObject)
            MyBase.Add(item)
            ' Index equals the position just appended; because rows are only ever removed from the
            ' end, this stays true for every remaining row.
            item.Index = Me.Count - 1

            AddHandler item.SelectedIndexChanged, AddressOf Me.subSelectedIndexChanged
            AddHandler item.AddNewFilter, AddressOf Me.subAddNewFilter
            AddHandler item.RemoveFilter, AddressOf Me.subRemoveFilter
        End Function


        Public Sub subRemoveFilter(ByVal index As Integer)
            RaiseEvent RemoveFilter(index)
        End Sub
        Public Sub subAddNewFilter(ByVal index As Integer)
            RaiseEvent AddNewFilter(index)
        End Sub
        Public Sub subSelectedIndexChanged()
            RaiseEvent SelectedIndexChanged()
        End Sub

        ''' <summary>
        ''' Flips the current last row's remove button; addFilter calls it before appending, so it
        ''' acts on the row about to stop being last. On an empty list Me(-1) throws and the empty
        ''' Catch leaves everything unchanged.
        ''' </summary>
        Public Sub ToggleRemoveButtonVisibility()
            Try
                Me(Me.Count - 1).butRemove.Visible = Not Me(Me.Count - 1).butRemove.Visible
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' On an empty list the index throws, the Catch swallows it and the getter falls through,
        ''' returning Nothing.
        ''' </summary>
        Public Shadows Property LastItem() As CFilterObject
            Get
                Try
                    Return Me(Count - 1)
                Catch ex As Exception

                End Try
            End Get
            Set(ByVal Value As CFilterObject)
                Me(Count - 1) = Value
            End Set
        End Property
    End Class
#End Region

#Region "Events"
    Public Event SelectedIndexChanged()
    Public Event AddNewFilter()
    Public Event RemoveFilter()
#End Region

#Region "custom functions"
    ''' <summary>
    ''' Returns the largest argument, starting from 0, so no arguments or all-negative heights give
    ''' 0; heights 23, 21 and 20 give 23.
    ''' </summary>
    Private Function Biggest(ByVal ParamArray Heights() As Integer) As Integer
        Dim ReturnValue As Integer = 0
        Dim i As Integer
        For i = Heights.GetLowerBound(0) To Heights.GetUpperBound(0)
            If Heights(i) > ReturnValue Then ReturnValue = Heights(i)
        Next
        Return ReturnValue
    End Function

    Public Sub populatePlaceHolder(ByVal panel As Panel)
        With Me
            Dim biggestHeight = .Biggest(Me.Filters(Me.Filters.Count - 1).butRemove.Height, Me.Filters(Me.Filters.Count - 1).cmbFields.Height, _
                                     Me.Filters(Me.Filters.Count - 1).cmbJoiningOperator.Height, _
                                     Me.Filters(Me.Filters.Count - 1).cmbOperations.Height, Me.Filters(Me.Filters.Count - 1).txtFilter.Height)

            panel.Controls.Add(Me.Filters(Me.Filters.Count - 1).cmbFields)
            ' Places only the last row, so it must run right after that row is appended. Rows are
            ' stacked by the tallest control of that row plus a 5-pixel margin: with three rows
            ' and a tallest height of 21, Top = 2 * 21 + 5 = 47.
            panel.Controls(panel.Controls.Count - 1).Top = (Me.Filters.Count - 1) * biggestHeight + 5
            panel.Controls(panel.Controls.Count - 1).Left = 5
            panel.Controls.Add(Me.Filters(Me.Filters.Count - 1).cmbOperations)
            panel.Controls(panel.Controls.Count - 1).Top = (Me.Filters.Count - 1) * biggestHeight + 5
            ' Controls(Count - 2) is the control added just before, so each control starts 5
            ' pixels right of the previous one's right edge; nothing else may be added to the
            ' panel between these steps.
            panel.Controls(panel.Controls.Count - 1).Left = panel.Controls(panel.Controls.Count - 2).Left + _
                panel.Controls(panel.Controls.Count - 2).Width + 5

            panel.Controls.Add(Me.Filters(Me.Filters.Count - 1).txtFilter)
            panel.Controls(panel.Controls.Count - 1).Top = (Me.Filters.Count - 1) * biggestHeight + 5
            panel.Controls(panel.Controls.Count - 1).Left = panel.Controls(panel.Controls.Count - 2).Left + _
                panel.Controls(panel.Controls.Count - 2).Width + 5

            panel.Controls.Add(Me.Filters(Me.Filters.Count - 1).cmbJoiningOperator)
            panel.Controls(panel.Controls.Count - 1).Top = (Me.Filters.Count - 1) * biggestHeight + 5
            panel.Controls(panel.Controls.Count - 1).Left = panel.Controls(panel.Controls.Count - 2).Left + _
                panel.Controls(panel.Controls.Count - 2).Width + 5

            panel.Controls.Add(Me.Filters(Me.Filters.Count - 1).butRemove)
            panel.Controls(panel.Controls.Count - 1).Top = (Me.Filters.Count - 1) * biggestHeight + 5
            panel.Controls(panel.Controls.Count - 1).Left = panel.Controls(panel.Controls.Count - 2).Left + _
                panel.Controls(panel.Controls.Count - 2).Width + 5
        End With
    End Sub
    ''' <summary>
    ''' Does nothing with fewer than two rows, because with one row Filters(index - 1) is out of range.
    ''' </summary>
    Public Sub deleteFilter(ByVal panel As Panel)
        With Me
            Dim index As Integer = Me.Filters.Count - 1
            If index < 1 Then Exit Sub

            ' Controls leave the panel before being disposed, and the row leaves the list last, so
            ' Filters(index) still refers to it throughout.
            panel.Controls.Remove(Me.Filters(index).butRemove)
            panel.Controls.Remove(Me.Filters(index).cmbFields)
            panel.Controls.Remove(Me.Filters(index).cmbJoiningOperator)
            panel.Controls.Remove(Me.Filters(index).cmbOperations)
            panel.Controls.Remove(Me.Filters(index).txtFilter)
            Me.Filters(index).butRemove.Dispose()
            Me.Filters(index).cmbFields.Dispose()
            Me.Filters(index).cmbJoiningOperator.Dispose()
            Me.Filters(index).cmbOperations.Dispose()
            Me.Filters(index).txtFilter.Dispose()
            .Filters.RemoveAt(index)

            'set the values for join to not have a last one selected
            Me.Filters(index - 1).cmbJoiningOperator.DataSource = CFilterObject.JoiningOperatorsDataSource(True, False)
            ' After RemoveAt, index - 1 is the new last row; its remove button is shown again,
            ' undoing the toggle that addFilter applied to it when the deleted row was added.
            Me.Filters(index - 1).butRemove.Visible = True
        End With

    End Sub
    Public Sub addFilter(ByVal myReport As Object, ByVal panel As Panel)
        With Me
            .Filters.ToggleRemoveButtonVisibility()
            .Filters.Add(New CFilterObject(myReport))

            ' Names carry the row's position, so the third row gets ddlFields2, txtFilter2 and so
            ' on.
            .Filters.LastItem.cmbFields.Name = "ddlFields" & CStr(Me.Filters.Count - 1)
            .Filters.LastItem.cmbJoiningOperator.Name = "ddlJoiningOperator" & CStr(Me.Filters.Count - 1)
            .Filters.LastItem.cmbOperations.Name = "ddlOperations" & CStr(Me.Filters.Count - 1)
            .Filters.LastItem.txtFilter.Name = "txtFilter" & CStr(Me.Filters.Count - 1)
            .Filters.LastItem.butRemove.Name = "butRemove" & CStr(Me.Filters.Count - 1)

            Me.populatePlaceHolder(panel)
        End With
    End Sub

#End Region

    Public Sub New()
        Me.Filters = New CFiltersArrayList
    End Sub

    ''' <summary>
    ''' For each row in order, joins field display name, operation value and filter text with
    ''' spaces, then appends the joining operator after every row but the last; with no rows the
    ''' result is Nothing.
    ''' </summary>
    Public Function GetDisplayedSelectionString() As String
        Dim myString As String
        With Me
            Dim i As Integer
            For i = 0 To .Filters.Count - 1
                myString += .Filters(i).cmbFields.SelectedItem.DisplayName & " " & .Filters(i).cmbOperations.SelectedItem.Value & " " & .Filters(i).txtFilter.Text
                If i <> .Filters.Count - 1 Then
                    myString += .Filters(i).cmbJoiningOperator.SelectedValue
                End If
            Next
        End With
        Return myString
    End Function

    Public Function GetCrystalSelectionString() As String
        Dim myString As String
        With Me
            Dim i As Integer
            For i = 0 To .Filters.Count - 1
                ' Each row becomes field value, operation value and the filter text in double
                ' quotes with embedded quotes doubled: text He said "hi" becomes "He said ""hi""".
                myString += .Filters(i).cmbFields.SelectedValue & .Filters(i).cmbOperations.SelectedValue & """" & .Filters(i).txtFilter.Text.Replace("""", """""") & """"
                If i <> .Filters.Count - 1 Then
                    myString += .Filters(i).cmbJoiningOperator.SelectedValue
                End If
            Next
        End With
        Return myString
    End Function

    Private Sub Filters_SelectedIndexChanged() Handles Filters.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged()
    End Sub

    Private Sub Filters_AddNewFilter(ByVal index As Integer) Handles Filters.AddNewFilter
        ' Only the last row may trigger a new row; the event from any earlier row is dropped here.
        If index = Filters.Count - 1 Then 'check to make sure is last check box
            RaiseEvent AddNewFilter()
        End If
    End Sub

    Private Sub Filters_RemoveFilter(ByVal index As Integer) Handles Filters.RemoveFilter
        RaiseEvent RemoveFilter()
    End Sub


End Class
