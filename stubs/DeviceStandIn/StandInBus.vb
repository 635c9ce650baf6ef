' Device stand-in for the devices on the bootloader bus: the controller (address 0), heads and
' bootloader targets (1-31), the take-up head (254, which also answers the dongle challenge as a
' device that holds no key), and the bootloader interface device (240, target power; it answers
' the status query sent to the broadcast address F1). It reads frames from the device ends of
' pty pairs, answers each from the state it keeps (Target.vb) and prints both.
' Frames: 5A RX TX LEN SEQ CMD data... CS BD; LEN = 2 + data length; CS makes the XOR of the whole
' frame 0. Replies go to B0 with the request's SEQ.
Imports System.IO
Imports System.Threading

Public Class StandInBus
    Private Const Host As Byte = &HB0
    Private Const InterfaceDevice As Byte = &HF0
    Private Const Broadcast As Byte = &HF1
    Private Const TakeUpHead As Byte = &HFE

    ' Acknowledgement codes (DF xx).
    Private Const AckSuccess As Byte = &H0
    Private Const AckIncorrectCommand As Byte = &HFD
    Private Const AckUnlocked As Byte = &HFA
    Private Const StatusNormalMode As Byte = &H2

    ''' <summary>Where the stand-in prints what it receives and answers.</summary>
    Public Property Output As TextWriter = Console.Out
    ''' <summary>Polls an erase takes before it is complete.</summary>
    Public Property ErasePolls As Integer = 2

    Private ReadOnly _Targets As New Dictionary(Of Integer, Target)
    Private ReadOnly _Ends As New List(Of DeviceEnd)

    ''' <summary>The state of the device at the address, made on first use.</summary>
    Public Function Target(ByVal Address As Integer) As Target
        SyncLock _Targets
            If Not _Targets.ContainsKey(Address) Then _Targets(Address) = New Target(Address)
            Return _Targets(Address)
        End SyncLock
    End Function

    ''' <summary>Starts answering on a pty (the device end of a pair).</summary>
    Public Sub Attach(ByVal Path As String)
        Dim deviceEnd As New DeviceEnd(Path, Me)
        SyncLock _Ends
            _Ends.Add(deviceEnd)
        End SyncLock
    End Sub

    Public Sub [Stop]()
        SyncLock _Ends
            For Each deviceEnd As DeviceEnd In _Ends
                deviceEnd.Close()
            Next
            _Ends.Clear()
        End SyncLock
    End Sub

    ''' <summary>Sends a frame nobody asked for (SEQ 0) from the address, on every end.</summary>
    Public Sub Announce(ByVal Address As Byte, ByVal Command As Byte, ByVal ParamArray Data() As Byte)
        SyncLock _Ends
            For Each deviceEnd As DeviceEnd In _Ends
                deviceEnd.Send(Frame(Address, 0, Command, Data))
            Next
        End SyncLock
    End Sub

    Friend Shared Function Frame(ByVal Sender As Byte, ByVal Sequence As Byte, ByVal Command As Byte, ByVal Data() As Byte) As Byte()
        Dim bytes As New List(Of Byte) From {&H5A, Host, Sender, CByte(Data.Length + 2), Sequence, Command}
        bytes.AddRange(Data)
        Dim checksum As Byte = 0
        For Each b As Byte In bytes
            checksum = checksum Xor b
        Next
        bytes.Add(checksum Xor CByte(&HBD))
        bytes.Add(&HBD)
        Return bytes.ToArray
    End Function

    Friend Shared Function Hex(ByVal bytes As IEnumerable(Of Byte)) As String
        Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
    End Function

    Friend Sub Print(ByVal Path As String, ByVal Direction As String, ByVal bytes() As Byte)
        SyncLock Me
            Output.WriteLine("{0} {1} {2}", Path, Direction, Hex(bytes))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The reply to a frame the host sent (Data is what follows CMD), or Nothing when no device at
    ''' RX answers.
    ''' </summary>
    Friend Function Answer(ByVal RX As Byte, ByVal Sequence As Byte, ByVal Command As Byte, ByVal Data() As Byte) As Byte()
        If RX = Broadcast Then
            If Command = &HDA Then Return Frame(InterfaceDevice, Sequence, &HDF, {StatusNormalMode})
            Return Nothing
        End If
        If RX > 31 AndAlso RX <> TakeUpHead AndAlso RX <> InterfaceDevice Then Return Nothing
        Dim device As Target = Target(RX)
        Dim ack As Byte = AckSuccess
        Dim reply As Byte() = Nothing
        SyncLock device
            Select Case Command
                Case &HC0 ' target power, at the interface device
                    If RX <> InterfaceDevice Then Return Frame(RX, Sequence, &HDF, {AckIncorrectCommand})
                    device.Powered = Data.Length > 0 AndAlso Data(0) = 1
                Case &HC1 ' bootloader on/off
                    device.BootloaderEnabled = Data.Length > 0 AndAlso Data(0) = 1
                Case &HCC ' lock/unlock
                    device.Locked = Data.Length > 0 AndAlso Data(0) = 1
                Case &HD7 ' erase everything
                    If Not device.Locked Then
                        ack = AckUnlocked
                    Else
                        device.ErasePollsLeft = ErasePolls
                        device.Lines.Clear()
                    End If
                Case &HD8 ' erase complete?
                    Dim complete As Boolean = device.ErasePollsLeft = 0
                    If Not complete Then device.ErasePollsLeft -= 1
                    reply = {CByte(If(complete, 1, 0))}
                Case &HD1, &HD2, &HD3 ' a data line of an upgrade file
                    If device.Locked Then device.Lines.Add(Hex({Command}.Concat(Data))) Else ack = AckUnlocked
                Case &HC2
                    reply = {CByte(device.SerialNumber >> 24), CByte((device.SerialNumber >> 16) And &HFF), CByte((device.SerialNumber >> 8) And &HFF), CByte(device.SerialNumber And &HFF)}
                Case &HC4
                    reply = Text.Encoding.ASCII.GetBytes(device.ProductCode)
                Case &HC6
                    reply = device.Firmware
                Case &HC8
                    reply = device.Hardware
                Case &HCA
                    reply = {device.EEPROMVersion}
                Case &HD9
                    reply = {device.AddressOrder}
                Case &HD4 ' read EEPROM
                    Dim value As Byte = 0
                    device.EEPROM.TryGetValue(EEPROMAddress(device, Data), value)
                    reply = {value}
                Case &HCD, &HCE, &HCF, &HD0, &HD6 ' updates and EEPROM writes, while locked
                    If Not device.Locked Then
                        ack = AckUnlocked
                    ElseIf Command = &HCD Then
                        device.ProductCode = Text.Encoding.ASCII.GetString(Data, 0, Math.Min(3, Data.Length))
                    ElseIf Command = &HCE Then
                        device.Firmware = Data.Take(3).ToArray
                    ElseIf Command = &HCF Then
                        device.Hardware = Data.Take(2).ToArray
                    ElseIf Command = &HD0 Then
                        device.EEPROMVersion = Data(0)
                    Else
                        device.EEPROM(EEPROMAddress(device, Data)) = Data(2)
                    End If
                Case &HB0 ' dongle challenge: this device holds no key and cannot answer it
                    If RX <> TakeUpHead Then Return Frame(RX, Sequence, &HDF, {AckIncorrectCommand})
                    reply = {&HFF, &HFF, &HFF, &HFF}
                Case Else
                    ack = AckIncorrectCommand
            End Select
        End SyncLock
        If reply Is Nothing Then Return Frame(RX, Sequence, &HDF, {ack})
        ' Requests are answered by the next command byte (C4 -> C5), the others by their own.
        Dim replyCommand As Byte = If(Command >= &HC2 AndAlso Command <= &HCA OrElse Command = &HD4, CByte(Command + 1), Command)
        Return Frame(RX, Sequence, replyCommand, reply)
    End Function

    Private Shared Function EEPROMAddress(ByVal device As Target, ByVal Data() As Byte) As Integer
        If device.AddressOrder = 1 Then Return Data(0) Or (CInt(Data(1)) << 8)
        Return (CInt(Data(0)) << 8) Or Data(1)
    End Function
End Class

''' <summary>
''' The device end of a pty pair: reads frames on a thread of its own and writes the answers.
''' </summary>
Friend Class DeviceEnd
    Private ReadOnly _Path As String
    Private ReadOnly _Bus As StandInBus
    Private ReadOnly _Reader As FileStream
    Private ReadOnly _Writer As FileStream
    Private ReadOnly _Thread As Thread
    Private _Closing As Boolean

    Public Sub New(ByVal Path As String, ByVal Bus As StandInBus)
        _Path = Path
        _Bus = Bus
        ' Raw mode, and reads that return after 0.1 s so that Close can stop the reader.
        Using stty As Process = Process.Start(New ProcessStartInfo("stty", "-F " & Path & " raw -echo min 0 time 1") With {.UseShellExecute = False})
            stty.WaitForExit()
        End Using
        _Reader = New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        _Writer = New FileStream(Path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        _Thread = New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "stand-in " & Path}
        _Thread.Start()
    End Sub

    Public Sub Send(ByVal bytes() As Byte)
        _Bus.Print(_Path, "->", bytes)
        SyncLock _Writer
            _Writer.Write(bytes, 0, bytes.Length)
            _Writer.Flush()
        End SyncLock
    End Sub

    Private Sub ReadLoop()
        Dim buffer(1023) As Byte
        Dim pending As New List(Of Byte)
        While Not _Closing
            Dim count As Integer
            Try
                count = _Reader.Read(buffer, 0, buffer.Length)
            Catch ex As Exception
                Exit While
            End Try
            If count = 0 Then
                Thread.Sleep(5)
                Continue While
            End If
            pending.AddRange(buffer.Take(count))
            ' Cuts out each whole frame; bytes before a header that starts no valid frame are dropped.
            While pending.Count > 0
                Dim start As Integer = pending.IndexOf(&H5A)
                If start < 0 Then pending.Clear() : Exit While
                pending.RemoveRange(0, start)
                If pending.Count < 7 Then Exit While
                Dim length As Integer = pending(3) + 6
                If pending.Count < length Then Exit While
                Dim frame As Byte() = pending.Take(length).ToArray
                Dim checksum As Byte = 0
                For Each b As Byte In frame
                    checksum = checksum Xor b
                Next
                If frame(length - 1) <> &HBD OrElse checksum <> 0 Then
                    pending.RemoveAt(0)
                    Continue While
                End If
                pending.RemoveRange(0, length)
                _Bus.Print(_Path, "<-", frame)
                Dim reply As Byte() = _Bus.Answer(frame(1), frame(4), frame(5), frame.Skip(6).Take(length - 8).ToArray)
                If reply IsNot Nothing Then Send(reply)
            End While
        End While
    End Sub

    Public Sub Close()
        _Closing = True
        _Thread.Join(1000)
        _Reader.Dispose()
        _Writer.Dispose()
    End Sub
End Class
