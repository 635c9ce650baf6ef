' Lets the user pick a serial or USB port from a combo box, preselecting a given port and
' optionally probing the listed ports for a responding device. The base constructor fills the
' list. The other constructors pass the current port to FindPortInComboBox and set OK enabled to
' the opposite of its result. So OK starts disabled when the current port is found and selected,
' and enabled otherwise. Changing the selection enables it. Auto-detect runs CTestCommPort against
' each listed port in turn, on the UI thread.
Imports Singletons

Partial Public Class frmPort

    Private _GUID As String

#Region "Constructors"

    Public Sub New(ByVal CurrentlySelectedPort As Integer, Optional ByVal AllowAutoDetect As Boolean = False, Optional ByVal GUID As String = "")
        Me.New(AllowAutoDetect, GUID)
        Me.btnOK.Enabled = Not Me.FindPortInComboBox(CurrentlySelectedPort)
    End Sub

    Public Sub New(ByVal CurrentlySelectedPort As String, Optional ByVal AllowAutoDetect As Boolean = False, Optional ByVal GUID As String = "")
        Me.New(AllowAutoDetect, GUID)
        ' String names go through CPort, so "USB" becomes 0. Unrecognised text becomes -1, which
        ' makes FindPortInComboBox select the first entry.
        Dim objPort As New CPort(CurrentlySelectedPort)
        Me.btnOK.Enabled = Not Me.FindPortInComboBox(objPort.Port)
    End Sub

    Public Sub New(Optional ByVal AllowAutoDetect As Boolean = False, Optional ByVal GUID As String = "")
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me._GUID = GUID

        'Show the autodetect button if appropriate
        If AllowAutoDetect Then Me.btnAutoDetectPort.Visible = True

        'Sort the comm port list, and put it into an arraylist
        Dim strPortNames() As String = OpenNETCF.IO.Ports.SerialPort.GetPortNames
        ' The sort compares strings, so "COM10" comes before "COM2".
        Array.Sort(strPortNames)
        Dim objList As New ArrayList
        Dim strPortName As String
        Dim intPort As Integer
        For Each strPortName In strPortNames
            ' Leading C, O and M characters are trimmed: "COM3" gives 3, and the entry shows "COM
            ' 3" with value 3. A name whose remainder is not numeric makes CInt throw.
            intPort = CInt(strPortName.TrimStart(("CO" & "M").ToCharArray))
            objList.Add(New CListControlMember("COM " & intPort, intPort))
        Next
        ' USB is added after every COM port, with value 0, which matches CPort's meaning of 0.
        If CDataLinkLayerUSB.USBVersionAvailable Then objList.Add(New CListControlMember("USB", 0))

        'Populate the combobox
        Me.cmbPorts.DataSource = objList
        Me.cmbPorts.DisplayMember = "DisplayName"
        Me.cmbPorts.ValueMember = "Value"

    End Sub

#End Region

#Region "Public Methods"

    Public Function FindPortInComboBox(ByVal port As Integer) As Boolean
        ' A negative port selects the first entry and calls the handler directly so OK is enabled.
        ' The function then returns False, as it also does when a non-negative port is not in the
        ' list.
        If port >= 0 Then
            For i As Integer = 0 To cmbPorts.Items.Count - 1
                If CType(cmbPorts.Items(i), CListControlMember).Value = port Then
                    Me.cmbPorts.SelectedIndex = i
                    Return True
                End If
            Next
        Else
            Me.cmbPorts.SelectedIndex = 0
            cmbPorts_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property SelectedPort() As Integer
        Get
            ' A selection is required here. With no selected item the cast yields Nothing, and
            ' reading Value throws.
            Return CType(cmbPorts.SelectedItem, CListControlMember).Value
        End Get
    End Property

    Public ReadOnly Property SelectedPortName() As String
        Get
            ' For example, 0 gives "USB" and 3 gives "COM 3".
            Dim objPort As New CPort(SelectedPort)
            Return objPort.Name
        End Get
    End Property

#End Region

#Region "Private Methods"

    Private Sub cmbPorts_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPorts.SelectedIndexChanged
        Me.btnOK.Enabled = True
    End Sub

    Private Sub btnAutoDetectPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoDetectPort.Click
        Try
            Me.btnAutoDetectPort.Enabled = False
            Me.Cursor = Cursors.WaitCursor

            Dim blnDataFound As Boolean = False
            For Each objListMember As CListControlMember In Me.cmbPorts.Items
                Dim lngPort As Integer = objListMember.Value
                ' USB's value of 0 passes this check, so it is probed like the COM ports. Each
                ' probe blocks this thread for up to 2 seconds.
                If lngPort >= 0 Then
                    ' A new tester is made for each port because its event stays signalled once
                    ' data has arrived.
                    Dim objTestCommPort As New CommsLayers.CTestCommPort
                    If objTestCommPort.TestPort(objListMember.Value, _GUID) Then
                        Dim objPort As New CPort(CInt(objListMember.Value))
                        If System.Windows.Forms.MessageBox.Show("A device appears to be attached to port " & objPort.Name & ". Do you want to accept this setting?", "Data received!", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                            FindPortInComboBox(objListMember.Value)
                            blnDataFound = True
                            btnOK.Enabled = True
                            ' The scan stops at the first port the user accepts. Declining the
                            ' prompt moves on to the next port.
                            Exit For
                        End If
                    End If
                End If
            Next
            If Not blnDataFound Then
                System.Windows.Forms.MessageBox.Show("None of the ports appeared to be receiving any data. Please check the cabling between the L1000, Take-up head and the PC, and that no other devices are using the COM Port.", "No data received!", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
        Finally
            ' These are restored in Finally, so an exception from a probe still re-enables the
            ' button and resets the cursor.
            Me.btnAutoDetectPort.Enabled = True
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region


End Class
