Imports System.IO
Imports System.Net

''' <summary>Test helper: serves the files of a folder at Url (http on 127.0.0.1) while it lives.</summary>
Public NotInheritable Class FolderServer
    Implements IDisposable
    ''' <summary>
    ''' Dispose closes the listener; the GetContext call that is blocked then throws, the empty
    ''' Catch swallows it, and IsListening ends the serving loop.
    ''' </summary>
    Private ReadOnly _Listener As New HttpListener
    Public ReadOnly Url As String

    Public Sub New(ByVal folder As String, Optional ByVal urlPath As String = "/")
        ' HttpListener prefixes must end with "/", so urlPath must end with "/" too. The port is
        ' only known to be free at the moment FreePort probed it.
        Url = "http://127.0.0.1:" & FreePort() & urlPath
        _Listener.Prefixes.Add(Url)
        _Listener.Start()
        Dim serve As New Threading.Thread(
            Sub()
                While _Listener.IsListening
                    Try
                        Dim context As HttpListenerContext = _Listener.GetContext()
                        ' The prefix is cut from the request path and the rest is unescaped. With
                        ' urlPath "/", a request for "/DoorReader/Versions.xml" reads
                        ' DoorReader/Versions.xml inside folder.
                        Dim file As String = Path.Combine(folder, Uri.UnescapeDataString(context.Request.Url.AbsolutePath.Substring(urlPath.Length)))
                        If IO.File.Exists(file) Then
                            Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                        Else
                            context.Response.StatusCode = 404
                        End If
                        context.Response.Close()
                    Catch ex As Exception
                    End Try
                End While
            End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub

    ''' <summary>A port nothing listens on now.</summary>
    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose an unused loopback port, which is read back before the
        ' probe stops.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub
End Class
