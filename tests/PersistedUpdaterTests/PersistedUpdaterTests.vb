Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports PersistedUpdater

''' <summary>
''' All three classes share one xUnit collection, so their tests run one after another rather than
''' in parallel, since every test reads and writes the same My.Settings store.
''' </summary>
<Collection("My.Settings")>
Public Class UpdateCheckTests
    Public Sub New()
        ' xUnit builds a new instance for every test, so this preparation runs before each test of
        ' the class.
        TestEnvironment.Prepare()
    End Sub

    ''' <summary>A folder holding an update description (and the package when named).</summary>
    Private Shared Function Location(ByVal version As String, Optional ByVal package As String = Nothing) As String
        ' The description always names Setup.zip, but that file is written only when a package is
        ' passed, so Location("999.0") yields a newer version whose package is absent.
        Dim folder As String = TestEnvironment.NewFolder("updates")
        File.WriteAllText(Path.Combine(folder, "update.txt"), "Version=" & version & vbLf & "Package=Setup.zip" & vbLf)
        If package IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "Setup.zip"), package)
        Return folder
    End Function

    ''' <summary>Lets the controller's timer run one check; returns the boxes shown, answered with the answer.</summary>
    Private Shared Function CheckOnTimer(ByVal controller As CPersistedUpdateController, ByVal answer As DialogResult) As List(Of String)
        ' This flag is set from the completion handler and polled below; the handler is attached
        ' before the interval shrinks so a check that completes quickly is not missed.
        Dim done As Boolean
        AddHandler controller.CheckForUpdateCompleted, Sub()
                                                           ' The interval goes back to 7 days before the flag
                                                           ' is set, so the timer is put back on a long
                                                           ' interval before the caller continues.
                                                           controller.UpdateIntervalInDays = 7
                                                           done = True
                                                       End Sub
        ' 1.5 / 86400 days is 1.5 seconds, which makes the controller's timer start a check almost
        ' at once.
        controller.UpdateIntervalInDays = 1.5 / 86400
        ' The wait runs inside CloseDialogs, so each box raised during the check is answered with
        ' the given result; the assert fails if no completion comes within 20000 ms.
        Return TestEnvironment.CloseDialogs(Sub() Assert.True(TestEnvironment.WaitFor(Function() done, 20000)), answer)
    End Function

    <Fact>
    Public Sub ANewerVersionIsOfferedOnTheTimerAndFetchedWhenAccepted()
        Using server As New FolderServer(Location("999.0", "package bytes"), "/updates/"),
              controller As New CPersistedUpdateController With {.DefaultUpdateLocation = server.Url}
            ' Reset makes the controller use DefaultUpdateLocation, here the local server's URL,
            ' as its update location.
            controller.Reset()
            Dim shown As List(Of String) = CheckOnTimer(controller, DialogResult.Yes)
            ' Accepting version 999.0 gives two boxes, first the offer and then a notice naming
            ' where the package was saved.
            Assert.Equal(2, shown.Count)
            Assert.StartsWith("Update Found: An update was found", shown(0))
            ' The path is captured from the text after "downloaded to" up to Setup.zip; reading it
            ' proves the served bytes arrived unchanged.
            Dim fetched As String = Text.RegularExpressions.Regex.Match(shown(1), "downloaded to (.+Setup\.zip)").Groups(1).Value
            Assert.Equal("package bytes", File.ReadAllText(fetched))
        End Using
    End Sub

    <Fact>
    Public Sub DeclinedSameVersionMissingPackageAndUnreachableLocationTakeTheirPaths()
        ' One controller walks four cases in turn, switching only UpdateLocation between timer
        ' checks.
        Using controller As New CPersistedUpdateController
            controller.UpdateLocation = Location("999.0")
            ' Declining the newer version leaves only the offer box.
            Assert.Single(CheckOnTimer(controller, DialogResult.No))

            controller.UpdateLocation = Location("0.0.1")
            ' Version 0.0.1 is not newer, so no box appears even though Yes would be given.
            Assert.Empty(CheckOnTimer(controller, DialogResult.Yes))

            controller.UpdateLocation = Location("999.0")
            Dim shown As List(Of String) = CheckOnTimer(controller, DialogResult.Yes)
            ' The version is accepted, but the folder has no Setup.zip, so the last box reports
            ' the missing directory.
            Assert.Contains("not able to locate the Update directory", shown.Last)

            ' The port comes from FreePort and no server is started on it, so the fetch of
            ' update.txt cannot succeed.
            controller.UpdateLocation = "http://127.0.0.1:" & FolderServer.FreePort() & "/updates/"
            shown = CheckOnTimer(controller, DialogResult.OK)
            ' Only when a network is available does the check report the failed fetch in exactly
            ' one box; otherwise it shows none.
            If NetworkInterface.GetIsNetworkAvailable() Then
                Assert.Contains("Update Controller: update.txt could not be fetched from " & controller.UpdateLocation, shown.Single)
            Else
                Assert.Empty(shown)
            End If
        End Using
    End Sub
End Class

