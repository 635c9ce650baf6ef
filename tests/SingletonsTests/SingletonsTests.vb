Imports System.IO
Imports System.Threading
Imports Singletons

Public Class SettingsTests
    ''' <summary>
    ''' Prepare points the registry and settings folders into the run's folder before any setting is
    ''' read or saved.
    ''' </summary>
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub SavedSettingIsReadBackAndMissingOneGivesItsDefault()
        Dim settings As CSettingsManager = CSettingsManager.GetInstance
        settings.SaveSetting(CSettingsManager.SettingTypes.CommPort, "COM 7")
        Assert.Equal("COM 7", settings.GetSetting(CSettingsManager.SettingTypes.CommPort))
        ' A setting that was never saved gives the default passed in. With no default passed,
        ' DatabaseType gives "FireBird" and ControllerAttachesToPC gives the Boolean True.
        Assert.Equal("fallback", settings.GetSetting(CSettingsManager.SettingTypes.ServerManagerType, "fallback"))
        Assert.Equal("FireBird", settings.GetSetting(CSettingsManager.SettingTypes.DatabaseType))
        Assert.Equal(True, settings.GetSetting(CSettingsManager.SettingTypes.ControllerAttachesToPC))
        ' settings kept only in memory
        settings.SaveSetting(CSettingsManager.SettingTypes.ControllerMajorVersion, "4")
        ' Saved as the text "4", the value comes back as the number 4.
        Assert.Equal(4, settings.GetSetting(CSettingsManager.SettingTypes.ControllerMajorVersion))
    End Sub

    <Fact>
    Public Sub RegistryHelpersKeepValuesPerProgramAndWriteTheDefaultBack()
        ' Values are kept per program name: Colour, saved under OtherProgram, reads back there but
        ' gives the empty default without the program argument.
        CSettingsManager.SaveRegistrySetting("Settings", "Colour", "blue", "OtherProgram")
        Assert.Equal("blue", CSettingsManager.GetRegistrySetting("Settings", "Colour", "", "OtherProgram"))
        Assert.Equal("", CSettingsManager.GetRegistrySetting("Settings", "Colour"))
        ' A missing value returns its default and writes it back, so the next read, with default
        ' "0", still gives "42".
        Assert.Equal("42", CSettingsManager.GetRegistrySetting("Settings", "Answer", "42", "OtherProgram"))
        Assert.Equal("42", CSettingsManager.GetRegistrySetting("Settings", "Answer", "0", "OtherProgram"))
    End Sub
End Class

Public Class FormPlacementTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub FormPlacementIsSavedAndRestored()
        Using saved As New Form With {.Name = "PlacedForm", .StartPosition = FormStartPosition.Manual, .Location = New Point(30, 40), .Size = New Size(300, 200)}
            ' PersistMe keeps the location and size under the form's Name; the Using then disposes
            ' the form.
            Call New CFormSettings().PersistMe(saved)
        End Using
        ' Only the Name matches the saved form, so the restored placement must come from the
        ' stored settings.
        Using restored As New Form With {.Name = "PlacedForm", .StartPosition = FormStartPosition.Manual}
            Assert.NotNull(New CFormSettings().Load(restored))
            Assert.Equal(New Point(30, 40), restored.Location)
            Assert.Equal(New Size(300, 200), restored.Size)
        End Using
        Using unknown As New Form With {.Name = "NeverSaved"}
            Dim raised As Boolean
            Dim settings As New CFormSettings()
            ' A Name with nothing stored raises SaveSettings and makes Load return Nothing.
            AddHandler settings.SaveSettings, Sub() raised = True
            Assert.Null(settings.Load(unknown))
            Assert.True(raised)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSharedKeepsAnObjectInBinaryForm()
        Dim widths As New ArrayList From {10, 20, 30}
        ' The list is kept in binary form under the given file name; Load of a name that was never
        ' saved returns Nothing.
        CSettingsShared.Persist(widths, "widths.bin")
        Assert.Equal(widths, CSettingsShared.Load("widths.bin"))
        Assert.Null(CSettingsShared.Load("missing.bin"))
        ' A save that fails leaves the file free for the next one.
        Assert.Throws(Of ApplicationException)(Sub() CSettingsShared.Persist(New ArrayList From {New Control}, "widths.bin"))
        CSettingsShared.Persist(widths, "widths.bin")
        Assert.Equal(widths, CSettingsShared.Load("widths.bin"))
    End Sub
End Class

