Imports System.IO
Imports Singletons

''' <summary>
''' Example for 009 Singletons: saves the setting named on the command line, reads it back, logs a
''' line through CErrorManager and says whether another instance of this program is running.
''' Usage: SingletonsExample [SettingName] [value]   (SettingName is a CSettingsManager.SettingTypes name)
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim settingName As String = If(args.Length > 0, args(0), "CommPort")
        Dim value As String = If(args.Length > 1, args(1), "COM 1")
        Dim setting As Integer = VariousFunctions.StringToEnum(GetType(CSettingsManager.SettingTypes), settingName)
        If setting = -100000 Then
            Console.WriteLine("Unknown setting " & settingName & "; one of: " & String.Join(", ", [Enum].GetNames(GetType(CSettingsManager.SettingTypes))))
            Return 1
        End If
        Dim settings As CSettingsManager = CSettingsManager.GetInstance
        settings.SaveSetting(CType(setting, CSettingsManager.SettingTypes), value)
        Console.WriteLine("Saved {0} = {1}; read back: {2}", settingName, value, settings.GetSetting(CType(setting, CSettingsManager.SettingTypes)))

        Dim logFile As String = Path.GetFullPath(Path.Combine(CStr(settings.GetSetting(CSettingsManager.SettingTypes.ErrorDirectory, "")), "DebuggingOutput.txt"))
        Dim line As String = "SingletonsExample saved " & settingName
        CErrorManager.WriteToFile(line)
        ' The line is written on a background thread: give it a moment before the program ends.
        For i As Integer = 1 To 50
            If File.Exists(logFile) AndAlso File.ReadAllText(logFile).Contains(line) Then Exit For
            Threading.Thread.Sleep(40)
        Next
        Console.WriteLine("Logged to " & logFile)
        Console.WriteLine("Another instance running: " & CSingleInstanceRunning.CheckDuplicateRunning())
        Return 0
    End Function
End Module
