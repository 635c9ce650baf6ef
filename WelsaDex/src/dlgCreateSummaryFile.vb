''' <summary>
''' Builds a summary of every Versions.xml file under a chosen folder tree and writes it as
''' VersionsSummary.xml in that folder. Each file found is loaded as a CPeldenixVersionCollection,
''' and its product code, description and root-relative location become one CVersionFileInfo entry.
''' The folder comes from settings when the dialog loads and can be changed by browsing. It is
''' written back to settings only when the scan raises no error. CreateSummaryFile is Shared, so it
''' can run without the dialog.
''' </summary>
Public Class dlgCreateSummaryFile

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim Summary As CVersionSummaryCollection

        Try
            Summary = CreateSummaryFile(txtSelectedFolder.Text)
        Catch ex As Exception
            ' A folder that can't be read is reported, and the dialog stays open.
            MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' An empty folder box makes CreateSummaryFile return Nothing, so no file is written, yet
        ' the empty path is still saved and the dialog closes with OK.
        If Not Summary Is Nothing Then
            'save it
            Summary.SaveToFile(IO.Path.Combine(txtSelectedFolder.Text, "VersionsSummary.xml"))
        End If
        My.Settings.SummaryFilePath = txtSelectedFolder.Text
        My.Settings.Save()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Public Shared Function CreateSummaryFile(ByVal PathName As String, Optional ByVal IncludeLocalPath As Boolean = False) As CVersionSummaryCollection
        Dim sFiles() As String
        Dim sFile As String
        Dim iCol As CPeldenixVersionCollection
        Dim Summary As New CVersionSummaryCollection
        Dim FileInfo As CVersionFileInfo

        If Not String.IsNullOrEmpty(PathName) Then
            'Get the files
            sFiles = IO.Directory.GetFiles(PathName, "Versions.xml", IO.SearchOption.AllDirectories)

            For Each sFile In sFiles
                iCol = New CPeldenixVersionCollection
                iCol.LoadFromFile(sFile)
                FileInfo = New CVersionFileInfo
                ' Removing the root and the separator after it leaves a path relative to it, e.g.
                ' root "C:\Rel" and file "C:\Rel\A\Versions.xml" give "A\Versions.xml".
                FileInfo.WebLocation = sFile.Replace(PathName, "").TrimStart("\"c, "/"c)
                FileInfo.ProductCode = iCol.ProductCode
                FileInfo.ProductDescription = iCol.ProductDescription
                ' The dialog never passes True, so summaries it saves hold only relative
                ' locations.
                If IncludeLocalPath Then
                    FileInfo.FileLocation = sFile
                End If
                Summary.Add(FileInfo)
            Next
            Return Summary
        Else
            Return Nothing
        End If
    End Function

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub dlgSelectDirectory_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtSelectedFolder.Text = My.Settings.SummaryFilePath
    End Sub

    Private Sub btnBrowseForDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseForDirectory.Click
        If Not String.IsNullOrEmpty(txtSelectedFolder.Text) Then
            ' Seeding SelectedPath opens the browser at the current folder; choosing Cancel there
            ' leaves the text unchanged.
            FolderBrowserDialog1.SelectedPath = txtSelectedFolder.Text
        End If
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSelectedFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
End Class
