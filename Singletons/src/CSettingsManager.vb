' Holds application settings. A few are fixed in the constructor, two controller version numbers
' live only in memory, and the rest are read from and written to subkeys under HKEY_LOCAL_MACHINE.
' GetSetting and SaveSetting map each SettingTypes member to a section and value name. Both go
' through the Shared GetRegistrySetting and SaveRegistrySetting helpers, which open or create the
' subkey on every call. GetInstance hands out one shared object guarded by a mutex, and the
' registry helpers can also be called without an instance.
Imports Microsoft.Win32
Imports System.Threading


Public Class CSettingsManager
    ''' <summary>
    ''' GetSetting handles every member here. SaveSetting ignores some, such as DateFormat, HostURI,
    ''' ReaderPanelWidth and TakeUpReader, so those cannot be changed through this class.
    ''' </summary>
    Public Enum SettingTypes
        DateFormat
        EmployeePictureLocation
        CommPort

        DatabaseType
        AutoSelectLimitedUses
        AutoSelectAPB
        ContentionResolution
        HostURI_Server
        HostURI_Port
        HostURI
        ReaderPanelWidth
        ReaderPanelHeight
        TakeUpReader
        DatabaseLocation
        DatabaseServer
        DatabaseCreated
        StartTagObjectsInBackgroundThread
        SendSuspendInfoToController
        ServiceApplicationDirectory
        RaldaTixApplicationDirectory
        ErrorDirectory
        ControllerAttachesToPC
        TimedTagsFailToOpen
        SyncSystemSettingsToController
        ControllerMajorVersion
        ControllerProductCode
        ControllerEEPROMVersion
        ServerManagerType
        UsesEmbeddedFirebirdServer
    End Enum
    Public Enum ContentionResolutionEnum
        RaldaTix_Wins = 0
        Controller_Wins = 1
    End Enum
    Private Shared _SettingsManager As CSettingsManager


    Private setContentionResolution As ContentionResolutionEnum = ContentionResolutionEnum.RaldaTix_Wins
    Private setEmployeePictureLocation As String
    Private setDateFormat As String
    Private setDefaultTakeOnReader As Integer
    Private setAutoSelectLimitedUses As Boolean 'whether the Database should automatically put a user in limited uses
    Private setAutoSelectAPB As Boolean 'whether the database should automatically put a user in APB
    ''' <summary>
    ''' Only SaveSetting sets these and only GetSetting returns them, so they start at 0 and are
    ''' lost when the process ends.
    ''' </summary>
    Private _ControllerEEPROMVersion As Integer
    Private _ControllerMajorVersion As Integer
    ''' <summary>
    ''' Runs once, inside GetInstance while the mutex is held.
    ''' </summary>
    Private Sub New()
        ' Read from the registry only at creation. With no directory stored the result is just
        ' "\Photos", and later changes to that directory do not update it.
        setEmployeePictureLocation = GetSetting(SettingTypes.RaldaTixApplicationDirectory) & "\Photos"
        ' In a .NET format string "\\" gives a literal backslash, so the date prints as year,
        ' month and day separated by single backslashes, then the 24-hour time.
        setDateFormat = "yyyy\\MM\\dd HH:mm:ss"
        setDefaultTakeOnReader = 254
        ' These two flags have no setter, so GetSetting always returns True for AutoSelectAPB and
        ' False for AutoSelectLimitedUses.
        setAutoSelectAPB = True
        setAutoSelectLimitedUses = False
    End Sub

    Private Const RegLocation As String = "SOFTWARE\\VelneVel\\"
    Private Shared _mu As New Mutex 'a Mutex that prevents more than one thread from accessing the internals of the Singleton at a time.
    Public Shared Function GetInstance() As CSettingsManager
        'wait for the mutex to become available, then grab it
        _mu.WaitOne()
        Try
            ' Creating the object reads the registry through the constructor, so the first caller
            ' holds the mutex while that read runs.
            If _SettingsManager Is Nothing Then
                _SettingsManager = New CSettingsManager()
            End If
        Finally
            'Release the mutex when the work completes
            _mu.ReleaseMutex()
        End Try
        Return _SettingsManager
    End Function

    ''' <summary>
    ''' Opens the key writable and creates it if absent, so even reads need write access to HKLM. An
    ''' empty program name selects the RaldaTix subkey.
    ''' </summary>
    Public Shared Function GetRegistrySetting(ByVal strSection As String, ByVal strKey As String, Optional ByVal strDefault As String = "", Optional ByVal strProgramName As String = "") As String
        ' Opens the section's subkey under the program's path, creating it when absent, and
        ' returns the named value as a string, or strDefault when no value is stored.
        Dim rkAppCategory As RegistryKey
        Dim strCustReg, strRegLocation, strReturn As String


        'get the registry key for the application
        If strProgramName = "" Then
            strRegLocation = "SOFTWARE\\VelneVel\\RaldaTix\\"
        Else
            ' Any other program name selects a sibling subkey under the same parent path.
            strRegLocation = RegLocation & strProgramName & "\\"
        End If
        ' True asks for write access, which the write-back of a missing value below needs.
        rkAppCategory = Registry.LocalMachine.OpenSubKey(strRegLocation & strSection, True)
        'create the key if it doesn't exist
        If rkAppCategory Is Nothing Then
            rkAppCategory = Registry.LocalMachine.CreateSubKey(strRegLocation & strSection)
        End If

        ' If no key is obtained, strReturn is never assigned and Nothing is returned.
        If Not (rkAppCategory Is Nothing) Then
            ' A stored number is converted to its text by CType. When the result equals the
            ' default, the default is written back, so the first read of HostURIPort with no
            ' stored value stores "8000", and a stored value equal to the default is rewritten
            ' unchanged.
            strReturn = CType(rkAppCategory.GetValue(strKey, strDefault), String)
            'since we are here, update the reg key
            If strReturn = strDefault Then rkAppCategory.SetValue(strKey, strDefault)
            'and finally, do some cleanup
            rkAppCategory.Close()
        End If
        'well, finally, return the string
        Return strReturn
    End Function
    ''' <summary>
    ''' Same key lookup as GetRegistrySetting, but it always writes strValue as a string, replacing
    ''' any existing value.
    ''' </summary>
    Public Shared Sub SaveRegistrySetting(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, Optional ByVal strProgramName As String = "")
        Dim rkAppCategory As RegistryKey
        Dim strRegLocation As String

        'get the registry key for the application

        If strProgramName = "" Then
            strRegLocation = "SOFTWARE\\VelneVel\\RaldaTix\\"
        Else
            strRegLocation = RegLocation & strProgramName & "\\"
        End If
        rkAppCategory = Registry.LocalMachine.OpenSubKey(strRegLocation & strSection, True)
        'create the key if it doesn't exist
        If rkAppCategory Is Nothing Then
            rkAppCategory = Registry.LocalMachine.CreateSubKey(strRegLocation & strSection)
        End If

        If Not (rkAppCategory Is Nothing) Then
            rkAppCategory.SetValue(strKey, strValue)
            'and finally, do some cleanup
            rkAppCategory.Close()
        End If
    End Sub

    ''' <summary>
    ''' The returned Object's type depends on the setting: strings for registry text, Booleans for
    ''' the fixed flags and the values passed through Convert.ToBoolean, and Integers for the
    ''' controller versions. DefaultValue matters only in the cases that pass it on; the others use
    ''' fixed defaults.
    ''' </summary>
    Public Function GetSetting(ByVal mySetting As SettingTypes, Optional ByVal DefaultValue As String = "") As Object
        Select Case mySetting
            Case SettingTypes.DateFormat
                Return setDateFormat
            Case SettingTypes.EmployeePictureLocation
                Return setEmployeePictureLocation
            Case SettingTypes.CommPort
                ' DefaultValue is used only when nothing is stored, and it is saved at that point,
                ' so the first caller's default becomes the stored value for later calls.
                Return CSettingsManager.GetRegistrySetting("Settings", "CommPort", DefaultValue)
            Case SettingTypes.DatabaseType ' need to add a default value for the database type for older applicatin upgrades
                ' A missing DatabaseType gets this fixed default and it is saved, whatever
                ' DefaultValue the caller passes.
                Return CSettingsManager.GetRegistrySetting("Database", "DatabaseType", "FireBird")
            Case SettingTypes.AutoSelectAPB
                Return setAutoSelectAPB
            Case SettingTypes.AutoSelectLimitedUses
                Return setAutoSelectLimitedUses
            Case SettingTypes.ContentionResolution
                ' The enum default converts to "0", so callers get the text "0" or whatever is
                ' stored, not a ContentionResolutionEnum value.
                Return CSettingsManager.GetRegistrySetting("Settings", "ContentionResolution", ContentionResolutionEnum.RaldaTix_Wins)
            Case SettingTypes.HostURI
                Return "tcp://" & Me.GetSetting(Singletons.CSettingsManager.SettingTypes.HostURI_Server) & ":" & Me.GetSetting(Singletons.CSettingsManager.SettingTypes.HostURI_Port) & "/TandA"
            Case SettingTypes.HostURI_Port
                Return CSettingsManager.GetRegistrySetting("Settings", "HostURIPort", "8000")

            Case SettingTypes.HostURI_Server
                Return CSettingsManager.GetRegistrySetting("Settings", "HostURIServer")
            Case SettingTypes.ReaderPanelHeight
                ' The numeric defaults 120, 110 and -1 are passed as text, so callers receive
                ' strings such as "120" and must convert them.
                Return CSettingsManager.GetRegistrySetting("ReaderPanel", "Height", 120)
            Case SettingTypes.ReaderPanelWidth
                Return CSettingsManager.GetRegistrySetting("ReaderPanel", "Width", 110)
            Case SettingTypes.TakeUpReader
                Return CSettingsManager.GetRegistrySetting("Settings", "TakeupReader", -1)

            Case SettingTypes.DatabaseLocation
                Return CSettingsManager.GetRegistrySetting("Database", "DB_Name")
            Case SettingTypes.DatabaseServer
                Return CSettingsManager.GetRegistrySetting("Database", "DB_Server")
            Case SettingTypes.DatabaseCreated
                Return CSettingsManager.GetRegistrySetting("Database", "Created", DefaultValue)
            Case SettingTypes.StartTagObjectsInBackgroundThread
                ' Convert.ToBoolean accepts "True" or "False" in any case and throws
                ' FormatException for other stored text, such as "1".
                Return Convert.ToBoolean(CSettingsManager.GetRegistrySetting("Settings", "StartTagObjectsInBackgroundThread", "True"))
            Case SettingTypes.SendSuspendInfoToController
                Return Convert.ToBoolean(CSettingsManager.GetRegistrySetting("Settings", "SendSuspendInfoToController", "False"))
            Case SettingTypes.ServiceApplicationDirectory
                Return CSettingsManager.GetRegistrySetting("Settings", "ServiceApplicationDirectory", DefaultValue)
            Case SettingTypes.RaldaTixApplicationDirectory
                Return CSettingsManager.GetRegistrySetting("Settings", "RaldaTixApplicationDirectory", DefaultValue)
            Case SettingTypes.ErrorDirectory
                Return CSettingsManager.GetRegistrySetting("Settings", "ErrorDirectory", DefaultValue)
            Case SettingTypes.ControllerAttachesToPC
                ' CType(True, String) gives "True", so a missing value is stored as "True" and
                ' read back as True.
                Return Convert.ToBoolean(CSettingsManager.GetRegistrySetting("Settings", "Controller Attaches To PC", CType(True, String)))
            Case SettingTypes.TimedTagsFailToOpen
                Return Convert.ToBoolean(CSettingsManager.GetRegistrySetting("Settings", "Timed Tags Fail To Open", CType(True, String)))
            Case SettingTypes.SyncSystemSettingsToController
                Return Convert.ToBoolean(CSettingsManager.GetRegistrySetting("Settings", "Sync Settings To Controller", CType(False, String)))
            Case SettingTypes.ControllerMajorVersion
                Return _ControllerMajorVersion
            Case SettingTypes.ControllerEEPROMVersion
                Return _ControllerEEPROMVersion
            Case SettingTypes.ControllerProductCode
                Return CSettingsManager.GetRegistrySetting("Settings", "Controller Product Code", DefaultValue)
            Case SettingTypes.ServerManagerType
                Return CSettingsManager.GetRegistrySetting("Settings", "Server Manager Type", DefaultValue)
            Case SettingTypes.UsesEmbeddedFirebirdServer
                ' Unlike the other flags, this one is returned as the string "False" or the stored
                ' text, not as a Boolean.
                Return CSettingsManager.GetRegistrySetting("Database", "Uses Embedded Server", Boolean.FalseString)
        End Select
    End Function
    ''' <summary>
    ''' Writes to the same section and value names that GetSetting reads. Settings with no Case here
    ''' are ignored without error.
    ''' </summary>
    Public Sub SaveSetting(ByVal mySetting As SettingTypes, ByVal strValue As String)
        Select Case mySetting
            Case SettingTypes.ContentionResolution
                CSettingsManager.SaveRegistrySetting("Settings", "ContentionResolution", strValue)
            Case SettingTypes.CommPort
                CSettingsManager.SaveRegistrySetting("Settings", "CommPort", strValue)
            Case SettingTypes.HostURI_Port
                CSettingsManager.SaveRegistrySetting("Settings", "HostURIPort", strValue)
            Case SettingTypes.HostURI_Server
                CSettingsManager.SaveRegistrySetting("Settings", "HostURIServer", strValue)
            Case SettingTypes.DatabaseServer
                CSettingsManager.SaveRegistrySetting("Database", "DB_Server", strValue)
            Case SettingTypes.DatabaseLocation
                CSettingsManager.SaveRegistrySetting("Database", "DB_Name", strValue)
            Case SettingTypes.DatabaseType
                CSettingsManager.SaveRegistrySetting("Database", "DatabaseType", strValue)
            Case SettingTypes.DatabaseCreated
                CSettingsManager.SaveRegistrySetting("Database", "Created", strValue)
            Case SettingTypes.ServiceApplicationDirectory
                CSettingsManager.SaveRegistrySetting("Settings", "ServiceApplicationDirectory", strValue)
            Case SettingTypes.RaldaTixApplicationDirectory
                CSettingsManager.SaveRegistrySetting("Settings", "RaldaTixApplicationDirectory", strValue)

            Case SettingTypes.ErrorDirectory
                CSettingsManager.SaveRegistrySetting("Settings", "ErrorDirectory", strValue)
            Case SettingTypes.ControllerAttachesToPC
                CSettingsManager.SaveRegistrySetting("Settings", "Controller Attaches To PC", strValue)
            Case SettingTypes.TimedTagsFailToOpen
                CSettingsManager.SaveRegistrySetting("Settings", "Timed Tags Fail To Open", strValue)
            Case SettingTypes.SyncSystemSettingsToController
                CSettingsManager.SaveRegistrySetting("Settings", "Sync Settings To Controller", strValue)
            Case SettingTypes.ControllerMajorVersion
                ' CInt rounds decimal text, so "3.6" gives 4, and it throws InvalidCastException
                ' for text such as "v3".
                _ControllerMajorVersion = CInt(strValue)
            Case SettingTypes.ControllerEEPROMVersion
                _ControllerEEPROMVersion = CInt(strValue)
            Case SettingTypes.ControllerProductCode
                CSettingsManager.SaveRegistrySetting("Settings", "Controller Product Code", strValue)
            Case SettingTypes.ServerManagerType
                CSettingsManager.SaveRegistrySetting("Settings", "Server Manager Type", strValue)
            Case SettingTypes.UsesEmbeddedFirebirdServer
                CSettingsManager.SaveRegistrySetting("Database", "Uses Embedded Server", strValue)
        End Select
    End Sub
End Class
