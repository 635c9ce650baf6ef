Imports System.Net
Imports Objects

''' <summary>Firmware packages in folders, as a publisher keeps them.</summary>
Friend Module Packages
    ''' <summary>Saves a package as code-version.enc and its .gz beside it.</summary>
    Function Make(ByVal folder As String, ByVal code As String, ByVal description As String, ByVal version As String) As String
        ' Only the gzipped package is written, at the returned path plus ".gz". Data holds the
        ' version, so the content of each package differs.
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, code & "-" & version & ".enc")
        Dim package As New CEncFile With {.ProductCode = code, .Description = description, .FirmwareVersion = version, .Data = New List(Of String) From {version}}
        package.Save(file & ".gz")
        Return file
    End Function

    ''' <summary>Door reader 1.9 and 1.10, controller 2.0, each product in its own folder.</summary>
    Function Folder() As String
        Dim root As String = TestEnvironment.NewFolder("packages")
        ' Door reader versions 1.9 and 1.10 let tests check the order of versions whose text order
        ' and numeric order differ.
        Make(Path.Combine(root, "DoorReader"), "DR", "Door reader", "1.9")
        Make(Path.Combine(root, "DoorReader"), "DR", "Door reader", "1.10")
        Make(Path.Combine(root, "Controller"), "CT", "Controller", "2.0")
        Return root
    End Function

    ''' <summary>Writes the versions files and the summary of a folder, as jobs 3 and 4 do.</summary>
    Function Publish(ByVal root As String) As String
        ' Versions files are written first, one per product folder with subfolders included. A
        ' summary over the root is then saved under its default file name, and that path is
        ' returned.
        dlgCreateVersionsFile.CreateVersionsFiles(root, True)
        dlgCreateSummaryFile.CreateSummaryFile(root, True).SaveToFile(Path.Combine(root, CVersionSummaryCollection.DefaultFileName))
        Return Path.Combine(root, CVersionSummaryCollection.DefaultFileName)
    End Function

    ''' <summary>
    ''' The application's shared settings object. Tests set and read its values directly, and Reload
    ''' reads back what was saved.
    ''' </summary>
    Function Settings() As WelsaDex.My.MySettings
        Return WelsaDex.My.MySettings.Default
    End Function

    ''' <summary>
    ''' TestEnvironment.HandleDialogs, where a handler that fails closes its form, so that the test
    ''' fails with the handler's failure instead of waiting for the form.
    ''' </summary>
    Function HandleDialogs(ByVal action As Action, ByVal handler As Func(Of Form, Boolean)) As List(Of String)
        ' Holds the first exception a handler throws; later ones are dropped.
        Dim failure As Exception = Nothing
        Dim shown As List(Of String) = Nothing
        Try
            ' A failing handler closes its form itself and returns True. The form is then not also
            ' closed with OK, and the action's ShowDialog returns.
            shown = TestEnvironment.HandleDialogs(action,
                Function(f)
                    Try
                        Return handler(f)
                    Catch ex As Exception
                        If failure Is Nothing Then failure = ex
                        f.Close()
                        Return True
                    End Try
                End Function)
        Catch ex As Exception When failure IsNot Nothing
        End Try
        ' Once a handler has failed, an exception from the action (such as its own Assert seeing
        ' the closed form's result) is swallowed above. The handler's failure is then rethrown
        ' with its original stack trace.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Return shown
    End Function
End Module

