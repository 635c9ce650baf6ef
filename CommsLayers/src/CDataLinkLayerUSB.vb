' Connects the data link layer to one WinUSB device found by GUID. Incoming blocks come from the
' device's asynchronous read and are passed to NewDataArrived, and outgoing frames are split into
' 64-byte writes on the out pipe. Arrival and removal notifications replace or drop the device.
' Every assignment to usbDevice opens the interface, starts reading and reports whether the device
' is present. A write gate and a pending-write counter, shared by SendData and the write
' completion callback, keep one frame's chunks from overlapping the next frame's.
Imports Singletons.CErrorManager
Imports System.Threading

Imports MadWizard.WinUSBNet

''' <summary>
''' USB transport for the data link layer. Only GetInstance creates it.
''' </summary>
Public Class CDataLinkLayerUSB

    Inherits CDataLinkLayerNew
    Public Enum USBDeviceSettings

        InterfaceIndex = 0 '0 = first interface Part of GUID

        AlternateSettingIndex = 0 'USB interface alternate setting

        InterfaceMaxTransferSize = 64 * 1000 ' Max amount of bytes to read/write in one operation

        NumberOfReadBuffers = 5 'Number of read buffers to use
        MaxReadErrors = 3 ' Number of tolerated consecutive read errors

        NumberOfWriteBuffers = 5 'Number of write buffers to use
        MaxWriteErrors = 3 ' Number of tolerated consecutive write errors

        ConfigurationIndex = 0
        ReadBufferSize = 64
        WriteBufferSize = 64
        DeviceNumber = 0
        ''' <summary>
        ''' 129 is 0x81: in USB, bit 7 marks an IN endpoint, so this is endpoint 1 read toward the
        ''' host, paired with OUT endpoint 1 below.
        ''' </summary>
        EndPointAddressIn = 129
        EndPointAddressOut = 1
    End Enum


    Private WithEvents _usbDevice As USBDevice
    Private WithEvents usbInterface As USBInterface
    Private WithEvents notifier As USBNotifier
    Private _Devices As Long

    Private _GUID As String

    ''' <summary>
    ''' Starts signalled so the first SendData passes; it stays reset while a frame's chunks are in
    ''' flight.
    ''' </summary>
    Private _WriteMutex As New System.Threading.ManualResetEvent(True)

    ''' <summary>
    ''' Counts queued chunk writes plus one guard held by SendData, so the gate can't reopen before
    ''' every chunk is queued.
    ''' </summary>
    Private _PendingWrites As Integer

    Dim _AlternateSetting As Integer
    Private Sub New(ByVal Address As Long, ByVal GUID As String, ByVal control As System.Windows.Forms.Control)
        MyBase.New()

        AddAddress(Address)

        Me._GUID = GUID

        notifier = New USBNotifier(control, GUID)
        notifier.LateHook()

        'open a usb Interface that is going to communicate with the device
        usbDevice = usbDevice.GetSingleDevice(GUID)

    End Sub

    Private Property usbDevice() As USBDevice
        Get
            Return (Me._usbDevice)
        End Get
        Set(ByVal Value As USBDevice)
            Me._usbDevice = Value

            ' Nothing drops the interface and reports the device gone; any other value picks the
            ' interface with no base class and starts reading at once.
            If usbDevice Is Nothing Then
                usbInterface = Nothing

                RaiseEvent_USBDevicePresent(False)
            Else
                'open the default interface
                usbInterface = usbDevice.Interfaces.Find(USBBaseClass.None)

                usbDevice.BeginReading(usbInterface.InPipe)

                RaiseEvent_USBDevicePresent(True)
            End If

        End Set
    End Property

    Public Overloads Shared Function USBVersionAvailable() As Boolean
        Return True
    End Function

    Private Sub notifier_Arrival(ByVal sender As Object, ByVal e As USBEvent) Handles notifier.Arrival
        If e IsNot Nothing Then
            If usbDevice IsNot Nothing Then
                usbDevice.Dispose()
            End If
            ' The old device is disposed before its replacement is looked up by the event's GUID;
            ' Open then calls BeginReading again.
            usbDevice = usbDevice.GetSingleDevice(e.Guid)
        End If
        Open()

        RaiseEvent_USBDeviceAdded()
    End Sub

    Private Sub notifier_Removal(ByVal sender As Object, ByVal e As USBEvent) Handles notifier.Removal
        ' Reading stops before disposal, and assigning Nothing goes through the setter, so the
        ' not-present event comes before the removal event.
        If usbDevice IsNot Nothing AndAlso usbDevice.isAsyncReadRunning Then
            usbDevice.EndReading()
        End If

        If usbDevice IsNot Nothing Then
            usbDevice.Dispose()
        End If

        usbDevice = Nothing
        RaiseEvent_USBDeviceRemoved()
    End Sub

    Private Sub InPipe_ReadComplete(ByVal sender As Object, ByVal e As USBAsyncDataReceivedArgs) Handles _usbDevice.AsyncDataReceived
        NewDataArrived(e.Data)
    End Sub

    Public Overloads Shared Function GetInstance(ByVal Address As Long, ByVal GUID As String, ByVal control As System.Windows.Forms.Control) As CDataLinkLayerNew
        ' The wait handle is released in Finally even if the constructor throws.
        _mu.WaitOne()
        Try
            ' A new instance each time, as for the serial port: a link made to test the port
            ' never takes over, or closes, the one already open.
                _dllLayer = New CDataLinkLayerUSB(Address, GUID, control)
        Catch ex As Exception
            Throw ex
        Finally
            _mu.ReleaseMutex()
        End Try

        Return _dllLayer
    End Function

    Public Overrides Sub Close()
        MyBase.Close()

        notifier = Nothing

        ' Exceptions from Dispose are swallowed; usbDevice then keeps its value and no not-present
        ' event is raised.
        If usbDevice IsNot Nothing Then
            Try
                usbDevice.Dispose()
                usbDevice = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides ReadOnly Property IsDevicePresent() As Boolean
        Get
            If usbDevice Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a device is present and BeginReading succeeds; with no device the
    ''' function ends without a Return and yields False.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        Try
            If IsDevicePresent Then
                usbDevice.BeginReading(usbInterface.InPipe)
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Overrides Function SendData(ByVal RawData As Objects.CFrame) As Boolean
        Try
            ' Waits up to 500 ms for the previous frame's chunks to finish, otherwise refuses the
            ' frame.
            If _WriteMutex.WaitOne(500, False) = False Then Return False
            _WriteMutex.Reset()
            Interlocked.Exchange(_PendingWrites, 1)

            Dim StartPosition As Integer
            Dim WriteLength As Integer
            Dim IAr As IAsyncResult


            Do

                ' A 150-byte frame goes as 64, 64 and 22 bytes at offsets 0, 64 and 128, taking
                ' _PendingWrites from 1 to 4.
                WriteLength = Math.Min(64, RawData.GetByteLength - StartPosition)
                Interlocked.Increment(_PendingWrites)
                IAr = usbInterface.OutPipe.BeginWrite(RawData.GetByteArray, StartPosition, WriteLength, AddressOf OutPipe_WriteComplete, usbInterface)
                StartPosition += 64
            Loop While StartPosition < RawData.GetByteLength

            ' Drops SendData's guard; the gate opens here only if every chunk already completed,
            ' otherwise the last completion opens it.
            If Interlocked.Decrement(_PendingWrites) = 0 Then _WriteMutex.Set()


            MyBase.SendData(RawData)

            Return True
        Catch ex As Exception
            ' Reopened on any failure so later sends aren't blocked.
            _WriteMutex.Set()
            Return False
        End Try

    End Function

    Public Overrides ReadOnly Property UsesUSB() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub OutPipe_WriteComplete(ByVal ar As System.IAsyncResult)
        Try
            Dim usbInterface As USBInterface = CType(ar.AsyncState, USBInterface)
            usbInterface.OutPipe.EndWrite(ar)
        Catch ex As Exception
        Finally
            ' Runs once per chunk; EndWrite errors are ignored, but the decrement always happens
            ' so the count reaches zero.
            If Interlocked.Decrement(_PendingWrites) = 0 Then _WriteMutex.Set()
        End Try

    End Sub

End Class
