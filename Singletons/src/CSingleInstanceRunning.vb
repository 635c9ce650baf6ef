Imports System.Diagnostics
Imports System.IO

Public Class CSingleInstanceRunning

    ''' <summary>
    ''' Checks for duplicate processes of the current application.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function CheckDuplicateRunning() As Boolean
        Dim app As String
        Using current As Process = Process.GetCurrentProcess
            app = Path.GetFileNameWithoutExtension(current.MainModule.ModuleName)
        End Using
        Dim processes() As Process = Process.GetProcessesByName(app)
        For Each p As Process In processes
            p.Dispose()
        Next
        ' Find another running process of this application
        If processes.Length > 1 Then
            Return True
        End If
        Return False
    End Function

End Class