Public Class UpgradeFileTests
    ' The key CParseTextFile.ReadProperties decrypts the property lines with.
    Private Const Key As String = "HglajdD213"

    Private Shared Function Parse(ByVal ParamArray lines() As String) As (Parser As CParseTextFile, Events As List(Of String))
        ' Each call gets a new folder, so parses never share a file.
        Dim file As String = Path.Combine(TestEnvironment.NewFolder("upgrade"), "upgrade.txt")
        IO.File.WriteAllLines(file, lines)
        Dim parser As New CParseTextFile(file)
        Dim events As New List(Of String)
        ' Events are recorded in order as text; WaitFor pumps messages until "complete" arrives or
        ' 5 seconds pass.
        AddHandler parser.SetFileLength, Sub(length) events.Add("length " & length)
        AddHandler parser.ReadLine, Sub(sender, e) events.Add("line")
        AddHandler parser.ParsingComplete, Sub(sender, e) events.Add("complete")
        parser.Start()
        Assert.True(TestEnvironment.WaitFor(Function() events.Contains("complete")))
        Return (parser, events)
    End Function

    <Fact>
    Public Sub AnUpgradeFileGivesItsTextPropertiesAndFrames()
        ' Layout: free text lines, a "»»»»" line, the property lines encrypted with Key, another
        ' "»»»»", then one data frame per line.
        Dim properties As String() = {"»ProductCode: ""DR""", "»Firmware: ""1.4.12""", "»Hardware: ""2.1""", "»AddressMin: ""4096""",
                                      "»AddressMax: ""8191""", "»PerformErase: ""False""", "»Voltage: ""33""", "»Description: ""Door reader"""}
        Dim read = Parse({"Door reader firmware", "", "Fixes the relay.", "»»»»"}.
                         Concat(properties.Select(Function(p) EncryptDecrypt.Encrypt(p, Key))).
                         Concat({"»»»»", "5A 01 B0 03 05 0F 03 5C BD;", "DA"}).ToArray)
        ' The two data lines give length 2 and one ReadLine each; the text lines and property
        ' lines raise no events.
        Assert.Equal({"length 2", "line", "line", "complete"}, read.Events)
        With read.Parser
            ' Text lines before the first marker are joined with nothing between them, and the
            ' empty line adds nothing.
            Assert.Equal("Door reader firmwareFixes the relay.", .GetUpgradeInfo)
            Assert.Equal({"DR", "1.4.12", "2.1", "Door reader"}, {.ProductCode, .FirmwareVersion, .HardwareVersion, .Description})
            Assert.Equal({4096, 8191}, {.MinimumAddress, .MaximumAddress})
            Assert.False(.PerformErase)
            Assert.Equal(33, CInt(.Voltage))
            ' The trailing ";" is not part of a frame; each frame prints as hex bytes with the
            ' separator given.
            Assert.Equal({"5A 01 B0 03 05 0F 03 5C BD", "DA"}, .GetArrayList.Cast(Of CFrame).Select(Function(f) f.PrintHexBytes(" ")))
        End With

        ' Without properties or data: the defaults, and no length reported.
        read = Parse("Text only", "»»»»", "»»»»")
        Assert.Equal({"complete"}, read.Events)
        With read.Parser
            ' Without properties, each value keeps its default: this message as the product code,
            ' address 0, erase True and voltage 50. The minimum address can still be set.
            Assert.Equal("No Product information found in file.", .ProductCode)
            Assert.Equal(0, .MinimumAddress)
            .MinimumAddress = 4096
            Assert.Equal(4096, .MinimumAddress)
            Assert.True(.PerformErase)
            Assert.Equal(50, CInt(.Voltage))
            Assert.Empty(.GetArrayList)
        End With
    End Sub

    <Fact>
    Public Sub APackageIsSavedAndLoadedAsXmlAndAsGzip()
        Dim folder As String = TestEnvironment.NewFolder("package")
        Dim package As New CEncFile With {.ProductCode = "DR", .EEPROM = "1", .Processor = "PIC18", .FirmwareVersion = "1.4.12", .HardwareVersion = "2.1",
                                          .MinimumAddress = 4096, .MaximumAddress = 8191, .PerformErase = True, .Voltage = 33,
                                          .Description = "Door reader", .ChangeLog = "Relay", .Data = New List(Of String) From {"1,2", "3,4"}}
        ' The same package goes to a plain file and to a ".gz" file, and each must load back with
        ' every field.
        For Each name As String In {"plain.enc", "packed.enc.gz"}
            Assert.True(CBool(package.Save(Path.Combine(folder, name))))
            Dim loaded As New CEncFile
            Assert.True(loaded.Load(Path.Combine(folder, name)))
            Assert.Equal({"DR", "1", "PIC18", "1.4.12", "2.1", "Door reader", "Relay"},
                         {loaded.ProductCode, loaded.EEPROM, loaded.Processor, loaded.FirmwareVersion, loaded.HardwareVersion, loaded.Description, loaded.ChangeLog})
            Assert.Equal({4096, 8191, 33}, {loaded.MinimumAddress, loaded.MaximumAddress, CInt(loaded.Voltage)})
            Assert.True(loaded.PerformErase)
            Assert.Equal(package.Data, loaded.Data)
        Next

        ' A file that is no package, or none at all, gives False and leaves the values.
        IO.File.WriteAllText(Path.Combine(folder, "bad.enc"), "not a package")
        Dim kept As New CEncFile With {.ProductCode = "KEPT"}
        Assert.False(kept.Load(Path.Combine(folder, "bad.enc")))
        Assert.False(kept.Load(Path.Combine(folder, "missing.enc")))
        Assert.Equal("KEPT", kept.ProductCode)
    End Sub
