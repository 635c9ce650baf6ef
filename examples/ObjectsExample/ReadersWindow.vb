''' <summary>
''' The example's window mode: the database's readers in a sortable list (right-click exports it
''' to CSV), a status bar listing the readers in alarm, and a report filter over the stand-in
''' report whose selection string is printed.
''' </summary>
Public Class ReadersWindow
    Inherits Form

    ''' <summary>
    ''' The list is WithEvents and its name is fixed, while the column settings are restored on Load
    ''' and saved on FormClosing.
    ''' </summary>
    Private WithEvents List As New CSortableListView With {.Name = "Readers", .View = View.Details, .FullRowSelect = True, .Dock = DockStyle.Fill}
    Private ReadOnly Status As New CProgressStatusWithAlarms With {.ShowPanels = True}
    ''' <summary>
    ''' Filter rows are put into this panel by addFilter and taken out by deleteFilter; the panel
    ''' keeps its 90-pixel height however many rows it holds.
    ''' </summary>
    Private ReadOnly FilterPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 90}
    Private WithEvents Filter As New CFilter
    Private ReadOnly FilterReport As New ReportEngine.Report
    Private WithEvents Selection As New Button With {.Text = "Print selection", .Dock = DockStyle.Top}

    Public Sub New(ByVal readers As IList)
        Name = "ReadersWindow"
        Text = "Readers"
        Size = New Size(720, 420)
        List.Columns.Add("Head", 50)
        List.Columns.Add("Name", 200)
        List.Columns.Add("Online", 70)
        For Each r As CReader In readers
            ' Text cells are strings, and CStr of a Boolean gives "True" or "False", so an online
            ' reader at head 3 shows "3", its name, "True". The Tag keeps the head number itself.
            List.Items.Add(New ListViewItem(New String() {CStr(r.HeadNumber), r.FullReaderName, CStr(r.IsOnline)}) With {.Tag = r.HeadNumber})
        Next
        Status.Panels.AddRange(New StatusBarPanel() {New StatusBarPanel With {.AutoSize = StatusBarPanelAutoSize.Spring}, New StatusBarPanel With {.Width = 150}})
        ' The indices point at the two panels just added: 0 is the spring panel that takes the
        ' spare width, and 1 is the fixed 150-pixel panel.
        Status.AlarmPanel = 0
        Status.ProgressBarPanel = 1
        ' A reader counts as alarming when it is offline or in an alarm condition. The ArrayList
        ' is a copy made here, so later changes to readers are not seen.
        Status.AlarmingReaders = New ArrayList(readers.Cast(Of CReader).Where(Function(r) Not r.IsOnline OrElse r.IsInAlarmCondition).ToList)
        ' The report's labels sit in its page header and its fields in the detail section, in the same order.
        With FilterReport.ReportDefinition.Sections
            .Add(New ReportEngine.Section(ReportEngine.SectionKind.PageHeader, New ReportEngine.ReportObject(ReportEngine.ReportObjectKind.TextObject, "Head number"), New ReportEngine.ReportObject(ReportEngine.ReportObjectKind.TextObject, "Reader name")))
            .Add(New ReportEngine.Section(ReportEngine.SectionKind.Detail, New ReportEngine.ReportObject(ReportEngine.ReportObjectKind.FieldObject, "{readers.headnumber}"), New ReportEngine.ReportObject(ReportEngine.ReportObjectKind.FieldObject, "{readers.readername}")))
        End With
        ' Docking is laid out from the last control in the collection to the first. List comes
        ' first, so its Fill gets only the space the other docked controls leave.
        Controls.AddRange(New Control() {List, Selection, FilterPanel, Status})
    End Sub

    Private Sub ReadersWindow_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        List.RestoreColumnSettings()
        ' The window starts with one filter row. Each AddNewFilter event adds another row with the
        ' same report and panel.
        Filter.addFilter(FilterReport, FilterPanel)
    End Sub

    Private Sub ReadersWindow_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        List.SaveColumnSettings()
    End Sub

    Private Sub Filter_AddNewFilter() Handles Filter.AddNewFilter
        Filter.addFilter(FilterReport, FilterPanel)
    End Sub

    Private Sub Filter_RemoveFilter() Handles Filter.RemoveFilter
        Filter.deleteFilter(FilterPanel)
    End Sub

    Private Sub Selection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Selection.Click
        ' Both strings are built from the filter rows as they stand when the button is clicked.
        Console.WriteLine("Selection: " & Filter.GetCrystalSelectionString)
        Console.WriteLine("Shown as: " & Filter.GetDisplayedSelectionString)
    End Sub
End Class
