Public Class frmUpdateControllerSettings

    ' Private New constructor with no arguments.
    Private Sub New()
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Apply is disabled only after the property is set, because loading the controls raises the
    ''' change handlers, which enable Apply again.
    ''' </summary>
    Public Sub New(ByVal UpdateController As PersistedUpdater.CPersistedUpdateController)

        ' Call the default constructor.
        Me.New()

        ' Set this update controller to the supplied controller.
        Me.UpdateController = UpdateController

        ' Disable the Apply button.
        btnApply.Enabled = False

    End Sub


#Region " Properties "

    ' The reference to the updater.
    Private _UpdateController As Kjs.AppLife.Update.Controller.UpdateController


    Public Property UpdateController() As PersistedUpdater.CPersistedUpdateController
        Get
            Return _UpdateController
        End Get
        Protected Set(ByVal value As PersistedUpdater.CPersistedUpdateController)
            _UpdateController = value

            ' Set the text box to the update location.
            txtUpdateLocation.Text = UpdateController.UpdateLocation

            ' Set the explicit proxy settings.
            chkAutoDetectProxy.Checked = UpdateController.AutoDetectProxy
            chkProxyUsesDefaultCredentials.Checked = UpdateController.ProxyUseDefaultCredentials
            chkBypassProxyServerForLocalAddresses.Checked = UpdateController.BypassProxyOnLocal

            ' With no proxy address, the address and port boxes are left as they were.
            If (UpdateController.ProxyAddress IsNot Nothing) Then
                txtAddress.Text = UpdateController.ProxyAddress.Host
                txtPort.Text = CStr(UpdateController.ProxyAddress.Port)
            End If

            txtDomain.Text = UpdateController.ProxyDomain
            txtPassword.Text = UpdateController.ProxyPassword
            txtUsername.Text = UpdateController.ProxyUserName

            ' The interval is stored as fractional days and split here; 1.51 days is 1 day 12
            ' hours 14.4 minutes and shows as 1 and 12, so minutes are dropped. Days above the
            ' control's default Maximum of 100 make setting Value throw.
            nudUpdateIntervalDays.Value = TimeSpan.FromDays(UpdateController.UpdateIntervalInDays).Days
            nudUpdateIntervalHours.Value = TimeSpan.FromDays(UpdateController.UpdateIntervalInDays).Hours

        End Set
    End Property

#End Region

#Region " Event Methods "

#Region " Window Buttons Events "

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Apply the settings; a proxy address that can't be used keeps the form open.
        If ApplySettings() Then

            ' Set the dialog result.
            Me.DialogResult = Windows.Forms.DialogResult.OK

            ' Close the form.
            Me.Close()

        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        ' Set the dialog result.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        ' Close the window.
        Me.Close()

    End Sub

#End Region

    ''' <summary>
    ''' Also runs when the property loads a value, so the group's enabled state follows the stored
    ''' setting.
    ''' </summary>
    Private Sub chkAutoDetectProxy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoDetectProxy.CheckedChanged

        ' Enable / disable the group box accordingly.
        grpProxySettings.Enabled = Not chkAutoDetectProxy.Checked

    End Sub

    Private Sub chkProxyUsesDefaultCredentials_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkProxyUsesDefaultCredentials.CheckedChanged

        ' Enable / disable the logon details panel accordingly.
        grpLogonDetails.Enabled = Not chkProxyUsesDefaultCredentials.Checked

    End Sub

    Private Sub EnableApplyButton()

        btnApply.Enabled = True

    End Sub

    ''' <summary>
    ''' Shared by the text boxes and checkboxes; it also runs while the property loads values, not
    ''' only on user edits.
    ''' </summary>
    Private Sub TextBoxes_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUpdateLocation.TextChanged, txtDomain.TextChanged, txtPassword.TextChanged, txtPort.TextChanged, txtUsername.TextChanged, txtAddress.TextChanged, chkBypassProxyServerForLocalAddresses.CheckedChanged, chkProxyUsesDefaultCredentials.CheckedChanged, chkAutoDetectProxy.CheckedChanged

        EnableApplyButton()

    End Sub

    Private Function ApplySettings() As Boolean

        ApplySettings = True

        UpdateController.UpdateLocation = txtUpdateLocation.Text

        UpdateController.AutoDetectProxy = chkAutoDetectProxy.Checked

        UpdateController.ProxyUseDefaultCredentials = chkProxyUsesDefaultCredentials.Checked
        UpdateController.BypassProxyOnLocal = chkBypassProxyServerForLocalAddresses.Checked

        ' Set the proxy address.
        Dim uriAddress As New UriBuilder()

        ' Set the host.
        uriAddress.Host = txtAddress.Text

        ' Set the port; an empty or unparsable one leaves the scheme's default port.
        Dim port As Integer
        If Integer.TryParse(txtPort.Text, port) Then uriAddress.Port = port

        ' Set the proxy address.
        Try
            ' If building the address or assigning it throws, the controller keeps its previous
            ' proxy address.
            If (txtAddress.Text.Trim().Length = 0) Then
                UpdateController.ProxyAddress = Nothing
            Else
                UpdateController.ProxyAddress = uriAddress.Uri
            End If
        Catch ex As Exception
            ApplySettings = False
            MessageBox.Show(ex.Message, "Invalid proxy address", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Release the reference.
        uriAddress = Nothing


        UpdateController.ProxyDomain = txtDomain.Text
        UpdateController.ProxyPassword = txtPassword.Text
        UpdateController.ProxyUserName = txtUsername.Text

        ' Recombines the two boxes, so 1 day 12 hours gives 1.5 days.
        UpdateController.UpdateIntervalInDays = New TimeSpan(CInt(nudUpdateIntervalDays.Value), CInt(nudUpdateIntervalHours.Value), 0, 0).TotalDays

        ' Keep the settings.
        UpdateController.Save()

    End Function

    ''' <summary>
    ''' Apply stays disabled until the next edit.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click

        ' Apply the settings.
        ApplySettings()

        ' Disable the apply button.
        btnApply.Enabled = False

    End Sub

    ''' <summary>
    ''' Reassigning the property reloads every control from the reset controller, and those changes
    ''' re-enable Apply.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click

        ' Ask the user whether they really want to reset and lose their current settings.
        Dim result As DialogResult = MessageBox.Show("The current settings will be lost when the settings are set to their defaults. Would you like to continue?", "Current settings will be lost", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' If the user wants to reset to default, do so.
        If (result = Windows.Forms.DialogResult.Yes) Then

            ' Cause the update controller to reset.
            UpdateController.Reset()

            ' Pass the controller to the property again.
            UpdateController = UpdateController

        End If

    End Sub

    Private Sub NumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudUpdateIntervalDays.ValueChanged, nudUpdateIntervalHours.ValueChanged

        EnableApplyButton()

    End Sub

    ''' <summary>
    ''' A cancelled folder dialog leaves the location text unchanged.
    ''' </summary>
    Private Sub btnUpdateLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateLocation.Click

        If (fbdBrowseForUpdate.ShowDialog() = Windows.Forms.DialogResult.OK) Then

            txtUpdateLocation.Text = fbdBrowseForUpdate.SelectedPath

        End If

    End Sub

#End Region

End Class
