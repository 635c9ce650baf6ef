''' <summary>
''' A dialog that writes a versions file into each folder holding *.enc files under a chosen path,
''' searching subfolders if asked. On load the folder box is filled from the saved setting, and
''' Browse opens the folder picker at that path. OK calls CreateVersionsFiles. If that succeeds and
''' the summary box is both enabled and checked, OK also saves VersionsSummary.xml in the top
''' folder. It then stores the path back to settings and closes with OK whether or not creation
''' succeeded. The summary box's enabled state follows the subdirectories box whenever that box
''' changes.
''' </summary>
Public Class dlgCreateVersionsFile

    ''' <summary>
    ''' Creates Peldenix.NET Versions.XML files for any directories
    ''' within the specified Path for the all files (*.enc) in the directory
    ''' </summary>
    ''' <param name="PathName">Directory Path to search for encrypted files</param>
    ''' <param name="IncludeSubDirectories">True if this should recurse through subdirectories</param>
    ''' <returns>True on Complete, False on Error</returns>
    Public Shared Function CreateVersionsFiles(ByVal PathName As String, ByVal IncludeSubDirectories As Boolean) As Boolean
        ' Holds the folders already handled, so that a folder with several .enc files gets one
        ' collection saved, not one per file.
        Dim lstProcessed As New List(Of String)
        Dim RetStatus As Boolean = False

        Dim lstfiles As String()
        Dim SearchOptionsEnum As System.IO.SearchOption = System.IO.SearchOption.TopDirectoryOnly
        If IncludeSubDirectories = True Then
            SearchOptionsEnum = System.IO.SearchOption.AllDirectories
        End If

        ' A null or empty path skips the search, so the result stays False.
        If String.IsNullOrEmpty(PathName) = False Then
            Try
                ' A missing or invalid path throws here, and the catch turns that into False.
                lstfiles = System.IO.Directory.GetFiles(PathName, "*.enc", SearchOptionsEnum)

                For Each filename As String In lstfiles
                    ' For example, dir\a.enc and dir\b.enc both give "dir", so the second file is
                    ' skipped.
                    If lstProcessed.Contains(System.IO.Path.GetDirectoryName(filename)) = False Then
                        Dim versColl As CPeldenixVersionCollection = New CPeldenixVersionCollection(System.IO.Path.GetDirectoryName(filename))
                        ' Finds the folder's existing version files before SaveToFile writes them
                        ' out.
                        versColl.SearchForExistingVersionFiles()
                        versColl.SaveToFile()
                        lstProcessed.Add(System.IO.Path.GetDirectoryName(filename))
                    End If
                Next

                ' Also reached when no .enc files exist, so an empty result still counts as
                ' success.
                RetStatus = True

            Catch ex As Exception
                ' If a later folder fails, folders already saved keep their files even though
                ' False is returned.
                RetStatus = False
            End Try
        End If

        Return RetStatus

    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If CreateVersionsFiles(txtSelectedFolder.Text, chkIncludeSubDirectories.Checked) = True Then
            If chkCreateSummaryFile.Enabled = True AndAlso chkCreateSummaryFile.Checked = True Then
                Dim summaryCollection As CVersionSummaryCollection = dlgCreateSummaryFile.CreateSummaryFile(txtSelectedFolder.Text, False)
                ' If no collection comes back, no summary file is written and no message is shown.
                If summaryCollection IsNot Nothing Then
                    'create the summary file in the TOP level folder
                    Dim fullPathOfSummaryFile As String = System.IO.Path.Combine(txtSelectedFolder.Text, "VersionsSummary.xml")
                    summaryCollection.SaveToFile(fullPathOfSummaryFile)
                End If
            End If
        Else
            Windows.Forms.MessageBox.Show("The version files could not be created in the selected folder.", Me.Text, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        End If

        ' Runs whether or not creation succeeded, so a failed path is still saved for next time.
        My.Settings.VersionFilePath = txtSelectedFolder.Text
        My.Settings.Save()
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub dlgSelectDirectory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtSelectedFolder.Text = My.Settings.VersionFilePath
    End Sub

    Private Sub btnBrowseForDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseForDirectory.Click
        If String.IsNullOrEmpty(txtSelectedFolder.Text) = False Then
            ' The text box seeds the picker only when it holds a path.
            FolderBrowserDialog1.SelectedPath = txtSelectedFolder.Text
        End If
        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSelectedFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub chkIncludeSubDirectories_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIncludeSubDirectories.CheckedChanged
        chkCreateSummaryFile.Enabled = chkIncludeSubDirectories.Checked
    End Sub
End Class