End Class

Public Class VersionsDialogTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    ''' <summary>
    ''' A folder of Nothing leaves the folder the dialog offers. The handler fills the fields and
    ''' clicks OK; shown must hold only this dialog, so no message box appeared.
    ''' </summary>
    Private Shared Sub CreateVersions(ByVal folder As String, ByVal subfolders As Boolean)
        Dim shown = Packages.HandleDialogs(
            Sub()
                Using dialog As New dlgCreateVersionsFile
                    Assert.Equal(DialogResult.OK, dialog.ShowDialog())
                End Using
            End Sub,
            Function(f)
                Dim dialog = CType(f, dlgCreateVersionsFile)
                If folder IsNot Nothing Then dialog.txtSelectedFolder.Text = folder
                dialog.chkIncludeSubDirectories.Checked = subfolders
                dialog.OK_Button.PerformClick()
                Return True
            End Function)
        Assert.Single(shown)
    End Sub

    <Fact>
    Public Sub TheVersionsDialogWritesAVersionsFileForEachFolderOfPackages()
        Dim root As String = Packages.Folder()
        ' The root itself holds no packages, so without subfolders no versions file is written.
        ' The folder is still kept as VersionFilePath.
        CreateVersions(root, False)
        Assert.Empty(Directory.GetFiles(root, "*.xml", SearchOption.AllDirectories))
        Assert.Equal(root, Settings.VersionFilePath)

        ' The dialog offers the folder kept.
        CreateVersions(Nothing, True)
        ' With subfolders included, each product folder gets its own versions file, holding its
        ' code and description.
        Dim doorReader As New CPeldenixVersionCollection
        Assert.True(doorReader.LoadFromFile(Path.Combine(root, "DoorReader", CPeldenixVersionCollection.DefaultFileName)))
        Assert.Equal({"DR", "Door reader"}, {doorReader.ProductCode, doorReader.ProductDescription})
        ' The versions list 1.10 before 1.9, and each entry names the gzipped package.
        Assert.Equal({"1.10", "1.9"}, doorReader.PeldenixVersions.Select(Function(v) v.FirmwareVersionString))
        Assert.Equal({"DR-1.10.enc.gz", "DR-1.9.enc.gz"}, doorReader.PeldenixVersions.Select(Function(v) v.FileName))
        Assert.True(File.Exists(Path.Combine(root, "Controller", CPeldenixVersionCollection.DefaultFileName)))
        ' Writing versions files adds no summary in the root.
        Assert.False(File.Exists(Path.Combine(root, CVersionSummaryCollection.DefaultFileName)))
    End Sub

    <Fact>
    Public Sub TheSummaryDialogListsTheVersionsFilesBelowTheFolder()
        Dim root As String = Packages.Folder()
        ' The versions files exist before the summary dialog runs, so it has files to list.
        dlgCreateVersionsFile.CreateVersionsFiles(root, True)
        ' A folder that doesn't exist is reported, and the dialog stays open.
        Dim missing As String = Path.Combine(root, "missing")
        Dim showDialog As Action = Sub()
                                       Using dialog As New dlgCreateSummaryFile
                                           dialog.ShowDialog()
                                       End Using
                                   End Sub
        Dim shown = Packages.HandleDialogs(showDialog,
            Function(f)
                ' Only the summary dialog is filled in; the error box gets False and is closed
                ' with OK.
                Dim dialog = TryCast(f, dlgCreateSummaryFile)
                If dialog Is Nothing Then Return False
                dialog.txtSelectedFolder.Text = missing
                dialog.OK_Button.PerformClick()
                ' The dialog is still visible after OK, because the missing folder kept it open;
                ' Cancel then closes it.
                Assert.True(dialog.Visible)
                dialog.Cancel_Button.PerformClick()
                Return True
            End Function)
        ' shown(0) is the summary dialog and shown(1) is the error box, with caption "Error!" and
        ' naming the missing folder.
        Assert.Equal(2, shown.Count)
        Assert.StartsWith("Error!: ", shown(1))
        Assert.Contains(missing, shown(1))

        shown = Packages.HandleDialogs(showDialog,
            Function(f)
                Dim dialog = CType(f, dlgCreateSummaryFile)
                dialog.txtSelectedFolder.Text = root
                dialog.OK_Button.PerformClick()
                Return True
            End Function)
        Assert.Single(shown)
        ' A successful run keeps the folder as SummaryFilePath.
        Assert.Equal(root, Settings.SummaryFilePath)

        Dim summary As New CVersionSummaryCollection
        Assert.True(summary.LoadFromFile(Path.Combine(root, CVersionSummaryCollection.DefaultFileName)))
        ' Web locations are relative to the root with "/" separators. OrderBy makes the check
        ' independent of the order in which the folders were found.
        Assert.Equal({"Controller/Versions.xml", "DoorReader/Versions.xml"}, summary.VersionFiles.Select(Function(v) v.WebLocation).OrderBy(Function(v) v))
        ' Sort orders products by code, CT before DR, and DR holds its two versions.
        summary.Sort()
        Assert.Equal({"CT", "DR"}, summary.PeldenixVersions.Select(Function(c) c.ProductCode))
        Assert.Equal(2, summary.PeldenixVersions(1).PeldenixVersions.Count)
    End Sub

    <Fact>
    Public Sub ViewingVersionsSavesAnEditedDescriptionIntoThePackageAndTheVersionsFile()
        Dim root As String = Packages.Folder()
        Dim summary As New CVersionSummaryCollection
        summary.LoadFromFile(Packages.Publish(root))
        ' The controller's write time is used below to show that editing a door reader version
        ' leaves the controller's versions file untouched.
        Dim controller As String = Path.Combine(root, "Controller", CPeldenixVersionCollection.DefaultFileName)
        Dim controllerWritten As Date = File.GetLastWriteTimeUtc(controller)
        Dim shown = Packages.HandleDialogs(
            Sub()
                Using dialog As New dlgViewVersions
                    dialog.SetVersionsFile(summary)
                    Assert.Equal(DialogResult.OK, dialog.ShowDialog())
                End Using
            End Sub,
            Function(f)
                Dim tree As VersionsTreeView = CType(f, dlgViewVersions).tvwVersionsWeb
                ' Product nodes read "description (code)".
                Assert.Equal({"Controller (CT)", "Door reader (DR)"}, tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                Dim version As TreeNode = tree.Nodes(1).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "1.9 - Door reader")
                ' BeginEdit opens the tree's label edit box, found as its TextBox. EndEdit(False)
                ' commits the text, since False means not cancelled.
                version.BeginEdit()
                TestEnvironment.FindControl(Of TextBox)(tree).Text = "1.9 - Door reader (withdrawn)"
                version.EndEdit(False)
                Assert.Equal("1.9 - Door reader (withdrawn)", version.Text)
                CType(f, dlgViewVersions).OK_Button.PerformClick()
                Return True
            End Function)
        Assert.Single(shown)

        Dim doorReader As New CPeldenixVersionCollection
        doorReader.LoadFromFile(Path.Combine(root, "DoorReader", CPeldenixVersionCollection.DefaultFileName))
        ' Only the 1.9 entry takes the text after " - " as its description; 1.10 keeps "Door
        ' reader".
        Assert.Equal({"Door reader", "Door reader (withdrawn)"}, doorReader.PeldenixVersions.Select(Function(v) v.ProductDescription))
        Dim package As New CEncFile
        Assert.True(package.Load(Path.Combine(root, "DoorReader", "DR-1.9.enc.gz")))
        ' The edit is also written into the gzipped package itself.
        Assert.Equal("Door reader (withdrawn)", package.Description)
        Assert.Equal(controllerWritten, File.GetLastWriteTimeUtc(controller))
    End Sub
