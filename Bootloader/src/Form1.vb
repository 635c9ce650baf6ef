''' <summary>
''' Each Button1 click advances the progress bar of CProgressStatus1 by its step, and a click once
''' it is at its maximum resets it to its minimum.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Update the CProgressStatus1

        If CProgressStatus1.ProgressBar.Value < CProgressStatus1.ProgressBar.Maximum Then
            CProgressStatus1.ProgressBar.PerformStep()
        Else
            CProgressStatus1.ProgressBar.Value = CProgressStatus1.ProgressBar.Minimum
        End If

    End Sub

End Class
