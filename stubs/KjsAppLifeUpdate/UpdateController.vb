' Stand-in for the update-check library Kjs.AppLife.Update: the update controller. It reads the
' update description at UpdateLocation (an http URL or a folder), through the proxy settings,
' compares its version with the running program's, and fetches the package it names.
' The update description is a text file named update.txt at the location, of Name=value lines:
'     Version=2.0.0.0
'     Package=Setup-2.0.zip
' Package is the package's file name, relative to the location.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Threading

Namespace Controller
    Public Class UpdateController
        Inherits Component

        Private Const DescriptionFile As String = "update.txt"

        ' Completion is raised on the thread that made the controller, through this control's
        ' messages, whichever thread starts the check.
        Private ReadOnly _Invoker As New Control
        ' 1 from the start of a check until its completion handlers return; a check asked for
        ' meanwhile is not started.
        Private _Checking As Integer

        Public Event CheckForUpdateCompleted As EventHandler(Of CheckForUpdateCompletedEventArgs)

        Public Sub New()
            _Invoker.CreateControl()
        End Sub

        ''' <summary>An http URL or a folder holding update.txt and the packages.</summary>
        Public Property UpdateLocation As String
        ''' <summary>Use the system's proxy; else ProxyAddress, or none when it is Nothing.</summary>
        Public Property AutoDetectProxy As Boolean = True
        Public Property ProxyAddress As Uri
        Public Property BypassProxyOnLocal As Boolean
        Public Property ProxyUseDefaultCredentials As Boolean
        Public Property ProxyDomain As String
        Public Property ProxyUserName As String
        Public Property ProxyPassword As String

        ''' <summary>
        ''' Checks on a worker thread; CheckForUpdateCompleted gives Result True when the location
        ''' holds a newer version, or the Error (a DownloadException when it can't be read).
        ''' </summary>
        Public Sub CheckForUpdateAsync()
            If Interlocked.Exchange(_Checking, 1) = 0 Then ThreadPool.QueueUserWorkItem(AddressOf Check)
        End Sub

        Private Sub Check(ByVal state As Object)
            Dim args As CheckForUpdateCompletedEventArgs
            Try
                Dim found As New Version(ReadDescription()("Version"))
                args = New CheckForUpdateCompletedEventArgs(found > RunningVersion(), Nothing)
            Catch ex As Exception
                args = New CheckForUpdateCompletedEventArgs(False, ex)
            End Try
            _Invoker.BeginInvoke(New Action(Sub()
                                                Try
                                                    RaiseEvent CheckForUpdateCompleted(Me, args)
                                                Finally
                                                    _Checking = 0
                                                End Try
                                            End Sub))
        End Sub

        ''' <summary>
        ''' Fetches the package named at the location into Updates\&lt;version&gt; in the temp folder
        ''' and says where. When it can't, the DownloadException comes wrapped in a
        ''' TargetInvocationException, as the callers' handlers expect.
        ''' </summary>
        Public Sub UpdateInteractive()
            Dim description As Dictionary(Of String, String)
            Dim target As String
            Try
                description = ReadDescription()
                Dim folder As String = Path.Combine(Path.GetTempPath(), "Updates", description("Version"))
                Directory.CreateDirectory(folder)
                target = Path.Combine(folder, Path.GetFileName(description("Package")))
                Fetch(description("Package"), Sub(client, address) client.DownloadFile(address, target))
            Catch ex As Exception
                Throw New Reflection.TargetInvocationException(ex)
            End Try
            MessageBox.Show("Version " & description("Version") & " was downloaded to " & target & ".", "Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Private Function ReadDescription() As Dictionary(Of String, String)
            Dim text As String = Nothing
            Fetch(DescriptionFile, Sub(client, address) text = client.DownloadString(address))
            Dim description As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In text.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts As String() = line.Split(New Char() {"="c}, 2)
                If parts.Length = 2 Then description(parts(0).Trim) = parts(1).Trim
            Next
            Return description
        End Function

        Private Sub Fetch(ByVal name As String, ByVal action As Action(Of WebClient, Uri))
            Try
                Using client As New WebClient With {.Proxy = Proxy()}
                    action(client, Address(name))
                End Using
            Catch ex As Exception
                Throw New DownloadException(name & " could not be fetched from " & UpdateLocation & ": " & ex.Message, ex)
            End Try
        End Sub

        Private Function Address(ByVal name As String) As Uri
            Dim location As Uri = Nothing
            If Uri.TryCreate(UpdateLocation, UriKind.Absolute, location) AndAlso Not location.IsFile Then
                Return New Uri(UpdateLocation.TrimEnd("/"c) & "/" & name)
            End If
            Return New Uri(Path.Combine(Path.GetFullPath(If(location Is Nothing, UpdateLocation, location.LocalPath)), name))
        End Function

        Private Function Proxy() As IWebProxy
            If AutoDetectProxy Then Return WebRequest.GetSystemWebProxy()
            If ProxyAddress Is Nothing Then Return Nothing
            Dim webProxy As New WebProxy(ProxyAddress, BypassProxyOnLocal)
            If ProxyUseDefaultCredentials Then
                webProxy.UseDefaultCredentials = True
            ElseIf Not String.IsNullOrEmpty(ProxyUserName) Then
                webProxy.Credentials = New NetworkCredential(ProxyUserName, ProxyPassword, ProxyDomain)
            End If
            Return webProxy
        End Function

        Private Function RunningVersion() As Version
            Return If(Reflection.Assembly.GetEntryAssembly(), Me.GetType.Assembly).GetName.Version
        End Function
    End Class
End Namespace
