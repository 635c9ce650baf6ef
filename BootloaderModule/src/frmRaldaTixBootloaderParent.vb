' Specialises the parent bootloader form for a device chosen by type, and adds a batch mode that
' sends one loaded data file to several addresses in turn. The device-type combo and the target
' address follow each other: index 0 gives address 0, index 1 gives 1–31, index 2 gives 254. Only
' the slave-head choice shows the dip-switch pictures, the address box and the batch controls.
' After a file is parsed, the batch button opens a dialog that fills _MultipleDevices. A toolbar
' button then starts a worker thread that, for each address, turns the bootloader on, sends the
' data and blocks on _MultipleDevicesMutex until BootloadingComplete sets it. _MultipleDevices and
' _MultipleDevicesMutex are shared by the form thread and that worker.
#Region "Option Strict On"

Option Strict Off

#End Region

Partial Public Class frmRaldaTixBootloaderParent
    Inherits frmBootloaderParent

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        RemoveHandler Me.picByte5.Click, AddressOf Me.picByteDipSwitches_Click
        ' picByte5 to picByte7 are detached from the base class's dip-switch click handler, so
        ' clicking them does nothing here. The info and target-power panels are removed from the
        ' status bar.
        RemoveHandler Me.picByte6.Click, AddressOf Me.picByteDipSwitches_Click
        RemoveHandler Me.picByte7.Click, AddressOf Me.picByteDipSwitches_Click
        Me.stbStatus.Panels.Remove(Me.stbpInfo)
        Me.stbStatus.Panels.Remove(Me.stbpTargetPower)
    End Sub

    Private Sub frmRaldaTixBootloaderParent_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setting index 0 raises cmbDeviceType_SelectedIndexChanged, which sets TargetAddress to 0
        ' and hides the dip-switch controls before CheckDeviceBootloaderStatus runs.
        Me.cmbDeviceType.SelectedIndex = 0
        CheckDeviceBootloaderStatus()
    End Sub

#Region " Properties "

#Region " Methods "

#Region " Shared "

    Protected Overridable Sub CheckDeviceBootloaderStatus()

    End Sub

    ''' <summary>
    ''' As written, this returns Nothing unless a subclass overrides it, and that Nothing is what
    ''' the multiple-devices dialog receives.
    ''' </summary>
    Protected Overridable Function GetReaders(ByVal listtype As Objects.CReadersSingleton.ListType) As ArrayList

    End Function

#End Region

#Region " Private "

#End Region

#End Region