End Class

Public Class DownloadDialogTests
    Public Sub New()
        TestEnvironment.Prepare()
    End Sub

    ''' <summary>Waits until both trees of the dialog have been filled.</summary>
    Private Shared Sub WaitForTrees(ByVal dialog As dlgDownloadVersions)
        ' The dialog's cursor returns to Default once both trees are filled; 20 seconds allow for
        ' the download from the server.
        Assert.True(TestEnvironment.WaitFor(Function() dialog.Cursor Is Cursors.Default, 20000))
    End Sub

    <Fact>
    Public Sub ChosenVersionsAreDownloadedFromTheWebAndTheChosenLocalFileReturned()
        Dim local As String = TestEnvironment.NewFolder("local")
        ' The local folder holds only DR 1.9, described as "Door reader (kept)", as a plain .enc
        ' file after its .gz is deleted.
        IO.File.Delete(Packages.Make(Path.Combine(local, "DoorReader"), "DR", "Door reader (kept)", "1.9") & ".gz")
        ' Its published summary becomes the local summary that the dialog reads.
        Settings.LocalVersionsSummaryLocation = Packages.Publish(local)
        ' The server serves the folder of a published Packages.Folder, so the web tree shows CT
        ' 2.0 and DR 1.9 and 1.10.
        Using server As New FolderServer(Path.GetDirectoryName(Packages.Publish(Packages.Folder())))
            ' The dialog reads the remote summary from this URL.
            Settings.RemoteVersionFileLocation = server.Url
            Dim chosen As String = Nothing
            Dim shown = Packages.HandleDialogs(
                Sub()
                    Using dialog As New dlgDownloadVersions
                        Assert.Equal(DialogResult.OK, dialog.ShowDialog())
                        ' GetSelectedFile is read before the Using disposes the dialog.
                        chosen = dialog.GetSelectedFile
                    End Using
                End Sub,
                Function(f)
                    If TypeOf f Is dlgDownloadVersions Then
                        Dim dialog = CType(f, dlgDownloadVersions)
                        WaitForTrees(dialog)
                        Assert.Equal({"Controller (CT)", "Door reader (DR)"}, dialog.tvwVersionsWeb.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        Assert.Equal({"1.9 - Door reader (kept)"}, dialog.tvwVersionsLocal.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        ' Ticking a product ticks its versions.
                        dialog.tvwVersionsWeb.Nodes(0).Checked = True
                        dialog.tvwVersionsWeb.Nodes(1).Checked = True
                        ' Five nodes are ticked: two products and their three versions.
                        Assert.Equal(5, dialog.tvwVersionsWeb.GetCheckedNodes.Count)
                        dialog.tbbTransferFiles.PerformClick()
                        ' DR 1.9 was here already and is left out; the others are downloaded, into a new
                        ' folder for the controller, and the local tree is read again.
                        Assert.Empty(dialog.tvwVersionsWeb.GetCheckedNodes)
                        Assert.True(TestEnvironment.WaitFor(Function() dialog.tvwVersionsLocal.Nodes.Count = 2))
                        Assert.Equal({"2.0 - Controller"}, dialog.tvwVersionsLocal.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        ' The door reader's first local node, which the next line shows is 1.10.
                        Dim downloaded As TreeNode = dialog.tvwVersionsLocal.Nodes(1).Nodes(0)
                        Assert.Equal({"1.10 - Door reader", "1.9 - Door reader (kept)"}, dialog.tvwVersionsLocal.Nodes(1).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                        dialog.tvwVersionsLocal.SelectedNode = downloaded
                        dialog.OK_Button.PerformClick()
                    ElseIf TypeOf f Is dlgValidateDownloadSelection Then
                        Dim duplicates As ListView = CType(f, dlgValidateDownloadSelection).lvwDuplicatedDownloads
                        ' DR 1.9 is listed once as a duplicate, showing its description, version,
                        ' code and file name.
                        Assert.Equal({"Door reader (kept)", "1.9", "DR", "DR-1.9.enc"}, duplicates.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
                        Assert.Equal(1, duplicates.Items.Count)
                        CType(f, dlgValidateDownloadSelection).OK_Button.PerformClick()
                    ElseIf f.Text = "Browse For Folder" Then
                        ' The folder offered is the local summary's.
                        TestEnvironment.FindControl(Of Button)(f, "OK").PerformClick()
                    Else
                        ' The downloader closes itself; message boxes are answered with OK.
                        Return TypeOf f Is dlgFileDownloader
                    End If
                    ' Each form handled in the branches above was closed by its branch, so True
                    ' keeps it from being closed again with OK.
                    Return True
                End Function)
            Assert.Contains(shown, Function(s) s.Contains("File Download Successful!"))
            ' The chosen file is the plain .enc of the downloaded 1.10.
            Assert.Equal(Path.Combine(local, "DoorReader", "DR-1.10.enc"), chosen)
        End Using
        Dim package As New CEncFile
        Assert.True(package.Load(Path.Combine(local, "DoorReader", "DR-1.10.enc")))
        Assert.Equal({"DR", "1.10"}, {package.ProductCode, package.FirmwareVersion})
        ' The download is unpacked to .enc and its .gz removed, while the local 1.9 keeps its own
        ' description.
        Assert.False(File.Exists(Path.Combine(local, "DoorReader", "DR-1.10.enc.gz")))
        Assert.True(package.Load(Path.Combine(local, "DoorReader", "DR-1.9.enc")))
        Assert.Equal("Door reader (kept)", package.Description)
        ' The local summary location stays the summary in the local root.
        Assert.Equal(Path.Combine(local, CVersionSummaryCollection.DefaultFileName), Settings.LocalVersionsSummaryLocation)
    End Sub

    <Fact>
    Public Sub TheDownloadSettingsAreEditedInAdminModeAndKept()
        Using server As New FolderServer(Path.GetDirectoryName(Packages.Publish(Packages.Folder())))
            Settings.RemoteVersionFileLocation = server.Url
            Dim shown = Packages.HandleDialogs(
                Sub()
                    ' Built with True, the dialog shows its menu bar with Settings, which the
                    ' handler checks.
                    Using dialog As New dlgDownloadVersions(True)
                        dialog.ShowDialog()
                    End Using
                End Sub,
                Function(f)
                    If TypeOf f Is dlgDownloadVersions Then
                        Dim dialog = CType(f, dlgDownloadVersions)
                        WaitForTrees(dialog)
                        ' As a user reaches it: Settings on the menu bar, then Edit Settings.
                        Assert.True(dialog.MenuStrip1.Visible)
                        ' A ToolStrip item only reports Visible while its drop-down is shown, so
                        ' the menu is opened first.
                        dialog.SettingsToolStripMenuItem.ShowDropDown()
                        Assert.True(dialog.tsmiEditSettings.Visible)
                        ' Edit Settings shows the settings dialog modally, and the timer hands it
                        ' to this handler's Else branch. Once it closes, Cancel closes the
                        ' download dialog.
                        dialog.tsmiEditSettings.PerformClick()
                        dialog.Cancel_Button.PerformClick()
                    Else
                        Dim settingsDialog = CType(f, dlgDownloadVersionsSettings)
                        ' The settings dialog shows the remote location set above.
                        Assert.Equal(server.Url, settingsDialog.txtRemoteFileLocation.Text)
                        settingsDialog.txtRemoteFileLocation.Text = "http://127.0.0.1:1/updates/"
                        settingsDialog.OK_Button.PerformClick()
                    End If
                    Return True
                End Function)
            ' Two forms are handled: the download dialog and its settings dialog.
            Assert.Equal(2, shown.Count)
        End Using
        ' Reload drops the in-memory values and rereads what was saved, so the check proves that
        ' the new location was stored.
        Settings.Reload()
        Assert.Equal("http://127.0.0.1:1/updates/", Settings.RemoteVersionFileLocation)
    End Sub
End Class
