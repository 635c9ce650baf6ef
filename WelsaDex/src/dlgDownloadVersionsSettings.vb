''' <summary>
''' Lets the user view, edit and store the location that other code reads as
''' My.Settings.RemoteVersionFileLocation. Load copies the stored value into the text box. The user
''' can then type over it, reset it to the built-in default, or fill it from a folder browser. Only
''' OK writes the text back and saves it, so Cancel leaves the stored setting unchanged.
''' </summary>
Public Class dlgDownloadVersionsSettings
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        My.Settings.RemoteVersionFileLocation = txtRemoteFileLocation.Text
        ' Save keeps the new value for later runs; without it the change would only last for the
        ' current session.
        My.Settings.Save()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        txtRemoteFileLocation.Text = "http://www.updates.example/updates/"
    End Sub

    Private Sub dlgDownloadVersionsSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtRemoteFileLocation.Text = My.Settings.RemoteVersionFileLocation
    End Sub

    Private Sub btnChangeDownloadLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeDownloadLocation.Click
        ' The text box changes only when the browser returns OK.
        Select Case fbdDownloadLocation.ShowDialog
            Case Windows.Forms.DialogResult.OK
                txtRemoteFileLocation.Text = fbdDownloadLocation.SelectedPath
        End Select
    End Sub
End Class