#Region " Overridden "

    Protected Overrides Sub myFileParser_ParsingComplete(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Invoke is synchronous, so a parser thread resumes only after the buttons and combo have
        ' been updated on the form's thread.
        If Me.InvokeRequired Then
            Me.Invoke(New System.EventHandler(AddressOf Me.myFileParser_ParsingComplete), New Object() {sender, e})
        Else
            MyBase.myFileParser_ParsingComplete(sender, e)

            If DataFileLoaded = True Then
                btnBootloadMultipleDevices.Enabled = True
                ' Re-syncs the combo with the current address and disables it, because
                ' TargetAddressChanged sets Enabled to Not DataFileLoaded.
                TargetAddressChanged()
            Else
                btnBootloadMultipleDevices.Enabled = False
                chkMultipleDevices.Enabled = False
            End If
        End If
    End Sub
    'sent after a file has been parsed
#End Region

#Region " Overloaded, Overridden "

#Region " Shared "

#End Region

#Region " Private "

    Protected Overrides ReadOnly Property BIDeviceName() As String
        Get
            Return "TUH"
        End Get
    End Property

    Protected Overrides ReadOnly Property BIDeviceAddress() As Integer
        Get
            ' 254 is the same address the combo maps to index 2 (Take Up Head).
            Return 254
        End Get
    End Property

#End Region

#Region " Public "

#End Region

#End Region

#End Region

#Region " Methods "

#Region " Shared "

#Region " Private "

#Region " Rich Text Box "

#End Region

#End Region

#End Region

#Region " Private "

#Region " Rich Text Box "

#End Region

#End Region

#End Region

#Region " Events "

#Region "Multiple Devices"

    ''' <summary>
    ''' Replaced by the dialog's checked items on OK, cleared when the checkbox is unchecked, and
    ''' walked by the batch worker thread.
    ''' </summary>
    Protected _MultipleDevices As New ArrayList
    ''' <summary>
    ''' Starts unsignalled. Each Set from BootloadingComplete releases exactly one WaitOne in the
    ''' batch loop and then resets itself.
    ''' </summary>
    Protected _MultipleDevicesMutex As New Threading.AutoResetEvent(False)
    Protected _MultipleDevicesThread As Threading.Thread

    Private Sub btnBootloadMultipleDevices_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBootloadMultipleDevices.Click
        Dim frmMultiples As frmMultipleDevices = Nothing
        Dim readers As ArrayList = Nothing

        readers = GetReaders(Objects.CReadersSingleton.ListType.OnlineReaders)
        frmMultiples = New frmMultipleDevices( _
            System.Convert.ToInt32(nudAddress.Minimum), _
            System.Convert.ToInt32(nudAddress.Maximum), _
            _MultipleDevices, readers)
        With frmMultiples
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' On Cancel nothing changes. On OK with an empty list, unchecking a box that was
                ' checked raises CheckedChanged, which clears the list and disables the box again.
                _MultipleDevices = .GetCheckedItems
                chkMultipleDevices.Enabled = True
                If _MultipleDevices.Count > 0 Then
                    chkMultipleDevices.Checked = True
                Else
                    chkMultipleDevices.Checked = False
                End If
            End If
        End With
        readers = Nothing
        frmMultiples.Dispose()
        frmMultiples = Nothing
    End Sub

    Private Sub chkMultipleDevices_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMultipleDevices.CheckedChanged
        ' BootloadingComplete sets the event after single-device sends too. Resetting here drops
        ' that stale signal, so the first WaitOne of a batch does not return early.
        _MultipleDevicesMutex.Reset()

        ' Only picByte0 to picByte5 are toggled; picByte6 and picByte7 are left as they are.
        nudAddress.Visible = Not chkMultipleDevices.Checked
        picByte0.Visible = Not chkMultipleDevices.Checked
        picByte1.Visible = Not chkMultipleDevices.Checked
        picByte2.Visible = Not chkMultipleDevices.Checked
        picByte3.Visible = Not chkMultipleDevices.Checked
        picByte4.Visible = Not chkMultipleDevices.Checked
        picByte5.Visible = Not chkMultipleDevices.Checked
        lblDipSwitchNumbers.Visible = Not chkMultipleDevices.Checked
        cmbDeviceType.Visible = Not chkMultipleDevices.Checked
        lblON.Visible = Not chkMultipleDevices.Checked
        lblUsingMultipleDevices.Visible = chkMultipleDevices.Checked

        tbbMultipleDevices.Enabled = chkMultipleDevices.Checked
        tbbSend.Enabled = Not chkMultipleDevices.Checked

        ' Once unchecked, the box can be enabled again only by the dialog's OK path or by
        ' SetOpenClearOnButtonsEnabled(True).
        If Not chkMultipleDevices.Checked Then
            _MultipleDevices.Clear()
            chkMultipleDevices.Enabled = False
        End If
    End Sub

    Private Sub SetOpenClearOnButtonsEnabled(ByVal Enabled As Boolean)
        ' Called from other threads too: the buttons are set on the form's thread.
        If Me.InvokeRequired Then
            Me.Invoke(New InvokerBooleanArgument(AddressOf SetOpenClearOnButtonsEnabled), New Object() {Enabled})
            Exit Sub
        End If
        tbbOpen.Enabled = Enabled
        tbbClearData.Enabled = Enabled
        tbbBootloadOn.Enabled = Enabled
        chkMultipleDevices.Enabled = Enabled
        tbbMultipleDevices.Enabled = Enabled
    End Sub

    Private Sub SendToMultipleDevices()
        Dim Address As Integer = 0
        ' This runs on the batch thread: controls are touched through Invoke, on the form's thread.
        Me.Invoke(New MethodInvoker(Sub() Me.ProgressBar.Minimum = 0))
        btnClearSendInfo_Click(Nothing, Nothing)
        ' Calling the delegate from the worker enters SetOpenClearOnButtonsEnabled, which marshals
        ' itself to the form's thread.
        Dim tmpSet As New InvokerBooleanArgument(AddressOf SetOpenClearOnButtonsEnabled)
        ' Disables the multiple-devices checkbox too, and waits for it, so unchecking it cannot
        ' clear the list while the loop below walks it.
        tmpSet.Invoke(False)

        For Each Address In _MultipleDevices
            StartTime = Now
            ' Position is taken with IndexOf. For the list {3, 7, 12}, address 7 prints "(2 of
            ' 3)".
            Me.SetControlText(rtbSendInfo, "Now writing to address " & Address & " (" & _MultipleDevices.IndexOf(Address) + 1 & " of " & _MultipleDevices.Count & ")" & vbNewLine, True)

            SetProgressBarValue(0)
            BootloaderOn(Address)

            ' If BootloaderOn did not start the bootloader for this address, nothing is sent.
            ' BootloaderOff still runs and the loop moves on. The version info is built through
            ' Invoke because the text boxes must be read on the form's thread.
            If BootLoaderStarted = True Then
                ' This uses BeginInvoke, so the worker does not wait for the buttons before
                ' sending.
                MultipleHeadsBootloaderSetButtons()
                ' Blocks this worker thread until BootloadingComplete sets the event, so the loop goes
                ' on to the next address only after the current transfer reports completion. A
                ' transfer that never started (SendData False) reports none and is not waited for.
                If SendData(alData, CType(Me.Invoke(New Func(Of Objects.CDeviceVersionInfo)(Function() New Objects.CDeviceVersionInfo(txtCodeProduct.Text, txtCodeFirmWareVersion.Text, txtCodeHardwareVersion.Text, _CodeEEPROMVersion(False)))), Objects.CDeviceVersionInfo)) Then _MultipleDevicesMutex.WaitOne()
            End If

            ' Runs for every address, whether or not the start or the transfer succeeded.
            BootloaderOff()
            SetControlText(rtbSendInfo, vbNewLine, True)
        Next

        ' BeginInvoke queues the re-enable and lets the worker thread finish without waiting. This
        ' also re-enables chkMultipleDevices.
        Me.BeginInvoke(New InvokerBooleanArgument(AddressOf SetOpenClearOnButtonsEnabled), New Object() {True})
    End Sub

    Private Sub MultipleHeadsBootloaderSetButtons()
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.MultipleHeadsBootloaderSetButtons))
        Else
            Me.tbbStop.Enabled = True
            Me.tbbReadEEPROM.Enabled = False
            Me.tbbVersions.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Set comes after the base handling, so the waiting worker resumes only once the base class
    ''' has finished processing the completion.
    ''' </summary>
    Protected Overrides Sub BootloadingComplete(ByVal Message As String, ByVal SendingSuccessful As Boolean)
        MyBase.BootloadingComplete(Message, SendingSuccessful)
        Me._MultipleDevicesMutex.Set()
    End Sub

    Protected Overrides Sub tbBootLoader_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
        Try
            If e.Button Is tbbMultipleDevices Then
                ' Each click starts a new thread. The Try below covers only creating and starting
                ' it, not exceptions raised later inside SendToMultipleDevices.
                _MultipleDevicesThread = New Threading.Thread(AddressOf SendToMultipleDevices)
                _MultipleDevicesThread.Start()
            Else
                MyBase.tbBootLoader_ButtonClick(sender, e)
            End If
        Catch tmpException As Exception

            System.Windows.Forms.MessageBox.Show(tmpException.Message & vbNewLine & tmpException.StackTrace, "Error!", _
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

    Protected Overrides Sub TargetAddressChanged()
        ' Returns without change while the combo is missing or has no items.
        If cmbDeviceType IsNot Nothing Then
            If cmbDeviceType.Items.Count > 0 Then
                If cmbDeviceType.InvokeRequired Then
                    Me.BeginInvoke(New MethodInvoker(AddressOf Me.TargetAddressChanged))
                Else
                    Dim SelectedIndex As Integer
                    ' Example: TargetAddress 17 falls in 1 To 31 and selects index 1. An address
                    ' such as 100 selects -1, which leaves the combo empty.
                    Select Case TargetAddress
                        Case 0
                            SelectedIndex = 0
                        Case 1 To 31
                            SelectedIndex = 1
                        Case 254
                            SelectedIndex = 2
                        Case Else
                            SelectedIndex = -1
                    End Select

                    ' Setting SelectedIndex raises cmbDeviceType_SelectedIndexChanged. For index 1
                    ' it keeps 17, because 17 is already in range.
                    cmbDeviceType.SelectedIndex = SelectedIndex

                    cmbDeviceType.Enabled = Not DataFileLoaded
                End If
            End If
        End If
    End Sub

    Protected Overrides Property Voltage() As Byte
        Get
            ' Fixed at 50; the setter discards any value assigned.
            Return 50
        End Get
        Set(ByVal Value As Byte)
        End Set
    End Property

    Private Sub cmbDeviceType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDeviceType.SelectedIndexChanged
        If cmbDeviceType IsNot Nothing Then
            Dim Visible As Boolean = False
            ' A SelectedIndex of -1 matches no case, so TargetAddress stays as it was and the
            ' dip-switch controls are hidden.
            Select Case cmbDeviceType.SelectedIndex
                Case 0
                    ' Controller
                    TargetAddress = 0
                Case 1
                    ' Slave Head
                    Visible = True
                    ' An out-of-range address is replaced by 1 when switching to Slave Head. For
                    ' example, 254 becomes 1, while 12 is kept.
                    If TargetAddress < 1 OrElse TargetAddress > 31 Then
                        TargetAddress = 1
                    End If
                Case 2
                    ' Take Up Head
                    TargetAddress = 254
            End Select

            SetDipswitchesVisible(Visible)
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke makes this asynchronous when it is called off the form's thread. The batch
    ''' button and checkbox are visible only together with the dip switches.
    ''' </summary>
    Private Sub SetDipswitchesVisible(ByVal Visible As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New InvokerBooleanArgument(AddressOf SetDipswitchesVisible), New Object() {Visible})
        Else
            picByte0.Visible = Visible
            picByte1.Visible = Visible
            picByte2.Visible = Visible
            picByte3.Visible = Visible
            picByte4.Visible = Visible
            picByte5.Visible = Visible
            nudAddress.Visible = Visible

            If Me.lblDipSwitchNumbers IsNot Nothing Then
                Me.lblDipSwitchNumbers.Visible = Visible
            End If
            lblON.Visible = Visible

            btnBootloadMultipleDevices.Visible = Visible
            chkMultipleDevices.Visible = Visible
        End If
    End Sub

    Private Sub SetTargetAddressEnabled(ByVal Enabled As Boolean)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New InvokerBooleanArgument(AddressOf SetTargetAddressEnabled), New Object() {Enabled})
        Else
            picByte0.Enabled = Enabled
            picByte1.Enabled = Enabled
            picByte2.Enabled = Enabled
            picByte3.Enabled = Enabled
            picByte4.Enabled = Enabled
            picByte5.Enabled = Enabled
            nudAddress.Enabled = Enabled

            ' The combo is only ever enabled here, never disabled, and only while no data file is
            ' loaded.
            If Not DataFileLoaded Then
                If Enabled Then
                    cmbDeviceType.Enabled = Enabled
                End If
            End If

            btnBootloadMultipleDevices.Enabled = Enabled
        End If
    End Sub

    Protected Overrides Sub ClearData()
        If Me.InvokeRequired Then
            ' Uses Invoke rather than BeginInvoke, so callers on other threads continue only after
            ' the data is cleared.
            Me.Invoke(New MethodInvoker(AddressOf Me.ClearData))
        Else
            MyBase.ClearData()

            ' The combo stays locked while a bootload is in progress.
            If Not BootLoaderStarted Then
                cmbDeviceType.Enabled = True
            End If
        End If
    End Sub

    Protected Overrides Sub ConnectionStatusChanged(ByVal sender As Object, ByVal e As DeviceInterface.CSendData.BooleanEventArgs)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DeviceInterface.CSendData.BooleanEventHandler(AddressOf Me.ConnectionStatusChanged), New System.Object() {sender, e})
        Else
            MyBase.ConnectionStatusChanged(sender, e)
            ' A True connection value locks the address controls and the batch button; False
            ' unlocks them.
            SetTargetAddressEnabled(Not e.Value)
        End If
    End Sub

    Protected Overrides Sub SendData()
        MyBase.SendData()
        ' The address controls are locked once the base send has begun, so the target cannot
        ' change mid-transfer.
        SetTargetAddressEnabled(False)
    End Sub

#End Region

End Class
