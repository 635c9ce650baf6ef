Imports System.Diagnostics
Imports System.IO

Public Class CSingleInstanceRunning

    ''' <summary>
    ''' Checks for duplicate processes of the current application.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function CheckDuplicateRunning() As Boolean
        Dim app As String = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess.MainModule.ModuleName)
        Dim processes() As Process = Process.GetProcessesByName(app)
        ' Find another running process of this application
        If processes.Length > 1 Then
            Return True
        End If
        Return False
    End Function

End Class
