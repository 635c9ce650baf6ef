' Reports and logs errors. Each ReportError overload first appends a log entry through
' WriteToFile, then shows a message box for Minor, Major and Critical, with the level in the box
' title. WriteToFile builds the text, reads the ErrorDirectory setting from the shared settings
' manager and places the file under that directory. It then hands the text to a CWriteToFile
' object, which writes it on a background thread. The reporting members are Shared, so callers
' need no instance. GetInstance only keeps a single object, whose constructor loads the settings
' manager early.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.IO

Public Class CErrorManager
    ''' <summary>
    ''' Single instance, created lazily by GetInstance while _mu is held.
    ''' </summary>
    Private Shared _ErrorManager As CErrorManager
    Private Shared _mu As New Mutex
    Private Shared _SettingsMan As CSettingsManager 'get a single instance of the settings manager

    Public Enum ErrorLevels
        Minor = 0
        Major = 1
        Critical = 2
        ' The two levels below are only logged; ReportError shows no message box for them.
        NoInform = 3
        Debug = 4
    End Enum
    ''' <summary>
    ''' Private, so instances come only from GetInstance.
    ''' </summary>
    Private Sub New()
        _SettingsMan = CSettingsManager.GetInstance
    End Sub

    ''' <summary>
    ''' The mutex covers both the null check and the creation, so two threads calling at once still
    ''' get the same object. The Finally releases it even if the constructor throws, which leaves
    ''' the field Nothing for the next call to try again.
    ''' </summary>
    Public Shared Function GetInstance() As CErrorManager
        _mu.WaitOne()
        Try
            If _ErrorManager Is Nothing Then
                _ErrorManager = New CErrorManager()
            End If
        Finally
            _mu.ReleaseMutex()
        End Try
        Return _ErrorManager
    End Function
    ''' <summary>
    ''' The log line joins the level name and the message with a colon, so Major and "Disk full"
    ''' give "Major:Disk full". It is written before any box appears, so the entry exists while the
    ''' box waits for the user.
    ''' </summary>
    Public Shared Sub ReportError(ByVal errorLevel As ErrorLevels, ByVal ErrorMessage As String)
        WriteToFile(errorLevel.ToString & ":" & ErrorMessage)
        Select Case errorLevel
            Case ErrorLevels.Major
                ' ServiceNotification shows the box on the active desktop even when the caller
                ' runs as a service.
                MessageBox.Show(ErrorMessage, "Major Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Minor
                MessageBox.Show(ErrorMessage, "Minor Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Critical
                MessageBox.Show(ErrorMessage, "Critical Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
        End Select
    End Sub
    ''' <summary>
    ''' Only the exception details go to the log. ErrorMessage appears only in the box, above the
    ''' exception message, with the throwing method's name in the title.
    ''' </summary>
    Public Shared Sub ReportError(ByVal Ex As Exception, ByVal errorLevel As ErrorLevels, ByVal ErrorMessage As String)
        WriteToFile(Ex)
        Select Case errorLevel
            Case ErrorLevels.Major
                MessageBox.Show(ErrorMessage & vbCrLf & Ex.Message, "Major Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Minor
                MessageBox.Show(ErrorMessage & vbCrLf & Ex.Message, "Minor Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Critical
                MessageBox.Show(ErrorMessage & vbCrLf & Ex.Message, "Critical Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
        End Select
    End Sub
    ''' <summary>
    ''' Same as the overload above, but the box text is only the exception message.
    ''' </summary>
    Public Shared Sub ReportError(ByVal Ex As Exception, ByVal errorLevel As ErrorLevels)
        WriteToFile(Ex)
        Select Case errorLevel
            Case ErrorLevels.Major
                MessageBox.Show(Ex.Message, "Major Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Minor
                MessageBox.Show(Ex.Message, "Minor Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            Case ErrorLevels.Critical
                MessageBox.Show(Ex.Message, "Critical Error - " & Ex.TargetSite.Name, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
        End Select
    End Sub
    ''' <summary>
    ''' Puts the caller's message before the exception's message, throwing method and stack trace,
    ''' one per line, then writes through the string overload.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal Message As String, ByVal ex As System.Exception, Optional ByVal File_Name As String = "c:\DebuggingOutput.txt")
        Call WriteToFile(Message & vbCrLf & ex.Message & vbCrLf & ex.TargetSite.ToString & vbCrLf & ex.StackTrace, File_Name)
    End Sub
    Public Shared Sub WriteToFile(ByVal ex As System.Exception, Optional ByVal File_Name As String = "c:\DebuggingOutput.txt")
        Call WriteToFile(ex.Message & vbCrLf & ex.TargetSite.ToString & vbCrLf & ex.StackTrace, File_Name)
    End Sub
    ''' <summary>
    ''' The other overloads end here. This returns once the writer object is created, so the text
    ''' reaches the file later, on another thread.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal strToWrite As String, Optional ByVal File_Name As String = "c:\DebuggingOutput.txt")

        ' The field stays Nothing until the constructor runs, so this lets the Shared methods log
        ' even if GetInstance was never called.
        If _SettingsMan Is Nothing Then
            _SettingsMan = CSettingsManager.GetInstance
        End If
        ' An unset ErrorDirectory reads as an empty string, and the read also stores that empty
        ' value in the registry.
        Dim strDirectory As String = CType(_SettingsMan.GetSetting(CSettingsManager.SettingTypes.ErrorDirectory, ""), String)
        Dim strFile As String = File_Name


        Dim y As CWriteToFile
        ' A leading C: drive and any leading backslashes are removed, so "c:\DebuggingOutput.txt"
        ' becomes "DebuggingOutput.txt" under ErrorDirectory. If ErrorDirectory is empty,
        ' Path.Combine returns the bare name, which resolves against the current directory.
        If strFile.StartsWith("c:", StringComparison.OrdinalIgnoreCase) Then strFile = strFile.Substring(2)
        File_Name = System.IO.Path.Combine(strDirectory, strFile.TrimStart("\"c))
        ' The constructor starts the write thread itself, so y needs nothing more.
        y = New CWriteToFile(strToWrite, File_Name)
    End Sub
End Class