<Collection("My.Settings")>
Public Class SettingsFormTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        ' The search includes nested controls, and Single throws unless exactly one control has
        ' the name.
        Return CType(form.Controls.Find(name, True).Single, T)
    End Function

    ''' <summary>The text of the user.config files that My.Settings.Save wrote.</summary>
    Friend Shared Function UserConfig() As String
        ' Every user.config found under the data folder is read and joined, however deep
        ' My.Settings placed it.
        Return String.Join("", Directory.GetFiles(Path.Combine(TestEnvironment.Prepare(), "data"), "user.config", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    <Fact>
    Public Sub AppliedAndAcceptedSettingsAreKeptAndLoadedByANewController()
        Using controller As New CPersistedUpdateController, form As New frmUpdateControllerSettings(controller)
            form.Show()
            Find(Of TextBox)(form, "txtUpdateLocation").Text = "http://updates.test/app/"
            Find(Of CheckBox)(form, "chkAutoDetectProxy").Checked = False
            Find(Of TextBox)(form, "txtAddress").Text = "proxy.test"
            Find(Of TextBox)(form, "txtPort").Text = ""
            Find(Of TextBox)(form, "txtUsername").Text = "ann"
            Find(Of NumericUpDown)(form, "nudUpdateIntervalDays").Value = 2
            Find(Of NumericUpDown)(form, "nudUpdateIntervalHours").Value = 12
            Dim apply As Button = Find(Of Button)(form, "btnApply")
            apply.PerformClick()
            ' Apply disables itself once the changes are applied.
            Assert.False(apply.Enabled)
            Assert.Equal("http://proxy.test/", controller.ProxyAddress.ToString)
            ' 2 days plus 12 hours gives 2.5 days.
            Assert.Equal(2.5, controller.UpdateIntervalInDays)
            Assert.Contains("http://updates.test/app/", UserConfig())

            Find(Of TextBox)(form, "txtUpdateLocation").Text = "/srv/updates"
            ' The accept button closes with OK and also keeps the new location, which the new
            ' controller below reads back.
            form.AcceptButton.PerformClick()
            Assert.Equal(DialogResult.OK, form.DialogResult)
        End Using
        Using loaded As New CPersistedUpdateController
            loaded.LoadSettings()
            Assert.Equal("/srv/updates", loaded.UpdateLocation)
            Assert.Equal("http://proxy.test/", loaded.ProxyAddress.ToString)
            Assert.False(loaded.AutoDetectProxy)
            Assert.Equal("ann", loaded.ProxyUserName)
            Assert.Equal(2.5, loaded.UpdateIntervalInDays)
        End Using
        Assert.Contains("/srv/updates", UserConfig())
    End Sub

    <Fact>
    Public Sub ResetAsksThenRestoresTheDefaults()
        Using controller As New CPersistedUpdateController With {.DefaultUpdateLocation = "http://default.test/"},
              form As New frmUpdateControllerSettings(controller)
            form.Show()
            Find(Of TextBox)(form, "txtUpdateLocation").Text = "http://updates.test/other/"
            Find(Of NumericUpDown)(form, "nudUpdateIntervalDays").Value = 3
            Find(Of Button)(form, "btnApply").PerformClick()
            Dim reset As Button = Find(Of Button)(form, "btnReset")
            ' Answering No to the confirmation leaves the applied location in place.
            TestEnvironment.CloseDialogs(Sub() reset.PerformClick(), DialogResult.No)
            Assert.Equal("http://updates.test/other/", controller.UpdateLocation)

            Dim shown As List(Of String) = TestEnvironment.CloseDialogs(Sub() reset.PerformClick(), DialogResult.Yes)
            Assert.Contains("Current settings will be lost", shown.Single)
            Assert.Equal("http://default.test/", controller.UpdateLocation)
            Assert.Equal("http://default.test/", Find(Of TextBox)(form, "txtUpdateLocation").Text)
            Assert.Equal(7, controller.UpdateIntervalInDays)
            Assert.True(controller.AutoDetectProxy)
        End Using
        Using loaded As New CPersistedUpdateController
            loaded.LoadSettings()
            ' After a confirmed reset the stored location is empty; the default comes only from
            ' the DefaultUpdateLocation property and is not written to the settings.
            Assert.True(String.IsNullOrEmpty(loaded.UpdateLocation))
            Assert.Equal(7, loaded.UpdateIntervalInDays)
        End Using
    End Sub
End Class

<Collection("My.Settings")>
Public Class ProxySettingsTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    <Fact>
    Public Sub ProxySettingsAreKeptAsTheyChange()
        Dim proxy As New PersistedProxySettings With {.AutodetectProxy = True, .ProxyUseDefaultCredentials = False, .ProxyDomain = ""}
        Assert.True(proxy.AutodetectProxy)
        ' Giving an address turns autodetection off, as the next assert checks.
        proxy.ProxyAddress = New Uri("http://proxy.test:3128/")
        proxy.ProxyUserName = "bob"
        Assert.False(proxy.AutodetectProxy)
        ' No explicit save is called, so each property change has already reached user.config.
        Assert.Contains("http://proxy.test:3128/", SettingsFormTests.UserConfig())
        Assert.Contains("bob", SettingsFormTests.UserConfig())
        Using loaded As New CPersistedUpdateController
            loaded.LoadSettings()
            Assert.Equal("http://proxy.test:3128/", loaded.ProxyAddress.ToString)
            Assert.Equal("bob", loaded.ProxyUserName)
            Assert.False(loaded.AutoDetectProxy)
        End Using
    End Sub
End Class
