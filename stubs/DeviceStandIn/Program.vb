' Device stand-in: runs the stand-in bus (StandInBus.vb) on the device ends given, printing what it
' receives and answers, until it is stopped.
'     mono DeviceStandIn.exe /tmp/bus/device [/tmp/bus/usb-device]
Module Program
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: DeviceStandIn.exe <device end> [<device end> ...]")
            Environment.Exit(2)
        End If
        Dim bus As New StandInBus
        For Each path As String In args
            bus.Attach(path)
            Console.WriteLine("answering on " & path)
        Next
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
