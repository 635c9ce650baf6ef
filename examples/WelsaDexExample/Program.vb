''' <summary>
''' Example for 007 WelsaDex.
''' Usage:
'''   WelsaDexExample folder [OK]     writes a versions file (Versions.xml) into each folder of packages
'''                                   (*.enc) below the folder and the summary (VersionsSummary.xml) into it,
'''                                   prints them and opens the view dialog on them.
'''   WelsaDexExample url [folder]    opens the download dialog on the versions summary at the URL, in admin
'''                                   mode (with its Settings menu), and prints the local file chosen in it.
'''   WelsaDexExample upgrade-file    prints what CParseTextFile reads from an upgrade file.
''' With OK, or a folder after the URL, the example works the dialog itself: the view dialog is closed
''' with OK; in the download dialog the newest version of each product is chosen and downloaded into
''' the folder, and the first version on this computer is chosen. Boxes are printed and answered with OK.
''' The dialogs wait a few seconds before they are closed, time for a screenshot.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: WelsaDexExample folder [OK] | url [folder] | upgrade-file")
            Return 1
        End If
        If args(0).Contains("://") Then Return Download(args(0), If(args.Length > 1, args(1), Nothing))
        If Directory.Exists(args(0)) Then Return CreateAndView(Path.GetFullPath(args(0)), args.Length > 1)
        Return Parse(args(0))
    End Function

    ''' <summary>The library's own settings (My.Settings, kept in user.config).</summary>
    Private Function Settings() As Configuration.ApplicationSettingsBase
        Return CType(GetType(dlgDownloadVersions).Assembly.GetType("WelsaDex.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
    End Function

    Private Function CreateAndView(ByVal folder As String, ByVal unattended As Boolean) As Integer
        If Not dlgCreateVersionsFile.CreateVersionsFiles(folder, True) Then
            Console.WriteLine("No versions files written in " & folder)
            Return 1
        End If
        Dim summaryFile As String = Path.Combine(folder, CVersionSummaryCollection.DefaultFileName)
        dlgCreateSummaryFile.CreateSummaryFile(folder).SaveToFile(summaryFile)
        Dim summary As New CVersionSummaryCollection
        summary.LoadFromFile(summaryFile)
        summary.Sort()
        Console.WriteLine("Summary: " & summaryFile)
        For Each info As CVersionFileInfo In summary.VersionFiles
            Console.WriteLine("  " & info.WebLocation)
        Next
        For Each product As CPeldenixVersionCollection In summary.PeldenixVersions
            Console.WriteLine("{0} ({1}): {2}", product.ProductDescription, product.ProductCode,
                              String.Join(", ", product.PeldenixVersions.Select(Function(v) v.FirmwareVersionString & " " & v.FileName)))
        Next
        Using dialog As New dlgViewVersions
            dialog.SetVersionsFile(summary)
            If unattended Then Drive(Function(f) AddressOf OKButton(f).PerformClick)
            Console.WriteLine("View dialog: " & dialog.ShowDialog().ToString)
        End Using
        Return 0
    End Function

    Private Function Download(ByVal url As String, ByVal folder As String) As Integer
        Settings()("RemoteVersionFileLocation") = url
        If folder IsNot Nothing Then
            ' The downloader offers the folder of the local summary.
            Directory.CreateDirectory(folder)
            Settings()("LocalVersionsSummaryLocation") = Path.Combine(Path.GetFullPath(folder), CVersionSummaryCollection.DefaultFileName)
        End If
        Settings.Save()
        Using dialog As New dlgDownloadVersions(True)
            If folder IsNot Nothing Then Drive(AddressOf NextDownloadStep)
            Dim result As DialogResult = dialog.ShowDialog()
            Console.WriteLine("Download dialog: " & result.ToString)
            If result = DialogResult.OK Then Console.WriteLine("Chosen: " & dialog.GetSelectedFile)
        End Using
        Return 0
    End Function

    Private Function Parse(ByVal file As String) As Integer
        Dim parser As New CParseTextFile(file)
        Dim done As Boolean
        AddHandler parser.SetFileLength, Sub(lines) Console.WriteLine("Data lines: " & lines)
        AddHandler parser.ParsingComplete, Sub(sender, e) done = True
        parser.Start()
        While Not done
            Threading.Thread.Sleep(20)
        End While
        Console.WriteLine("Upgrade information: " & parser.GetUpgradeInfo)
        Console.WriteLine("Product code: " & parser.ProductCode)
        Console.WriteLine("Description: " & parser.Description)
        Console.WriteLine("Firmware: {0}, hardware: {1}", parser.FirmwareVersion, parser.HardwareVersion)
        Console.WriteLine("Processor: {0}, EEPROM: {1}", parser.Processor, parser.EEPROM)
        Console.WriteLine("Addresses: {0} to {1}, erase: {2}, voltage: {3}", parser.MinimumAddress, parser.MaximumAddress, parser.PerformErase, parser.Voltage)
        For Each frame As Objects.CFrame In parser.GetArrayList
            Console.WriteLine("Frame: " & frame.PrintHexBytes(" "))
        Next
        Return 0
    End Function

    Private _Step As Integer
    Private _Waited As Integer
    Private _Transferred As Boolean

    ''' <summary>
    ''' Works the dialogs unattended: every second, the main dialog is asked for its next step (Nothing
    ''' for none yet); the folder browser and the boxes are answered with OK. Steps run after the
    ''' timer's tick, as they may open dialogs.
    ''' </summary>
    Private Sub Drive(ByVal nextStep As Func(Of Form, Action))
        Dim timer As New Timer With {.Interval = 1000}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In New ArrayList(Application.OpenForms)
                    If Not (f.Modal AndAlso f.Visible) OrElse TypeOf f Is dlgFileDownloader Then Continue For
                    Dim [step] As Action
                    If TypeOf f Is dlgDownloadVersions OrElse TypeOf f Is dlgViewVersions Then
                        _Waited += 1
                        If _Waited < 3 Then Continue For
                        [step] = nextStep(f)
                        If [step] Is Nothing Then Continue For
                        _Waited = 0
                    Else
                        ' Mono's message box keeps its text in a private field.
                        Dim text = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Console.WriteLine("{0}: {1} -> OK", f.Text, If(text Is Nothing, "", text.GetValue(f)))
                        [step] = AddressOf OKButton(f).PerformClick
                    End If
                    f.BeginInvoke([step])
                Next
            End Sub
        timer.Start()
    End Sub

    Private Function OKButton(ByVal f As Form) As Button
        Return f.Controls.Find("OK_Button", True).Concat(f.Controls.OfType(Of Button).Where(Function(b) b.Text = "OK")).Cast(Of Button).First
    End Function

    ''' <summary>Select All (the newest version of each product), Transfer, then the first version on this computer and OK.</summary>
    Private Function NextDownloadStep(ByVal f As Form) As Action
        Dim web = CType(f.Controls.Find("tvwVersionsWeb", True).Single, VersionsTreeView)
        Dim local = CType(f.Controls.Find("tvwVersionsLocal", True).Single, VersionsTreeView)
        Dim webTools = CType(f.Controls.Find("tsWeb", True).Single, ToolStrip)
        _Step += 1
        Select Case _Step
            Case 1
                If f.Cursor IsNot Cursors.Default OrElse Not web.Nodes.OfType(Of VersionCollectionTreeNode).Any Then _Step = 0
                Return Nothing
            Case 2
                Return Sub()
                           webTools.Items("tbbSelectAllWeb").PerformClick()
                           web.ExpandAll()
                           Console.WriteLine("Chosen for download: " & String.Join(", ", web.GetCheckedNodes.Select(Function(n) n.Text)))
                       End Sub
            Case 3
                Return Sub()
                           webTools.Items("tbbTransferFiles").PerformClick()
                           _Transferred = True
                       End Sub
            Case 4
                Dim versions = local.Nodes.OfType(Of VersionCollectionTreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode))
                If Not _Transferred OrElse Not versions.Any Then
                    _Step = 3
                    Return Nothing
                End If
                Return Sub()
                           local.ExpandAll()
                           local.SelectedNode = versions.First
                       End Sub
            Case Else
                Return AddressOf OKButton(f).PerformClick
        End Select
    End Function
End Module
