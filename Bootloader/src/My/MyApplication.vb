' Handles two application events: at startup it compares the running runtime version with a fixed
' minimum and cancels the launch if the runtime is older. When an exception goes unhandled, it
' lets the user choose whether to keep running.
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Version comparison goes component by component, so a lower major, minor, build or
            ' revision number makes the runtime count as older.
            If Environment.Version < New Version(2, 0, 50727, 3053) Then
                MessageBox.Show("This application requires .NET Framework 2.0 SP2 which can be downloaded from the Microsoft website. A browser to the download page will launch once this dialog has closed.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Process.Start("http://www.microsoft.com/downloads/en/details.aspx?familyid=5b2c0358-915b-4eb5-9b1d-10e506da9d0f&displaylang=en")
                ' Setting Cancel stops the application before its main form is shown.
                e.Cancel = True
            End If
        End Sub

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            If MessageBox.Show("An unhandled exception has occurred in this application. Would you like to continue?", "Unhandled exception", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) = DialogResult.No Then
                e.ExitApplication = True
            Else
                e.ExitApplication = False
            End If
        End Sub

    End Class

End Namespace
