Imports System.IO

''' <summary>
''' The bus the tests talk over: socat pty pairs, with the device stand-in answering on the
''' device ends. COM7 and USB reach the stand-in; COM5 is a pty where nothing answers.
''' </summary>
Public Class Bus
    Implements IDisposable

    Public Const DevicePort As Integer = 7
    Public Const QuietPort As Integer = 5
    Public Const UsbGuid As String = "{6E2CB2C4-63B4-4E5D-9C3A-3E5F2D6A1B70}"

    Public ReadOnly Devices As New StandInBus
    ''' <summary>What the stand-in printed.</summary>
    Public ReadOnly Printed As New StringWriter
    Private ReadOnly _Socats As New List(Of Process)

    Public Sub New()
        TestEnvironment.Prepare()
        Dim folder As String = TestEnvironment.NewFolder("bus")
        Dim serial As String = Pair(folder, "serial")
        Dim usb As String = Pair(folder, "usb")
        Pair(folder, "quiet")
        Environment.SetEnvironmentVariable("OPENNETCF_COM" & DevicePort, serial & "-host")
        Environment.SetEnvironmentVariable("OPENNETCF_COM" & QuietPort, Path.Combine(folder, "quiet-host"))
        Environment.SetEnvironmentVariable("WINUSBNET_DEVICE", usb & "-host")
        Devices.Output = TextWriter.Synchronized(Printed)
        Devices.Attach(serial & "-device")
        Devices.Attach(usb & "-device")
    End Sub

    ''' <summary>Starts a socat pty pair &lt;name&gt;-host / &lt;name&gt;-device in the folder.</summary>
    Private Function Pair(ByVal folder As String, ByVal name As String) As String
        Dim link As String = Path.Combine(folder, name)
        Dim socat As Process = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0}-host pty,raw,echo=0,link={0}-device", link)) With {.UseShellExecute = False})
        _Socats.Add(socat)
        If Not TestEnvironment.WaitFor(Function() File.Exists(link & "-host") AndAlso File.Exists(link & "-device")) Then Throw New IOException("socat made no pty pair")
        Return link
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Devices.Stop()
        For Each socat As Process In _Socats
            If Not socat.HasExited Then socat.Kill()
            socat.WaitForExit(2000)
        Next
    End Sub
End Class

<CollectionDefinition("Bus")>
Public Class BusCollection
    Implements ICollectionFixture(Of Bus)
End Class
