''' <summary>
''' A ListView that sorts by whichever column header is clicked, toggling between ascending and
''' descending on repeated clicks of the same column. The last click's column and order are kept in
''' _SortSettings, so RestoreSortSettings can reapply them after the sorter is replaced. Column
''' widths are saved to and restored from a settings file named after the parent and the control. A
''' context menu offers comma-separated export and shows live counts of items, selected and checked
''' items. IMovedEvent is raised when a vertical scroll ends or an arrow or page key is pressed.
''' </summary>
Public Class CSortableListView
    Inherits ListView


    ''' <summary>
    ''' Items that lack a subitem at col sort before items that have one. Otherwise the texts are
    ''' compared with String.Compare, which is case-sensitive and culture-aware. Any exception, such
    ''' as a non-ListViewItem argument, makes the pair compare as equal.
    ''' </summary>
    Protected Class ListViewItemComparerAscending
        Implements System.Collections.IComparer
        Private col As Integer
        Public Sub New()
            col = 0
        End Sub
        Public Sub New(ByVal column As Integer)
            col = column
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                ' With two subitems (indexes 0 and 1) and col = 3, 1 < 3 holds, so x sorts first.
                ' If both items lack the column, the result is still -1.
                If CType(x, System.Windows.Forms.ListViewItem).SubItems.Count - 1 < col Then
                    Return -1
                End If
                If CType(y, System.Windows.Forms.ListViewItem).SubItems.Count - 1 < col Then
                    Return 1
                End If
                Return [String].Compare(CType(x, System.Windows.Forms.ListViewItem).SubItems(col).Text, CType(y, System.Windows.Forms.ListViewItem).SubItems(col).Text)
            Catch
                Return 0
            End Try
        End Function
    End Class

    Protected Class ListViewItemComparerDescending
        Implements System.Collections.IComparer
        Private col As Integer
        Public Sub New()
            col = 0
        End Sub
        Public Sub New(ByVal column As Integer)
            col = column
        End Sub
        ''' <summary>
        ''' The parameters are declared as (y, x), so this body matches the ascending one but with
        ''' the roles swapped. That reverses the text order and moves items that lack the column to
        ''' the end.
        ''' </summary>
        Public Function Compare(ByVal y As Object, ByVal x As Object) As Integer Implements System.Collections.IComparer.Compare
            Try
                If CType(x, System.Windows.Forms.ListViewItem).SubItems.Count - 1 < col Then
                    Return -1
                End If
                If CType(y, System.Windows.Forms.ListViewItem).SubItems.Count - 1 < col Then
                    Return 1
                End If
                Return [String].Compare(CType(x, System.Windows.Forms.ListViewItem).SubItems(col).Text, CType(y, System.Windows.Forms.ListViewItem).SubItems(col).Text)
            Catch
                Return 0
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Only the column-click handler writes these values, and RestoreSortSettings reads them.
    ''' SetSortOrder leaves them untouched.
    ''' </summary>
    Protected Class CListViewSorter
        Public SortColumn As Integer = 0
        Public SortOrder As SortOrder = Windows.Forms.SortOrder.Ascending
    End Class

    ''' <summary>
    ''' Relies on OpenFile, FileName and FormatText from the base exporter. Each list item becomes
    ''' one comma-separated line.
    ''' </summary>
    Public Class CSortableListViewExporter
        Inherits CGeneralExporter

        Sub New()

        End Sub

        ''' <summary>
        ''' A leading "Checked" heading is added when checkboxes are on, so it lines up with the
        ''' True/False field in CreateOneExportLine. Columns Name and Size give "Name, Size, ",
        ''' which is trimmed to "Name, Size". The trim also removes any commas or spaces at the end
        ''' of the last heading's own text.
        ''' </summary>
        Protected Function CreateHeaderLine(ByVal ListView As CSortableListView) As String
            Dim Val As String = ""
            If ListView.CheckBoxes Then Val += "Checked, "
            For I As Integer = 0 To ListView.Columns.Count - 1
                Val += ListView.Columns(I).Text & ", "
            Next
            Return Val.TrimEnd(","c, " "c)
        End Function

        ''' <summary>
        ''' The Boolean concatenates as "True" or "False". Only cell texts pass through FormatText,
        ''' and items with fewer subitems produce fewer fields.
        ''' </summary>
        Protected Function CreateOneExportLine(ByVal itm As System.Windows.Forms.ListViewItem, ByVal CheckBoxes As Boolean) As String
            Dim Val As String = ""
            If CheckBoxes Then
                Val += itm.Checked & ", "
            End If
            For I As Integer = 0 To itm.SubItems.Count - 1
                Val += Me.FormatText(itm.SubItems(I).Text) & ", "
            Next
            Return Val.TrimEnd(","c, " "c)
        End Function

        ''' <summary>
        ''' The file is created only after OpenFile succeeds. The completion message appears before
        ''' sw.Close, so the file is closed only after the user dismisses it.
        ''' </summary>
        Public Sub Export(ByVal ListView As CSortableListView)
            If Not OpenFile() Then Exit Sub

            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(Me.FileName)
            If Windows.Forms.MessageBox.Show("Do you want column names exported as the first line of the export file?", "Export options", Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                sw.WriteLine(Me.CreateHeaderLine(ListView))
            End If

            For Each itm As System.Windows.Forms.ListViewItem In ListView.Items
                sw.WriteLine(Me.CreateOneExportLine(itm, ListView.CheckBoxes))
            Next

            Windows.Forms.MessageBox.Show("Export complete.", "Done!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
            sw.Close()
            sw = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Starts as column 0, ascending.
    ''' </summary>
    Dim _SortSettings As New CListViewSorter

    Private _ListViewSettings As New CListViewSettings
    Friend WithEvents _contextmnu As New ContextMenu

    ''' <summary>
    ''' Kept current by the ItemCheck handler and returned by CorrectCheckedItemsCount; it stays 0
    ''' until the first check change.
    ''' </summary>
    Private _CheckedItemCount As Integer

    ''' <summary>
    ''' Clickable headers are needed for ColumnClick to fire. The Popup handler finds the last three
    ''' menu entries by their position from the end, so new entries must go before them. The Checked
    ''' entry stays hidden until Popup sees CheckBoxes on.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.HeaderStyle = Windows.Forms.ColumnHeaderStyle.Clickable
        _contextmnu.MenuItems.Add("Export", AddressOf _cmnuItemExport_Click)
        _contextmnu.MenuItems.Add("-")
        _contextmnu.MenuItems.Add("Items: ")
        _contextmnu.MenuItems.Add("Selected: ")
        _contextmnu.MenuItems.Add("Checked: ")
        _contextmnu.MenuItems(_contextmnu.MenuItems.Count - 1).Visible = False
        Me.ContextMenu = _contextmnu


    End Sub

    Public Delegate Sub IMovedEventEventHandler()

    ''' <summary>
    ''' The values run from 0 in declaration order, so SB_ENDSCROLL is 8, matching the Win32 scroll
    ''' code.
    ''' </summary>
    Private Enum ScrollBarActions
        SB_LINEUP
        SB_LINEDOWN
        SB_PAGEUP
        SB_PAGEDOWN
        SB_THUMBPOSITION
        SB_THUMBTRACK
        SB_TOP
        SB_BOTTOM
        SB_ENDSCROLL
    End Enum

    Public Event IMovedEvent As IMovedEventEventHandler

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Try

            Dim action As IntPtr = m.WParam

            ' 277 is WM_VSCROLL. The whole WParam is compared with SB_ENDSCROLL. Exceptions from
            ' event handlers or from base processing are swallowed here.
            If (m.Msg.Equals(277) And (action.ToInt32 = ScrollBarActions.SB_ENDSCROLL)) Then
                Dim rectOld As Rectangle = Me.Bounds
                RaiseEvent IMovedEvent()
            End If
            MyBase.WndProc(m)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub CSortableListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Up, Keys.PageUp, Keys.PageDown, Keys.Down
                Console.WriteLine("Raising IMovedEvent")
                RaiseEvent IMovedEvent()
        End Select
    End Sub

    ''' <summary>
    ''' For SortOrder.None the existing sorter is kept and only Sorting changes. Because
    ''' _SortSettings is not updated, the next header click still toggles based on the last clicked
    ''' column.
    ''' </summary>
    Public Sub SetSortOrder(Optional ByVal _SortColumn As Integer = 0, Optional ByVal _SortOrder As SortOrder = Windows.Forms.SortOrder.Ascending)
        Select Case _SortOrder
            Case Windows.Forms.SortOrder.Ascending
                Me.ListViewItemSorter = New ListViewItemComparerAscending(_SortColumn)
            Case Windows.Forms.SortOrder.Descending
                Me.ListViewItemSorter = New ListViewItemComparerDescending(_SortColumn)
        End Select
        Me.Sorting = _SortOrder
    End Sub

    ''' <summary>
    ''' Errors are logged through CErrorManager instead of being thrown.
    ''' </summary>
    Public Sub RestoreSortSettings()
        Try

            Select Case _SortSettings.SortOrder
                Case Windows.Forms.SortOrder.Ascending
                    Me.ListViewItemSorter = New ListViewItemComparerAscending(_SortSettings.SortColumn)
                Case Windows.Forms.SortOrder.Descending
                    Me.ListViewItemSorter = New ListViewItemComparerDescending(_SortSettings.SortColumn)
            End Select
            Me.Sorting = _SortSettings.SortOrder

        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex, "c:\DebuggingOutput.txt")
        End Try

    End Sub

    ''' <summary>
    ''' Load builds the file name from Parent.Name, so calling this before the control has a parent
    ''' ends in the logged error path.
    ''' </summary>
    Public Sub RestoreColumnSettings()
        Try

            _ListViewSettings.Load(Me)

        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex, "c:\DebuggingOutput.txt")
        End Try

    End Sub

    Public Sub SaveColumnSettings()
        Try
            _ListViewSettings.PersistMe(Me)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Widths are saved first because MyBase.Clear also removes the columns. This Overloads member
    ''' is bypassed when Clear is called through a plain ListView reference.
    ''' </summary>
    Public Overloads Sub Clear()

        Try
            SaveColumnSettings()
            MyBase.Clear()
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex, "c:\DebuggingOutput.txt")
        End Try

    End Sub

    Private Sub _cmnuItemExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim Exporter As New CSortableListViewExporter
        Exporter.Export(Me)
    End Sub

    ''' <summary>
    ''' Count-3, Count-2 and Count-1 are the Items, Selected and Checked entries added in the
    ''' constructor.
    ''' </summary>
    Private Sub _contextmnu_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _contextmnu.Popup
        Me._contextmnu.MenuItems(Me._contextmnu.MenuItems.Count - 3).Text = "Items: " & Me.Items.Count
        Me._contextmnu.MenuItems(Me._contextmnu.MenuItems.Count - 2).Text = "Selected: " & Me.SelectedItems.Count
        If Me.CheckBoxes Then
            Me._contextmnu.MenuItems(Me._contextmnu.MenuItems.Count - 1).Text = "Checked: " & Me.CheckedItems.Count
            Me._contextmnu.MenuItems(Me._contextmnu.MenuItems.Count - 1).Visible = True
        Else
            Me._contextmnu.MenuItems(Me._contextmnu.MenuItems.Count - 1).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Clicking column 2 three times gives ascending, then descending, then ascending. Clicking any
    ''' other column always starts ascending. EndUpdate sits in Finally so redrawing resumes even if
    ''' sorting fails.
    ''' </summary>
    Private Sub CSortableListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
        Try
            Me.BeginUpdate()
            If Me.Sorting = Windows.Forms.SortOrder.Ascending AndAlso _SortSettings.SortColumn = e.Column Then
                Me.ListViewItemSorter = New ListViewItemComparerDescending(e.Column)
                Me.Sorting = Windows.Forms.SortOrder.Descending
            Else
                Me.ListViewItemSorter = New ListViewItemComparerAscending(e.Column)
                Me.Sorting = Windows.Forms.SortOrder.Ascending
            End If
            _SortSettings.SortColumn = e.Column
            _SortSettings.SortOrder = Me.Sorting
        Catch ex As Exception

        Finally
            Me.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The late-bound = compares numerically. An item with no Tag matches Tag 0, because Nothing
    ''' converts to 0. Tags that are not IConvertible are skipped, and the first match in Items
    ''' order is returned.
    ''' </summary>
    Public Function SearchForItemByTag(ByVal Tag As Integer) As System.Windows.Forms.ListViewItem
        For Each itm As System.Windows.Forms.ListViewItem In Me.Items
            If (itm.Tag Is Nothing OrElse TypeOf itm.Tag Is System.IConvertible) AndAlso itm.Tag = Tag Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' With subItemIndex -1, every subitem is searched, including the item's own text at index 0.
    ''' Otherwise only that column is searched, and items too short to have it are skipped. The
    ''' result is an item index, or -1 if nothing matches.
    ''' </summary>
    Public Function SearchForSubItem(ByVal searchString As String, Optional ByVal subItemIndex As Integer = -1, Optional ByVal IgnoreCase As Boolean = False) As Integer
        Dim ReturnValue As Integer = -1
        For I As Integer = 0 To Me.Items.Count - 1
            If subItemIndex = -1 Then
                For aa As Integer = 0 To Me.Items(I).SubItems.Count - 1
                    If [String].Compare(Me.Items(I).SubItems(aa).Text, searchString, IgnoreCase) = 0 Then
                        Return I
                    End If
                Next
            Else
                If Me.Items(I).SubItems.Count - 1 >= subItemIndex Then
                    If [String].Compare(Me.Items(I).SubItems(subItemIndex).Text, searchString, IgnoreCase) = 0 Then
                        Return I
                    End If
                End If
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Three tests are tried in turn: same reference, then late-bound = for two IConvertible values
    ''' (so Integer 5 matches Long 5), then Object.Equals.
    ''' </summary>
    Public Function FindItemByTag(ByVal Tag As Object) As System.Windows.Forms.ListViewItem
        For Each itm As System.Windows.Forms.ListViewItem In Me.Items
            If itm.Tag Is Tag OrElse (TypeOf itm.Tag Is System.IConvertible AndAlso TypeOf Tag Is System.IConvertible AndAlso itm.Tag = Tag) OrElse Object.Equals(itm.Tag, Tag) Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the list of column widths is serialized, under the key "Columns". List views with the
    ''' same parent name and control name share one file.
    ''' </summary>
    <Serializable()> _
    Public Class CListViewSettings
        Inherits Singletons.CSettings
        Implements System.Runtime.Serialization.ISerializable

        Private _Columns As New ArrayList

        Sub New()
            MyBase.New()

        End Sub

        ''' <summary>
        ''' Deserialization constructor, the counterpart of GetObjectData.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New()
            _Columns = info.GetValue("Columns", GetType(ArrayList))
        End Sub

        ''' <summary>
        ''' Replaces this instance's widths with the loaded ones and applies them by position. The
        ''' per-column Try skips saved widths for columns the control no longer has.
        ''' </summary>
        Public Function Load(ByRef aListView As CSortableListView)
            Dim ListViewSettings As CListViewSettings = Singletons.CSettingsShared.Load(aListView.Parent.Name & "." & aListView.Name & ".xml")
            If ListViewSettings IsNot Nothing Then
                Me.Columns = ListViewSettings.Columns
                For I As Integer = 0 To Me.Columns.Count - 1
                    Try
                        aListView.Columns(I).Width = CType(Me.Columns(I), Integer)
                    Catch
                    End Try
                Next
            End If
        End Function

        Public Property Columns() As ArrayList
            Get
                Return Me._Columns
            End Get
            Set(ByVal Value As ArrayList)
                Me._Columns = Value
            End Set
        End Property

        ''' <summary>
        ''' The file is written only when there is at least one column, so saving an empty list view
        ''' keeps the previously stored widths.
        ''' </summary>
        Public Sub PersistMe(ByVal aListView As CSortableListView)
            _Columns.Clear()
            For I As Integer = 0 To aListView.Columns.Count - 1
                _Columns.Add(aListView.Columns(I).Width)
            Next
            If Me.Columns.Count > 0 Then
                Singletons.CSettingsShared.Persist(Me, aListView.Parent.Name & "." & aListView.Name & ".xml")
            End If
        End Sub

        Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            info.AddValue("Columns", Me._Columns, GetType(ArrayList))
        End Sub

    End Class


    ''' <summary>
    ''' ItemCheck fires before the state changes, so CheckedItems still shows the old set, and the
    ''' code adjusts it by one. With three items checked, checking a fourth stores 4. Indeterminate
    ''' is ignored.
    ''' </summary>
    Private Sub CLatticeListView_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles Me.ItemCheck
        Try
            Select Case e.NewValue
                Case CheckState.Checked
                    Me._CheckedItemCount = Me.CheckedItems.Count + 1
                Case CheckState.Unchecked
                    Me._CheckedItemCount = Me.CheckedItems.Count - 1
            End Select

        Catch
        End Try
    End Sub

    Public Function CorrectCheckedItemsCount() As Integer
        Return Me._CheckedItemCount
    End Function

    ''' <summary>
    ''' Each element is cast to CListViewColumn by For Each, so an element of another type throws.
    ''' Existing columns are removed first.
    ''' </summary>
    Public Sub SetColumns(ByVal columns As ArrayList)
        Me.Columns.Clear()
        For Each col As Singletons.CListViewColumn In columns
            Me.Columns.Add(col.ColumnName, col.ColumnWidth, col.TextAlignment)
        Next
    End Sub

End Class
