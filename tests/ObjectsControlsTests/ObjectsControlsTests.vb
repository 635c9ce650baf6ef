Imports System.IO
Imports ReportEngine

''' <summary>
''' Each test prepares the environment in the constructor, because xUnit builds a new instance of
''' the class for every test.
''' </summary>
Public Class SortableListViewTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    Private Shared Function NewList(ByVal form As Form) As CSortableListView
        ' The form and list names stay the same both times this is called. That lets the second
        ' list in the test get back the column width the first one saved.
        Dim list As New CSortableListView With {.Name = "Readers", .View = View.Details, .Dock = DockStyle.Fill}
        list.Columns.Add("Name", 120)
        list.Columns.Add("Head", 60)
        form.Controls.Add(list)
        Return list
    End Function

    Private Shared Function Names(ByVal list As ListView) As String
        Return String.Join("|", list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    ''' <summary>What the list view does when its column header is clicked.</summary>
    Private Shared Sub ClickHeader(ByVal list As ListView, ByVal column As Integer)
        ' OnColumnClick is protected, so reflection raises it to reproduce a real header click.
        GetType(ListView).GetMethod("OnColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, New Object() {New ColumnClickEventArgs(column)})
    End Sub

    <Fact>
    Public Sub ListSortsSearchesKeepsItsWidthsAndExportsToCsv()
        Dim file As String = Path.Combine(TestEnvironment.NewFolder("export"), "readers.csv")
        Using form As New Form With {.Name = "ReadersForm"}
            Dim list As CSortableListView = NewList(form)
            ' Each row holds a name, a head number stored as text, and an integer tag used by the
            ' tag searches.
            For Each row In {({"Yard", "3", 30}), ({"Gate, north", "7", 20}), ({"Lobby", "12", 10})}
                list.Items.Add(New ListViewItem(New String() {row(0), row(1)}) With {.Tag = row(2)})
            Next
            form.Show()

            ' Head numbers sort as text, so ascending order gives "12" (Lobby), "3" (Yard), "7"
            ' (Gate). A second click on the same column reverses that order.
            ClickHeader(list, 1)
            Assert.Equal("Lobby|Yard|Gate, north", Names(list))
            ClickHeader(list, 1)
            Assert.Equal("Gate, north|Yard|Lobby", Names(list))
            ClickHeader(list, 0)
            Assert.Equal("Gate, north|Lobby|Yard", Names(list))
            ' SetSortOrder reorders the items straight away, but RestoreSortSettings brings back
            ' the order from the last header click (names ascending).
            list.SetSortOrder(1, SortOrder.Descending)
            Assert.Equal("Gate, north|Yard|Lobby", Names(list))
            list.RestoreSortSettings()
            Assert.Equal("Gate, north|Lobby|Yard", Names(list))

            ' SearchForSubItem returns the index in the current order. In Gate|Lobby|Yard, the "3"
            ' in column 1 is at index 2, and column 0 holds no "3".
            Assert.Equal(2, list.SearchForSubItem("3", 1))
            Assert.Equal(-1, list.SearchForSubItem("3", 0))
            ' With the column left out, the item text is searched, and only the IgnoreCase search
            ' matches "LOBBY".
            Assert.Equal(1, list.SearchForSubItem("LOBBY", IgnoreCase:=True))
            Assert.Equal(-1, list.SearchForSubItem("LOBBY"))
            ' Both tag lookups compare against Tag; an unknown tag gives Nothing.
            Assert.Equal("Yard", list.FindItemByTag(30).Text)
            Assert.Equal("Lobby", list.SearchForItemByTag(10).Text)
            Assert.Null(list.FindItemByTag(99))

            ' The widened first column is saved here and checked later on a new list.
            list.Columns(0).Width = 150
            list.SaveColumnSettings()

            ' Export from the list's context menu: cancelling the file dialog writes nothing.
            Dim export As Action = Sub() list.ContextMenu.MenuItems(0).PerformClick()
            ' Cancelling shows only the save dialog, titled "Save As:", and no file is written.
            Assert.StartsWith("Save As:", TestEnvironment.CloseDialogs(export, DialogResult.Cancel).Single)
            Assert.False(IO.File.Exists(file))
            ' The callback fills in the file name on whichever dialog has an editable combo box.
            ' Other dialogs get DialogResult.Yes, and the third dialog reports that the export is
            ' complete.
            Dim shown = TestEnvironment.HandleDialogs(export,
                Function(f)
                    Dim name As ComboBox = f.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    If name Is Nothing Then Return False
                    name.Text = file
                    TestEnvironment.FindControl(Of Button)(f, "Save").PerformClick()
                    Return True
                End Function, DialogResult.Yes)
            Assert.Equal(3, shown.Count)
            Assert.StartsWith("Done!: Export complete.", shown(2))
            ' The CSV has the column headers joined by ", ", then the rows in the current name
            ' order. A value containing a comma is wrapped in quotes.
            Assert.Equal(New String() {"Name, Head", """Gate, north"", 7", "Lobby, 12", "Yard, 3"}, IO.File.ReadAllLines(file))
        End Using
        Using form As New Form With {.Name = "ReadersForm"}
            Dim list As CSortableListView = NewList(form)
            ' The new list restores the width of 150 that the first list saved.
            list.RestoreColumnSettings()
            Assert.Equal(150, list.Columns(0).Width)
        End Using
    End Sub
End Class

''' <summary>
''' As in SortableListViewTests, each test prepares the environment in the constructor.
''' </summary>
Public Class StatusBarTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub StatusBarShowsProgressAndTheReadersInAlarm()
        Using form As New Form With {.Size = New Size(600, 200)}
            Dim status As New CProgressStatusWithAlarms With {.ShowPanels = True}
            status.Panels.AddRange(New StatusBarPanel() {New StatusBarPanel With {.Width = 250}, New StatusBarPanel With {.Width = 200}})
            ' A panel index past the last panel is kept without effect.
            status.ProgressBarPanel = 2
            status.AlarmPanel = 2
            ' The progress bar goes over the second panel and the alarm text goes into the first.
            status.ProgressBarPanel = 1
            status.AlarmPanel = 0
            form.Controls.Add(status)
            form.Show()

            ' 33 of 200 is 16.5 percent, and the label shows "16%", so the fraction is dropped.
            status.ProgressBar.Maximum = 200
            status.ProgressBar.Value = 33
            Dim percent As Label = TestEnvironment.FindControl(Of Label)(status.ProgressBar)
            Assert.Equal("16%", percent.Text)
            ' A value above Maximum is clamped to 200 and shows "100%". A value of 0 hides the
            ' label.
            status.ProgressBar.Value = 500
            Assert.Equal(200, status.ProgressBar.Value)
            Assert.Equal("100%", percent.Text)
            status.ProgressBar.Value = 0
            Assert.False(percent.Visible)
            ' The bar is laid over the second panel when the status bar draws it.
            Assert.True(TestEnvironment.WaitFor(Function() status.ProgressBar.Visible AndAlso status.ProgressBar.Left >= 250 AndAlso status.ProgressBar.Width = 200))

            ' The reader with head 3 is not marked online and the one with head 5 is. The alarm
            ' panel is expected to show an offline message for the first and an alarm message for
            ' the second.
            Dim offline As CReader = CReaderFactory.FromHeadNumber(3)
            Dim online As CReader = CReaderFactory.FromHeadNumber(5)
            online.IsOnline = True
            status.AlarmingReaders = New ArrayList From {offline, online}
            Assert.True(status.Alarming)
            ' WaitFor is used because the panel text changes over time, showing one reader after
            ' the other.
            Assert.True(TestEnvironment.WaitFor(Function() status.Panels(0).Text = "Reader 3 is offline."))
            Assert.True(TestEnvironment.WaitFor(Function() status.Panels(0).Text = "Reader 5 is in an alarm condition."))
            ' An empty list clears the alarm state and the panel goes back to "No alarms".
            status.AlarmingReaders = New ArrayList
            Assert.False(status.Alarming)
            Assert.True(TestEnvironment.WaitFor(Function() status.Panels(0).Text = "No alarms"))

            ' A double-click on the alarm panel reaches PanelClick too; on a bar with no alarm panel it is only a click.
            Dim heard As New List(Of String)
            AddHandler status.PanelClick, Sub(sender, e) heard.Add("click")
            AddHandler status.AlarmPanelDoubleClicked, Sub(sender, e) heard.Add("alarm")
            ' OnPanelClick is protected, so it is invoked through reflection with a click count of
            ' 2, on the panel that was set as the alarm panel. PanelClick must be heard before
            ' AlarmPanelDoubleClicked.
            Dim click As Reflection.MethodInfo = GetType(StatusBar).GetMethod("OnPanelClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            click.Invoke(status, New Object() {New StatusBarPanelClickEventArgs(status.Panels(0), MouseButtons.Left, 2, 0, 0)})
            Assert.Equal(New String() {"click", "alarm"}, heard)
            Dim plain As New CProgressStatusWithAlarms
            plain.Panels.Add(New StatusBarPanel)
            ' Nothing is asserted for the bar with no alarm panel set; the call only has to
            ' return.
            click.Invoke(plain, New Object() {New StatusBarPanelClickEventArgs(plain.Panels(0), MouseButtons.Left, 2, 0, 0)})
        End Using
    End Sub
End Class

''' <summary>
''' The array forwards its controls' events with the control itself as sender and finds controls by
''' their Tag.
''' </summary>
Public Class ControlArrayTests
    <Fact>
    Public Sub ControlArrayHandlesItsControlsEventsAndFindsThemByTag()
        Using form As New Form
            Dim buttons As New CGeneralControlArray
            Dim clicked As New List(Of String)
            AddHandler buttons.Click, Sub(sender, e) clicked.Add(CType(sender, Control).Text)
            AddHandler buttons.RightMouseButtonDown, Sub(sender, e) clicked.Add("right " & CType(sender, Control).Text)
            AddHandler buttons.MouseButtonDown, Sub(sender, e) clicked.Add("left " & CType(sender, Control).Text)
            For head As Integer = 1 To 3
                ' Each button's Tag is its head number, which the indexer below uses in place of a
                ' position.
                Dim b As Control = New Button With {.Text = "Head " & head, .Tag = head, .Top = head * 30}
                form.Controls.Add(b)
                buttons.Add(b)
            Next
            form.Show()

            ' buttons(2) is the button tagged 2. PerformClick raises only Click, not the
            ' mouse-down events.
            CType(buttons(2), Button).PerformClick()
            Dim down = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' OnMouseDown is protected, so reflection is used. The right button raises only
            ' RightMouseButtonDown and the left button only MouseButtonDown, which is why there
            ' are exactly three entries.
            down.Invoke(buttons(3), New Object() {New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0)})
            down.Invoke(buttons(1), New Object() {New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)})
            Assert.Equal(New String() {"Head 2", "right Head 3", "left Head 1"}, clicked)

            ' A tag that no control has gives Nothing.
            Assert.Null(buttons(9))
            ' After removing tag 2, two controls remain and tag 3 is still found.
            buttons.RemoveByTag(2)
            Assert.Equal(2, buttons.Count)
            Assert.Null(buttons(2))
            Assert.Equal("Head 3", buttons(3).Text)
        End Using
    End Sub
