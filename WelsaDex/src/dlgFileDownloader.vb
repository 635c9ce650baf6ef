Imports System.IO
Imports Objects

''' <summary>
''' Downloads every entry of Files on a BackgroundWorker into a folder the user picks when the
''' dialog loads. It reports progress for each file, marks each success on its entry, then shows a
''' summary and closes.
''' </summary>
Public Class dlgFileDownloader

    Public Property Files As List(Of CFileDownload)

    Public Sub Start()
        bgwEncryptFileDownloader.RunWorkerAsync()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        bgwEncryptFileDownloader.CancelAsync()
    End Sub

    Private Sub bgwEncryptFileDownloader_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwEncryptFileDownloader.DoWork
        Dim CurrentFile As Integer
        ' Each file has its own Try, so one failed download does not stop the files after it.
        For Each File As CFileDownload In Files
            Try
                If Not bgwEncryptFileDownloader.CancellationPending Then
                    CurrentFile += 1
                    ' Integer percentage, reported before the download starts. For example, with 3
                    ' files the second reports 100*2\3 = 66, so 100 appears while the last file is
                    ' still downloading.
                    bgwEncryptFileDownloader.ReportProgress((100 * CurrentFile) \ Files.Count, Path.GetFileName(File.RemoteLocation))

                    'strip out the parent directories so that we always download updates to the user specified directory
                    File.SavedLocation = Path.Combine(fbdFileSaveLocation.SelectedPath, File.SavedLocation.TrimStart("/\")) 'change directories
                    ' Rejects a saved path, such as one containing "..", that resolves outside the
                    ' chosen folder. The exception goes to the Catch, so that file stays
                    ' unsuccessful.
                    If Not IsInsideFolder(fbdFileSaveLocation.SelectedPath, File.SavedLocation) Then
                        Throw New IOException("The file location is outside the selected folder: " & File.SavedLocation)
                    End If

                    ' Creates any subfolders in the saved path before writing to it.
                    Directory.CreateDirectory(Path.GetDirectoryName(File.SavedLocation))
                    ' Empty user name and password, no progress UI, a 100000 ms timeout, and
                    ' overwrite of an existing file.
                    My.Computer.Network.DownloadFile(File.RemoteLocation, File.SavedLocation, "", "", False, 100000, True)

                    ' For example, "data.bin.gz" is unpacked to "data.bin" in the same folder. The
                    ' .gz is then deleted, and SavedLocation now names the unpacked file.
                    If Path.GetExtension(File.SavedLocation).Equals(".gz", StringComparison.OrdinalIgnoreCase) Then
                        Dim UnCompressedName As String = Path.Combine(Path.GetDirectoryName(File.SavedLocation), Path.GetFileNameWithoutExtension(File.SavedLocation))
                        CGZip.UncompressFile(File.SavedLocation, UnCompressedName)
                        IO.File.Delete(File.SavedLocation)
                        File.SavedLocation = UnCompressedName
                    End If

                    ' This is reached only after the download and any unpacking both succeed.
                    File.Successful = True
                Else
                    ' Cancellation is checked only between files, so a download already in
                    ' progress runs to completion.
                    e.Cancel = True
                    Exit For
                End If
            Catch ex As Exception
                ' e.Result is set only here, so RunWorkerCompleted reads a True value as "at least
                ' one file failed".
                e.Result = True
                MessageBox.Show(ex.Message, "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Both paths are made absolute. A separator is added to the root so that "C:\data" does not
    ''' match "C:\data2\x". An empty base falls back to the current directory, and the comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then root &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(candidate).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub bgwEncryptFileDownloader_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwEncryptFileDownloader.ProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
        ' UserState carries the file name from ReportProgress; "%20" is shown as a space.
        lblFileName.Text = CStr(e.UserState).Replace("%20", " ")
    End Sub

    Private Sub bgwEncryptFileDownloader_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwEncryptFileDownloader.RunWorkerCompleted
        If Not e.Cancelled Then
            If e.Result = True Then
                Dim FailedFiles As String = String.Empty
                For Each File As CFileDownload In Files
                    If Not File.Successful Then
                        ' Failed entries are separated by line breaks, and each one ends in ", ".
                        If FailedFiles.Length > 0 Then FailedFiles += vbCrLf
                        FailedFiles += File.RemoteLocation & ", "
                    End If
                Next

                MessageBox.Show("The following files did not download: " & vbCrLf & FailedFiles.TrimEnd(", ") & vbCrLf & "Please try to download them again.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("File Download Successful!", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Else : Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            MessageBox.Show("Download Cancelled")
        End If

        Me.Close()
    End Sub

    Private Sub dlgFileDownloader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Files must be set before the dialog is shown, because the worker starts here. If the
        ' folder choice is cancelled, the dialog closes without downloading.
        If fbdFileSaveLocation.ShowDialog = Windows.Forms.DialogResult.OK Then
            Start()
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub
End Class

Public Class CFileDownload
    Public RemoteLocation As String
    Public SavedLocation As String
    Public Successful As Boolean
    Public PeldenixVersion As CPeldenixVersion
    Public ToRemove As Boolean

    ''' <summary>
    ''' Matches on both product code and firmware version string; when either differs, the function
    ''' returns its default value, False.
    ''' </summary>
    Public Function Equals(ByVal ProdCode As String, ByVal VersionString As String) As Boolean
        If PeldenixVersion.ProductCode = ProdCode AndAlso PeldenixVersion.FirmwareVersionString = VersionString Then Return True
    End Function
End Class
