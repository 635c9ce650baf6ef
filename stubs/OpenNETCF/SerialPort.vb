' Stand-in for OpenNETCF.IO.Ports.SerialPort, the serial port of the OpenNETCF library: the members
' the comms layers call. A port name "COMn" is mapped to a device path by the environment variable
' OPENNETCF_COMn (for example OPENNETCF_COM3=/dev/ttyS0, or a pty such as one end of a socat pair).
' The port hands on to System.IO.Ports.SerialPort; where Mono cannot open the device that way (a
' pty), it reads and writes the device file itself. Bytes are read on a thread of its own, which
' raises ReceivedEvent (Mono never raises DataReceived).
Imports System.IO
Imports System.Threading

Namespace IO.Ports
    Public Enum StopBits
        One
        OnePointFive
        Two
    End Enum

    Public Enum Parity
        None
        Odd
        Even
        Mark
        Space
    End Enum

    Public Class SerialReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class SerialPort
        Private Const PathVariable As String = "OPENNETCF_COM"
        ' Like a Windows COM port, a device is opened by one port at a time.
        Private Shared ReadOnly OpenPaths As New HashSet(Of String)

        Public Property PortName As String = "COM1"
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property Parity As Parity = Parity.None
        Public Property StopBits As StopBits = StopBits.One
        Public Property ReadBufferSize As Integer = 4096
        Public Property ReceivedBytesThreshold As Integer = 1

        Public Event ReceivedEvent(ByVal sender As Object, ByVal e As SerialReceivedEventArgs)

        Private _Path As String
        Private _Port As System.IO.Ports.SerialPort
        Private _Reader As Stream
        Private _Writer As Stream
        Private _Thread As Thread
        Private _Closing As Boolean
        Private ReadOnly _Received As New List(Of Byte)

        ''' <summary>The COM names whose device path is set and present, e.g. "COM3".</summary>
        Public Shared Function GetPortNames() As String()
            Dim names As New List(Of String)
            For Each key As String In Environment.GetEnvironmentVariables.Keys
                Dim number As Integer
                If key.StartsWith(PathVariable) AndAlso Integer.TryParse(key.Substring(PathVariable.Length), number) AndAlso File.Exists(Environment.GetEnvironmentVariable(key)) Then
                    names.Add("COM" & number)
                End If
            Next
            Return names.ToArray
        End Function

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _Writer IsNot Nothing
            End Get
        End Property

        Public Sub Open()
            If IsOpen Then Return
            Dim name As String = "COM" & PortName.Substring(3).Trim
            Dim path As String = Environment.GetEnvironmentVariable(PathVariable & PortName.Substring(3).Trim)
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
                Throw New ApplicationException(name & " not found on this computer.")
            End If
            SyncLock OpenPaths
                If Not OpenPaths.Add(path) Then Throw New ApplicationException(name & " is being used by another application.")
            End SyncLock
            Try
                Try
                    _Port = New System.IO.Ports.SerialPort(path, BaudRate, CType([Enum].Parse(GetType(System.IO.Ports.Parity), Parity.ToString), System.IO.Ports.Parity), DataBits, CType([Enum].Parse(GetType(System.IO.Ports.StopBits), StopBits.ToString), System.IO.Ports.StopBits))
                    _Port.ReadTimeout = 100
                    _Port.Open()
                    _Reader = _Port.BaseStream
                    _Writer = _Port.BaseStream
                Catch ex As IOException
                    ' Not a serial device Mono can set up (a pty): raw mode, reads that return
                    ' after 0.1 s so that Close can stop the reader.
                    _Port = Nothing
                    Using stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & path & " raw -echo min 0 time 1") With {.UseShellExecute = False})
                        stty.WaitForExit()
                    End Using
                    _Reader = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
                    _Writer = New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
                End Try
            Catch ex As UnauthorizedAccessException
                Forget(path)
                Throw New ApplicationException(name & " is being used by another application.")
            Catch
                Forget(path)
                Throw
            End Try
            _Path = path
            _Closing = False
            Read()
            _Thread = New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = name}
            _Thread.Start()
        End Sub

        Private Shared Sub Forget(ByVal path As String)
            SyncLock OpenPaths
                OpenPaths.Remove(path)
            End SyncLock
        End Sub

        Private Sub ReadLoop()
            Dim buffer(ReadBufferSize - 1) As Byte
            Dim reader As Stream = _Reader
            While Not _Closing
                Dim count As Integer
                Try
                    count = reader.Read(buffer, 0, buffer.Length)
                Catch ex As TimeoutException
                    Continue While
                Catch ex As Exception
                    Exit While
                End Try
                If count = 0 Then
                    Thread.Sleep(10)
                    Continue While
                End If
                Dim waiting As Integer
                SyncLock _Received
                    _Received.AddRange(buffer.Take(count))
                    waiting = _Received.Count
                End SyncLock
                If waiting >= ReceivedBytesThreshold AndAlso Not _Closing Then RaiseEvent ReceivedEvent(Me, New SerialReceivedEventArgs)
            End While
        End Sub

        ''' <summary>All bytes received and not read yet.</summary>
        Public Function Read() As Byte()
            SyncLock _Received
                Dim bytes As Byte() = _Received.ToArray
                _Received.Clear()
                Return bytes
            End SyncLock
        End Function

        Public Sub Write(ByVal bytes() As Byte)
            If Not IsOpen Then Throw New InvalidOperationException("The port is closed.")
            _Writer.Write(bytes, 0, bytes.Length)
            _Writer.Flush()
        End Sub

        Public Sub Close()
            If Not IsOpen Then Return
            _Closing = True
            If _Thread IsNot Nothing AndAlso Thread.CurrentThread IsNot _Thread Then _Thread.Join(1000)
            If _Port IsNot Nothing Then
                _Port.Close()
            Else
                _Reader.Dispose()
                _Writer.Dispose()
            End If
            _Port = Nothing
            _Reader = Nothing
            _Writer = Nothing
            Forget(_Path)
        End Sub
    End Class
End Namespace
