Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Declares two user32 window functions and finds another process running under the same name.
''' GetRunningInstance returns a Process whose window handle can be passed to ShowWindow and
''' SetForegroundWindow.
''' </summary>
Public NotInheritable Class Win32Helper

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Public Shared Function SetForegroundWindow(ByVal handle As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Public Shared Function ShowWindow(ByVal handle As IntPtr, ByVal nCmd As Int32) As Boolean
    End Function

    Public Shared Function GetRunningInstance(Optional ByVal processName As String = "") As Process
        ' An empty name means the current executable's name without extension, e.g. "App.exe"
        ' gives "App".
        If processName = "" Then
            processName = _
                Path.GetFileNameWithoutExtension( _
                    Process.GetCurrentProcess.MainModule.ModuleName _
                    )
        End If

        Dim duplicates() As Process = Process.GetProcessesByName(processName)

        ' Returns the first match whose Id differs from the current process; with one instance
        ' only the current process matches and Nothing is returned.
        For Each aProcess As Process In duplicates
            If (Not _
                aProcess.Id = Process.GetCurrentProcess.Id _
                ) Then
                Return aProcess
            End If
        Next

        ' No running instance found
        Return Nothing
    End Function

End Class
