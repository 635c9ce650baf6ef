' Stand-in for MadWizard.WinUSBNet, the WinUSB library the USB data link layer uses: the members it
' calls. This machine has no WinUSB device; the environment variable WINUSBNET_DEVICE names the
' file of the device's USB end (for example one end of a socat pty pair where the device stand-in
' answers). Without it there is no USB device. Writes go to that file, and a thread of its own
' reads it and raises AsyncDataReceived.
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

Public Enum USBBaseClass
    None
End Enum

Public Class USBAsyncDataReceivedArgs
    Inherits EventArgs
    Public Sub New(ByVal Data() As Byte)
        Me.Data = Data
    End Sub
    Public ReadOnly Property Data As Byte()
End Class

Public Class USBEvent
    Inherits EventArgs
    Public Sub New(ByVal Guid As String)
        Me.Guid = Guid
    End Sub
    Public ReadOnly Property Guid As String
End Class

''' <summary>A pipe of the device's interface; the out pipe writes to the device.</summary>
Public Class USBPipe
    Private ReadOnly _Stream As Stream

    Friend Sub New(ByVal Stream As Stream)
        _Stream = Stream
    End Sub

    ''' <summary>Writes in order before returning, then calls the callback.</summary>
    Public Function BeginWrite(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer, ByVal userCallback As AsyncCallback, ByVal stateObject As Object) As IAsyncResult
        Dim write As New Task(Sub(state)
                                  SyncLock _Stream
                                      _Stream.Write(buffer, offset, length)
                                      _Stream.Flush()
                                  End SyncLock
                              End Sub, stateObject)
        write.RunSynchronously()
        If userCallback IsNot Nothing Then userCallback(write)
        Return write
    End Function

    Public Sub EndWrite(ByVal asyncResult As IAsyncResult)
        CType(asyncResult, Task).Wait()
    End Sub
End Class

Public Class USBInterface
    Friend Sub New(ByVal InPipe As USBPipe, ByVal OutPipe As USBPipe)
        Me.InPipe = InPipe
        Me.OutPipe = OutPipe
    End Sub
    Public ReadOnly Property InPipe As USBPipe
    Public ReadOnly Property OutPipe As USBPipe
End Class

Public Class USBInterfaceCollection
    Private ReadOnly _Interfaces As New List(Of USBInterface)

    Friend Sub Add(ByVal item As USBInterface)
        _Interfaces.Add(item)
    End Sub

    ''' <summary>The first interface; the device has one.</summary>
    Public Function Find(ByVal interfaceClass As USBBaseClass) As USBInterface
        Return _Interfaces.FirstOrDefault
    End Function
End Class

Public Class USBDevice
    Implements IDisposable

    Private Const PathVariable As String = "WINUSBNET_DEVICE"
    ' WinUSB opens a device for one user at a time.
    Private Shared ReadOnly OpenPaths As New HashSet(Of String)

    Public Event AsyncDataReceived(ByVal sender As Object, ByVal e As USBAsyncDataReceivedArgs)

    Private ReadOnly _Path As String
    Private ReadOnly _Reader As Stream
    Private ReadOnly _Writer As Stream
    Private _Thread As Thread
    Private _Reading As Boolean

    Public ReadOnly Property Interfaces As New USBInterfaceCollection

    Private Sub New(ByVal path As String)
        _Path = path
        ' Raw mode, and reads that return after 0.1 s so that EndReading can stop the reader.
        Using stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & path & " raw -echo min 0 time 1") With {.UseShellExecute = False})
            stty.WaitForExit()
        End Using
        _Reader = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        _Writer = New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Interfaces.Add(New USBInterface(New USBPipe(_Reader), New USBPipe(_Writer)))
    End Sub

    ''' <summary>The device with the interface GUID, or Nothing when none is attached.</summary>
    Public Shared Function GetSingleDevice(ByVal guid As String) As USBDevice
        Dim path As String = Environment.GetEnvironmentVariable(PathVariable)
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return Nothing
        SyncLock OpenPaths
            If Not OpenPaths.Add(path) Then Throw New USBException("The USB device is in use.")
        End SyncLock
        Try
            Return New USBDevice(path)
        Catch
            Forget(path)
            Throw
        End Try
    End Function

    Private Shared Sub Forget(ByVal path As String)
        SyncLock OpenPaths
            OpenPaths.Remove(path)
        End SyncLock
    End Sub

    Public ReadOnly Property isAsyncReadRunning As Boolean
        Get
            Return _Reading
        End Get
    End Property

    ''' <summary>Starts reading the pipe on a thread of its own, unless it is running already.</summary>
    Public Sub BeginReading(ByVal pipe As USBPipe)
        If _Reading Then Return
        _Reading = True
        _Thread = New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "USB reader"}
        _Thread.Start()
    End Sub

    Private Sub ReadLoop()
        Dim buffer(63) As Byte
        While _Reading
            Dim count As Integer
            Try
                count = _Reader.Read(buffer, 0, buffer.Length)
            Catch ex As Exception
                Exit While
            End Try
            If count = 0 Then
                Thread.Sleep(10)
            ElseIf _Reading Then
                RaiseEvent AsyncDataReceived(Me, New USBAsyncDataReceivedArgs(buffer.Take(count).ToArray))
            End If
        End While
    End Sub

    Public Sub EndReading()
        _Reading = False
        If _Thread IsNot Nothing AndAlso Thread.CurrentThread IsNot _Thread Then _Thread.Join(1000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        EndReading()
        _Reader.Dispose()
        _Writer.Dispose()
        Forget(_Path)
    End Sub
End Class

Public Class USBException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Tells of devices arriving and leaving. The stand-in device is there from the start or not at
''' all, so neither event is raised.
''' </summary>
Public Class USBNotifier
    Public Event Arrival(ByVal sender As Object, ByVal e As USBEvent)
    Public Event Removal(ByVal sender As Object, ByVal e As USBEvent)

    Public Sub New(ByVal control As System.Windows.Forms.Control, ByVal guid As String)
    End Sub

    Public Sub LateHook()
    End Sub
End Class