End Class

''' <summary>
''' The tests build a three-section report in memory, so no report file is needed.
''' </summary>
Public Class FilterTests
    ''' <summary>A report listing readers: labels in the page header, their fields in the detail section.</summary>
    Private Shared Function ReadersReport() As Report
        Dim report As New Report
        ' The report header text is not offered as a field. The page-header labels pair with the
        ' detail fields by position, as the field list below shows.
        report.ReportDefinition.Sections.Add(New Section(SectionKind.ReportHeader, New ReportObject(ReportObjectKind.TextObject, "Readers")))
        report.ReportDefinition.Sections.Add(New Section(SectionKind.PageHeader,
            New ReportObject(ReportObjectKind.TextObject, "Reader name"), New ReportObject(ReportObjectKind.TextObject, "Head number")))
        report.ReportDefinition.Sections.Add(New Section(SectionKind.Detail,
            New ReportObject(ReportObjectKind.FieldObject, "{readers.readername}"), New ReportObject(ReportObjectKind.FieldObject, "{readers.headnumber}")))
        Return report
    End Function

    <Fact>
    Public Sub FilterRowsAreAddedAndDeletedAndBuildTheSelectionStrings()
        Using form As New Form With {.Size = New Size(700, 200)}
            Dim panel As New Panel With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            Dim report As Report = ReadersReport()
            Dim filter As New CFilter
            ' The filter's add and remove events are wired up the way a hosting form would wire
            ' them.
            AddHandler filter.AddNewFilter, Sub() filter.addFilter(report, panel)
            AddHandler filter.RemoveFilter, Sub() filter.deleteFilter(panel)
            ' With no rows there is no selection string, only Nothing.
            Assert.Null(filter.GetCrystalSelectionString)

            ' The first row's controls get the suffix 0, and later rows take the next index.
            filter.addFilter(report, panel)
            Dim fields As ComboBox = panel.Controls("ddlFields0")
            Assert.Equal(New String() {"Reader name", "Head number"}, fields.Items.Cast(Of Singletons.CListControlMember).Select(Function(m) m.DisplayName).ToArray)
            CType(panel.Controls("txtFilter0"), TextBox).Text = "Front door"
            ' Choosing how to join the next row adds that row below, and only the last row can be removed.
            CType(panel.Controls("ddlJoiningOperator0"), ComboBox).SelectedIndex = 2
            Assert.True(panel.Controls("ddlFields1").Top > fields.Top)
            Assert.False(panel.Controls("butRemove0").Visible)
            CType(panel.Controls("ddlFields1"), ComboBox).SelectedIndex = 1
            CType(panel.Controls("ddlOperations1"), ComboBox).SelectedIndex = 2
            CType(panel.Controls("txtFilter1"), TextBox).Text = "3"
            ' Each condition is written as {field}, the operator and a quoted value, even for the
            ' number 3. Joining index 2 comes out as "or" and operation index 2 as ">=". The
            ' displayed string uses the labels instead of the field names.
            Assert.Equal("{readers.readername}=""Front door"" or {readers.headnumber}>=""3""", filter.GetCrystalSelectionString)
            Assert.Equal("Reader name = Front door or Head number >= 3", filter.GetDisplayedSelectionString)

            ' Removing row 1 deletes its controls and drops it from the string. Row 0 becomes the
            ' last row again, so its remove button shows and its joining box goes back to "Done".
            CType(panel.Controls("butRemove1"), Button).PerformClick()
            Assert.Null(panel.Controls("txtFilter1"))
            Assert.Equal("{readers.readername}=""Front door""", filter.GetCrystalSelectionString)
            Assert.True(panel.Controls("butRemove0").Visible)
            Assert.Equal("Done", CType(panel.Controls("ddlJoiningOperator0"), ComboBox).Text)
            ' The last row stays when its remove button is clicked.
            CType(panel.Controls("butRemove0"), Button).PerformClick()
            ' The remaining row is still part of the selection string.
            Assert.Equal("{readers.readername}=""Front door""", filter.GetCrystalSelectionString)
        End Using
    End Sub
End Class