Public Class ErrorReportTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    ''' <summary>
    ''' Polls, with WaitFor's default of 5 seconds, until the file exists and holds a line
    ''' containing the text. Returns that line, or Nothing on timeout.
    ''' </summary>
    Private Shared Function WaitForLine(ByVal file As String, ByVal text As String) As String
        Dim found As String = Nothing
        TestEnvironment.WaitFor(Function()
                                    If Not IO.File.Exists(file) Then Return False
                                    found = IO.File.ReadAllLines(file).FirstOrDefault(Function(l) l.Contains(text))
                                    Return found IsNot Nothing
                                End Function)
        Return found
    End Function

    <Fact>
    Public Sub ErrorsAreShownAndLoggedInTheErrorDirectory()
        Dim folder As String = TestEnvironment.NewFolder("errors")
        ' Logs go into a fresh folder; the Finally clears the setting again so that later tests
        ' don't write there.
        CSettingsManager.GetInstance.SaveSetting(CSettingsManager.SettingTypes.ErrorDirectory, folder)
        Try
            ' The message box is closed with OK, and its caption and text come back as the single
            ' entry of shown.
            Dim shown = TestEnvironment.CloseDialogs(Sub() CErrorManager.ReportError(CErrorManager.ErrorLevels.Major, "Disk full"))
            Assert.Contains("Major Error: Disk full", shown.Single)
            Dim line As String = WaitForLine(Path.Combine(folder, "DebuggingOutput.txt"), "Disk full")
            ' Each log line holds a number, a date with milliseconds and level:message, separated
            ' by " » ".
            Assert.Matches("^\d+ » \d{4}/\d\d/\d\d \d\d:\d\d:\d\d:\d{3} » Major:Disk full$", line)

            ' Only the file name of the given path is kept: the line lands in Sync.txt inside the
            ' error directory, not on c:.
            CErrorManager.WriteToFile("a plain line", "c:\Sync.txt")
            Assert.NotNull(WaitForLine(Path.Combine(folder, "Sync.txt"), "a plain line"))
            CErrorManager.WriteToFile("a c line", "c:\CommsLog.txt")
            Assert.NotNull(WaitForLine(Path.Combine(folder, "CommsLog.txt"), "a c line"))
        Finally
            CSettingsManager.GetInstance.SaveSetting(CSettingsManager.SettingTypes.ErrorDirectory, "")
        End Try
    End Sub
End Class

Public Class SingleInstanceTests
    <Fact>
    Public Sub AnotherProcessOfTheSameNameIsFound()
        ' The copy below takes the test host's own process name.
        Dim name As String = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess.MainModule.ModuleName)
        Dim copy As String = Path.Combine(TestEnvironment.NewFolder("instance"), name)
        ' A copy of sleep named like the host gives a second process of that name. "30" keeps it
        ' alive, and Kill in the Finally ends it.
        File.Copy("/bin/sleep", copy)
        Using other As Process = Process.Start(copy, "30")
            Try
                ' Waits until the new process is listed under the name before checking for it.
                TestEnvironment.WaitFor(Function() Process.GetProcessesByName(name).Any(Function(p) p.Id = other.Id))
                Assert.True(CSingleInstanceRunning.CheckDuplicateRunning())
                Dim found As Process = Win32Helper.GetRunningInstance()
                Assert.NotNull(found)
                Assert.NotEqual(Process.GetCurrentProcess.Id, found.Id)
                ' A name that no process has gives Nothing.
                Assert.Null(Win32Helper.GetRunningInstance(name & "-none"))
            Finally
                other.Kill()
            End Try
        End Using
    End Sub
End Class

Public Class HelperTests
    Private Enum Doors
        Front_Door = 1
        Back_Door = 2
    End Enum

    <Fact>
    Public Sub EnumsConvertToAndFromTextWithSpaces()
        ' Underscores in member names read as spaces in both directions. A value that is no member
        ' gives "Error", and unknown text gives -100000.
        Assert.Equal("Back Door", VariousFunctions.EnumToString(GetType(Doors), 2))
        Assert.Equal("Error", VariousFunctions.EnumToString(GetType(Doors), "x"))
        Assert.Equal(1, VariousFunctions.StringToEnum(GetType(Doors), "Front Door"))
        Assert.Equal(-100000, VariousFunctions.StringToEnum(GetType(Doors), "Side Door"))
    End Sub

    <Fact>
    Public Sub ListMembersSortByNameAndCompareByNameAndValue()
        Dim items As New ArrayList From {New CListControlMember("beta", 2), New CListControlMember("Alpha", 1)}
        ' An empty member serves as the comparer; sorting by name puts "Alpha" (value 1) first,
        ' and ToString gives "value - name".
        items.Sort(New CListControlMember())
        Assert.Equal("1 - Alpha", items(0).ToString)
        ' Values 1 and "1" count as equal; values 1 and 2 do not.
        Assert.True(New CListControlMember("a", 1).Equals(New CListControlMember("a", "1")))
        Assert.False(New CListControlMember("a", 1).Equals(New CListControlMember("a", 2)))
    End Sub

    <Fact>
    Public Sub ListViewColumnDefaultsToTextFields()
        ' Without a key or type, the column takes "id" and String; the five-argument form sets
        ' both.
        Dim column As New CListViewColumn("Name", "empname", True, 100)
        Assert.Equal(GetType(String), column.FieldType)
        Assert.Equal("id", column.PrimaryKey)
        Assert.Equal(GetType(Integer), New CListViewColumn("Age", "age", "empid", 50, GetType(Integer)).FieldType)
    End Sub

    <Fact>
    Public Sub WalkThroughCollectsEditableControlsInsideGroups()
        Using form As New Form
            Dim group As New GroupBox
            group.Controls.AddRange(New Control() {New TextBox, New CheckBox, New Label})
            form.Controls.AddRange(New Control() {group, New ComboBox, New Button, New Label})
            Dim walker As New CWalkThroughControls(form)
            ' Only the TextBox, CheckBox and ComboBox are collected; the labels, the button and
            ' the group itself are skipped. The group's children come first, as the group is the
            ' form's first control.
            Assert.Equal(3, walker.ArrayOfControls.Count)
            Assert.Equal(New String() {"TextBox", "CheckBox", "ComboBox"}, Enumerable.Range(0, 3).Select(Function(i) walker.getControlType(i)).ToArray)
            ' Controls inside a panel are collected too.
            Dim panel As New Panel
            panel.Controls.Add(New TextBox)
            form.Controls.Add(panel)
            Assert.Equal(4, New CWalkThroughControls(form).ArrayOfControls.Count)
        End Using
    End Sub
End Class
