' Models the controller head of the access-control system as a CReader subclass that adds a second
' door channel, a second relay, relay-to-channel links, door selections and a display brightness
' setting. Each setting lives in a thread-safe wrapper field declared WithEvents, and one property
' per field guards against a missing wrapper. Where bounds are defined, the property also drops
' out-of-range values without raising an error. Values come in from a record set row, from
' deserialization, from another controller through UpdateReaderSettings, or from a head status
' reply in ChangeAndCheckSettings, and they go out through GetObjectData and the readers table
' writer. Sync events raised by the configuration wrappers set the inherited sync-to-controller
' and sync-to-database flags, and WriteInfoToReadersTable clears the database flag after a save.
Imports Objects.Commands
Imports DatabaseManager
Imports System.Math
Imports System
Imports System.Runtime.Serialization
Imports ADODB.LockTypeEnum
Imports ADODB.CursorTypeEnum
Imports Singletons
Imports Singletons.CErrorManager

''' <summary>
''' Serializable through a custom constructor and GetObjectData pair, so the key strings must match
''' on both sides. A key that the constructor reads but GetObjectData never writes makes
''' SerializationInfo.GetValue throw during deserialization.
''' </summary>
<Serializable()> Public Class CController : Inherits CReader

#Region " Constants "

	''' <summary>
	''' The hardware database maps have the controller reader address as 0
	''' </summary>
	Public Const ControllerAddress As Integer = 0

	''' <summary>
	''' Fallback name returned by ReaderName while no name wrapper exists. The constructor and
	''' DefaultReader also write it over any inherited name.
	''' </summary>
	Protected Const DefaultName As String = "Controller"

	Public Const EraseEEPROMByte As Byte = 154

	Public Const EraseEEPROMByteAddress As Integer = 1021

#End Region

#Region " Serialization "

	''' <summary>
	''' Runs the base deserialization first, then rebuilds every controller wrapper from the stored
	''' keys. Field initializers have already created default wrappers by this point, so these
	''' assignments replace them. Because the fields are WithEvents, each assignment also moves the
	''' Handles wiring of subSyncToController and subSyncToDatabase onto the new wrapper.
	''' </summary>
	Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.New(info, context)

		' GetValue converts the stored value to the requested type, and the cast then unboxes it
		' for the wrapper constructor.
		_AreaFromIDDoor2 = New CThreadSafeInteger(CInt(info.GetValue("AreaFromIDDoor2", GetType(Integer))))
		_AreaToIDDoor2 = New CThreadSafeInteger(CInt(info.GetValue("AreaToIDDoor2", GetType(Integer))))
		_Relay2Time = New CThreadSafeByte(CByte(info.GetValue("Relay2Time", GetType(Byte))))
		_Door2HoldOffTime = New CThreadSafeByte(CByte(info.GetValue("Door2HoldOffTime", GetType(Byte))))
		_Door2OpenAllowedTime = New CThreadSafeByte(CByte(info.GetValue("Door2OpenAllowedTime", GetType(Byte))))
		_Door2OpenPreWarnTime = New CThreadSafeByte(CByte(info.GetValue("Door2OpenPreWarnTime", GetType(Byte))))
		_Door2OpenAlarmTime = New CThreadSafeByte(CByte(info.GetValue("Door2OpenAlarmTime", GetType(Byte))))
		_Door2ForcedAlarmTime = New CThreadSafeByte(CByte(info.GetValue("Door2ForcedAlarmTime", GetType(Byte))))
		' Door selection bytes go straight into new wrappers here, so deserialization bypasses the
		' Neither-to-Both range checks in the property setters.
		_ControllerDoorSenseConfig = New CThreadSafeByte(CByte(info.GetValue("ControllerDoorSenseConfig", GetType(Byte))))
		_FRXDoorSelection = New CThreadSafeByte(CByte(info.GetValue("FRXDoorSelection", GetType(Byte))))
		_FireDoorSelection = New CThreadSafeByte(CByte(info.GetValue("FireDoorSelection", GetType(Byte))))
		_OnDoor2OpenExternalAlarm = New CThreadSafeBoolean(CBool(info.GetValue("OnDoor2OpenExternalAlarm", GetType(Boolean))))
		_OnDoor2OpenLocalAlarm = New CThreadSafeBoolean(CBool(info.GetValue("OnDoor2OpenLocalAlarm", GetType(Boolean))))
		_OnDoor2ForcedExternalAlarm = New CThreadSafeBoolean(CBool(info.GetValue("OnDoor2ForcedExternalAlarm", GetType(Boolean))))
		_OnDoor2ForcedLocalAlarm = New CThreadSafeBoolean(CBool(info.GetValue("OnDoor2ForcedLocalAlarm", GetType(Boolean))))
		_Relay1LinksChannels = New CThreadSafeByte(CByte(info.GetValue("Relay1LinksChannels", GetType(Byte))))
		_Relay2LinksChannels = New CThreadSafeByte(CByte(info.GetValue("Relay2LinksChannels", GetType(Byte))))
		' Brightness is restored directly into its wrapper, so a stored value outside 20 to 100 is
		' kept as it is.
		_DisplayBrightness = New CThreadSafeByte(CByte(info.GetValue("DisplayBrightness", GetType(Byte))))
		_IsDoor2OpenAlarmActivated = New CThreadSafeBoolean(CBool(info.GetValue("IsDoor2OpenAlarmActivated", GetType(Boolean))))
		_IsDoor2OpenPreWarnAlarmActivated = New CThreadSafeBoolean(CBool(info.GetValue("IsDoor2OpenPreWarnAlarmActivated", GetType(Boolean))))
		_IsDoor2ForcedOpenAlarmActivated = New CThreadSafeBoolean(CBool(info.GetValue("IsDoor2ForcedOpenAlarmActivated", GetType(Boolean))))
		_IsDoor2Open = New CThreadSafeBoolean(CBool(info.GetValue("IsDoor2Open", GetType(Boolean))))
		_IsRelay2Activated = New CThreadSafeBoolean(CBool(info.GetValue("IsRelay2Activated", GetType(Boolean))))
		' The name is restored raw, so a stored '<null>' text stays in the field while the
		' Channel2Name property still reports 'Secondary Channel'.
		_Channel2Name = New CThreadSafeString(CStr(info.GetValue("Channel2Name", GetType(String))))
	End Sub

	''' <summary>
	''' Writes the base reader data, then one key per controller field. It reads the wrappers
	''' directly rather than through the properties, so the raw Channel2Name text and the status
	''' flags are stored exactly as held. No wrapper is null-checked here, so every one of them must
	''' exist when the object is serialized.
	''' </summary>
	Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.GetObjectData(info, context)

		info.AddValue("AreaFromIDDoor2", _AreaFromIDDoor2.GetValue)
		info.AddValue("AreaToIDDoor2", _AreaToIDDoor2.GetValue)
		info.AddValue("Relay2Time", _Relay2Time.GetValue)
		info.AddValue("Door2HoldOffTime", _Door2HoldOffTime.GetValue)
		info.AddValue("Door2OpenAllowedTime", _Door2OpenAllowedTime.GetValue)
		info.AddValue("Door2OpenPreWarnTime", _Door2OpenPreWarnTime.GetValue)
		info.AddValue("Door2OpenAlarmTime", _Door2OpenAlarmTime.GetValue)
		info.AddValue("Door2ForcedAlarmTime", _Door2ForcedAlarmTime.GetValue)
		info.AddValue("ControllerDoorSenseConfig", _ControllerDoorSenseConfig.GetValue)
		info.AddValue("FRXDoorSelection", _FRXDoorSelection.GetValue)
		info.AddValue("FireDoorSelection", _FireDoorSelection.GetValue)
		info.AddValue("OnDoor2OpenExternalAlarm", _OnDoor2OpenExternalAlarm.GetValue)
		info.AddValue("OnDoor2OpenLocalAlarm", _OnDoor2OpenLocalAlarm.GetValue)
		info.AddValue("OnDoor2ForcedExternalAlarm", _OnDoor2ForcedExternalAlarm.GetValue)
		info.AddValue("OnDoor2ForcedLocalAlarm", _OnDoor2ForcedLocalAlarm.GetValue)
		info.AddValue("Relay1LinksChannels", _Relay1LinksChannels.GetValue)
		info.AddValue("Relay2LinksChannels", _Relay2LinksChannels.GetValue)
		info.AddValue("DisplayBrightness", _DisplayBrightness.GetValue)
		info.AddValue("IsDoor2OpenAlarmActivated", _IsDoor2OpenAlarmActivated.GetValue)
		info.AddValue("IsDoor2OpenPreWarnAlarmActivated", _IsDoor2OpenPreWarnAlarmActivated.GetValue)
		info.AddValue("IsDoor2ForcedOpenAlarmActivated", _IsDoor2ForcedOpenAlarmActivated.GetValue)
		info.AddValue("IsDoor2Open", _IsDoor2Open.GetValue)
		info.AddValue("IsRelay2Activated", _IsRelay2Activated.GetValue)
		info.AddValue("Channel2Name", _Channel2Name.GetValue)
	End Sub

#End Region

#Region " Properties "

	''' <summary>
	''' Shared and fixed, so it can be read without an instance.
	''' </summary>
	Public Shared ReadOnly Property ProductCode() As String
		Get
			Return "AET"
		End Get
	End Property

#Region " Reader Name "

	''' <summary>
	''' Overrides the base name only to supply DefaultName when the base's name wrapper is missing.
	''' Setting a name while that wrapper is missing does nothing.
	''' </summary>
	Public Overrides Property ReaderName(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
		Get
			If _ReaderName IsNot Nothing Then Return _ReaderName.GetValue
			Return DefaultName
		End Get
		Set(ByVal Value As String)
			If _ReaderName IsNot Nothing Then _ReaderName.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Channel 2 Name (F2 only) "

	''' <summary>
	''' Starts as 'Secondary Channel', the same text the property falls back to, so a fresh
	''' controller reports that name either way.
	''' </summary>
	Protected WithEvents _Channel2Name As New CThreadSafeString("Secondary Channel")

	Public Property Channel2Name(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As String
		Get
			' The text '<null>' counts as no name: both it and a missing wrapper make the getter
			' return 'Secondary Channel'. Equals, UpdateReaderSettings and the table writer all go
			' through this getter, so they see the fallback text rather than '<null>'.
			If _Channel2Name IsNot Nothing AndAlso _Channel2Name.GetValue <> "<null>" Then Return _Channel2Name.GetValue
			Return "Secondary Channel"
		End Get
		Set(ByVal Value As String)
			If _Channel2Name IsNot Nothing Then _Channel2Name.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Area/Door Selection on Network Driven Interface Panel (F1 Only) "

#Region " Area From ID Door 2 "

	Protected WithEvents _AreaFromIDDoor2 As New CThreadSafeInteger

	''' <summary>
	''' Returns -1 as a no-value marker when the wrapper is missing. The setter accepts any Integer
	''' with no range check.
	''' </summary>
	Public Property AreaFromIDDoor2(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
		Get
			If _AreaFromIDDoor2 Is Nothing Then Return -1
			Return _AreaFromIDDoor2.GetValue
		End Get
		Set(ByVal Value As Integer)
			If _AreaFromIDDoor2 IsNot Nothing Then _AreaFromIDDoor2.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Area To ID Door 2 "

	Protected WithEvents _AreaToIDDoor2 As New CThreadSafeInteger

	Public Property AreaToIDDoor2(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Integer
		Get
			' Same -1 fallback as AreaFromIDDoor2 when the wrapper is missing.
			If _AreaToIDDoor2 Is Nothing Then Return -1
			Return _AreaToIDDoor2.GetValue
		End Get
		Set(ByVal Value As Integer)
			If _AreaToIDDoor2 IsNot Nothing Then _AreaToIDDoor2.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#End Region

#Region " Relay 2 Time "
#Region " Define related enums "
	''' <summary>
	''' Bounds and default for Relay2Time. LowValue and HighValue feed the setter's range test, and
	''' DefaultValue seeds the field and is applied again by DefaultReader.
	''' </summary>
	Private Enum Relay2TimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 3
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the amount of time in seconds that the controller stays
	''' in access granted mode after access has been granted once the door
	''' is opened and closed
	''' </summary>
	Protected WithEvents _Relay2Time As New CThreadSafeByte(Relay2TimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Relay2Time(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Relay2Time IsNot Nothing Then Return _Relay2Time.GetValue
			' A missing wrapper reads as 0 seconds, which is also a valid stored value, so callers
			' cannot tell the two cases apart from the result.
			Return 0
		End Get
		Set(ByVal Value As Byte)
			' The bounds span the whole Byte range, so every value passes the range test and only
			' a missing wrapper stops the write. A narrower LowValue or HighValue would make
			' out-of-range values drop silently, as DisplayBrightness does.
			If _Relay2Time IsNot Nothing AndAlso (Value >= Relay2TimeDefaults.LowValue And Value <= Relay2TimeDefaults.HighValue) Then _Relay2Time.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Hold Off Time "
#Region " Define related enums "
	''' <summary>
	''' Door 2 hold-off bounds: a default of 10 seconds and the full Byte range.
	''' </summary>
	Private Enum Door2HoldOffTimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 10
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the amount of time in seconds that the controller ignores
	''' inputs on the RTE channel after access has been granted
	''' </summary>
	Protected WithEvents _Door2HoldOffTime As New CThreadSafeByte(Door2HoldOffTimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	''' <summary>
	''' Same guarded pattern as Relay2Time: the getter returns 0 when the wrapper is missing, and
	''' any Byte is written while the wrapper exists.
	''' </summary>
	Public Property Door2HoldOffTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Door2HoldOffTime IsNot Nothing Then Return _Door2HoldOffTime.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			If _Door2HoldOffTime IsNot Nothing AndAlso (Value >= Door2HoldOffTimeDefaults.LowValue And Value <= Door2HoldOffTimeDefaults.HighValue) Then _Door2HoldOffTime.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Open Allowed Time "
#Region " Define related enums "
	''' <summary>
	''' Door 2 open-allowed bounds: a default of 10 seconds and the full Byte range.
	''' </summary>
	Private Enum Door2OpenAllowedTimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 10
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the amount of time in seconds that the controller waits
	''' for a valid door open sense to ensure the door opens according
	''' to one of the authorized unlock schedules
	''' </summary>
	Protected WithEvents _Door2OpenAllowedTime As New CThreadSafeByte(Door2OpenAllowedTimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Door2OpenAllowedTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Door2OpenAllowedTime IsNot Nothing Then Return _Door2OpenAllowedTime.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			If _Door2OpenAllowedTime IsNot Nothing AndAlso (Value >= Door2OpenAllowedTimeDefaults.LowValue And Value <= Door2OpenAllowedTimeDefaults.HighValue) Then _Door2OpenAllowedTime.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Open PreWarn Time "
#Region " Define related enums "
	''' <summary>
	''' The default pre-warn of 15 seconds is half of the 30-second open alarm default set below.
	''' </summary>
	Private Enum Door2OpenPreWarnTimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 15
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines a pre-alarm delay in seconds for the duration that an intruder
	''' has to enter the site after opening a door to prevent disassembly
	''' of readers
	''' </summary>
	Protected WithEvents _Door2OpenPreWarnTime As New CThreadSafeByte(Door2OpenPreWarnTimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Door2OpenPreWarnTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Door2OpenPreWarnTime IsNot Nothing Then Return _Door2OpenPreWarnTime.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			If _Door2OpenPreWarnTime IsNot Nothing AndAlso (Value >= Door2OpenPreWarnTimeDefaults.LowValue And Value <= Door2OpenPreWarnTimeDefaults.HighValue) Then _Door2OpenPreWarnTime.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Open Alarm Time "
#Region " Define related enums "
	''' <summary>
	''' Default of 30 seconds, which DefaultReader applies again when it builds a fresh controller.
	''' </summary>
	Private Enum Door2OpenAlarmTimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 30
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the amount of time in seconds after the door opens that the
	''' open door alarm is activated, assuming the door is open
	''' </summary>
	Protected WithEvents _Door2OpenAlarmTime As New CThreadSafeByte(Door2OpenAlarmTimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Door2OpenAlarmTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Door2OpenAlarmTime IsNot Nothing Then Return _Door2OpenAlarmTime.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			If _Door2OpenAlarmTime IsNot Nothing AndAlso (Value >= Door2OpenAlarmTimeDefaults.LowValue And Value <= Door2OpenAlarmTimeDefaults.HighValue) Then _Door2OpenAlarmTime.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Forced Alarm Time "
#Region " Define related enums "
	''' <summary>
	''' The forced alarm default is also 30 seconds, with the full Byte range allowed.
	''' </summary>
	Private Enum Door2ForcedAlarmTimeDefaults As Byte
		LowValue = 0
		HighValue = 255
		DefaultValue = 30
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the amount of time in seconds for which the door must be closed
	''' prior to signalling it is open illegally
	''' </summary>
	Protected WithEvents _Door2ForcedAlarmTime As New CThreadSafeByte(Door2ForcedAlarmTimeDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Door2ForcedAlarmTime(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _Door2ForcedAlarmTime IsNot Nothing Then Return _Door2ForcedAlarmTime.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			If _Door2ForcedAlarmTime IsNot Nothing AndAlso (Value >= Door2ForcedAlarmTimeDefaults.LowValue And Value <= Door2ForcedAlarmTimeDefaults.HighValue) Then _Door2ForcedAlarmTime.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Controller Door Sense Config "
#Region " Define related enums "
	''' <summary>
	''' These bounds use DoorSelectionEnum members, so the allowed range is the numeric span from
	''' Neither to Both. The field default is Door_1, but DefaultReader writes Neither, so a
	''' controller built there differs from one made with the plain constructor.
	''' </summary>
	Private Enum ControllerDoorSenseConfigDefaults As Byte
		LowValue = DoorSelectionEnum.Neither
		HighValue = DoorSelectionEnum.Both
		DefaultValue = DoorSelectionEnum.Door_1
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines which doors (1 or 2) require a door sense contact to stop
	''' the Infiltration Delay and Forced Alarm delays, Open alarm delay is
	''' controller configurable from 0-255 in 1 second increments, Forced
	''' and Infiltration delays are fixed low voltage values
	''' </summary>
	Protected WithEvents _ControllerDoorSenseConfig As New CThreadSafeByte(ControllerDoorSenseConfigDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property ControllerDoorSenseConfig(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Objects.CReader.DoorSelectionEnum
		Get
			' The stored byte is cast back to DoorSelectionEnum without checking that it names a
			' member. A missing wrapper yields the enum's zero value.
			If _ControllerDoorSenseConfig IsNot Nothing Then Return CType(_ControllerDoorSenseConfig.GetValue, DoorSelectionEnum)
			Return Nothing
		End Get
		Set(ByVal Value As Objects.CReader.DoorSelectionEnum)
			' The enum is compared with the bounds numerically and then narrowed to Byte for
			' storage. A value outside Neither to Both is ignored, and the previous selection
			' stays.
			If _ControllerDoorSenseConfig IsNot Nothing AndAlso (Value >= ControllerDoorSenseConfigDefaults.LowValue And Value <= ControllerDoorSenseConfigDefaults.HighValue) Then _ControllerDoorSenseConfig.SetValue(CByte(Value), ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " FRX Door Sleection "
#Region " Define related enums "
	''' <summary>
	''' The FRX door selection defaults to Door_1, both in the field and in DefaultReader.
	''' </summary>
	Private Enum FRXDoorSelectionDefaults As Byte
		LowValue = DoorSelectionEnum.Neither
		HighValue = DoorSelectionEnum.Both
		DefaultValue = DoorSelectionEnum.Door_1
	End Enum
#End Region

#Region " Define variable "

	''' <summary>
	''' Defines the access point relays (door 1, door 2, or both) activated by
	''' a 'Remote Toggle Grant' command when sent directly to the controller
	'''  - note, the AC/FRX003 does not check for tailgating on a remote grant,
	'''  so multiple doors can be unlocked with one remote grant command
	''' </summary>
	Protected WithEvents _FRXDoorSelection As New CThreadSafeByte(FRXDoorSelectionDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property FRXDoorSelection(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Objects.CReader.DoorSelectionEnum
		Get
			If _FRXDoorSelection IsNot Nothing Then Return CType(_FRXDoorSelection.GetValue, DoorSelectionEnum)
			Return Nothing
		End Get
		Set(ByVal Value As Objects.CReader.DoorSelectionEnum)
			' Uses the same numeric range test as ControllerDoorSenseConfig.
			If _FRXDoorSelection IsNot Nothing AndAlso (Value >= FRXDoorSelectionDefaults.LowValue And Value <= FRXDoorSelectionDefaults.HighValue) Then _FRXDoorSelection.SetValue(CByte(Value), ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Fire Door Selection "
#Region " Define related enums "
	''' <summary>
	''' The fire door selection is the only selection that defaults to Both.
	''' </summary>
	Private Enum FireDoorSelectionDefaults As Byte
		LowValue = DoorSelectionEnum.Neither
		HighValue = DoorSelectionEnum.Both
		DefaultValue = DoorSelectionEnum.Both
	End Enum
#End Region

#Region " Define variable "

	Protected WithEvents _FireDoorSelection As New CThreadSafeByte(FireDoorSelectionDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property FireDoorSelection(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Objects.CReader.DoorSelectionEnum
		Get
			If _FireDoorSelection IsNot Nothing Then Return CType(_FireDoorSelection.GetValue, DoorSelectionEnum)
			Return Nothing
		End Get
		Set(ByVal Value As Objects.CReader.DoorSelectionEnum)
			If _FireDoorSelection IsNot Nothing AndAlso (Value >= FireDoorSelectionDefaults.LowValue And Value <= FireDoorSelectionDefaults.HighValue) Then _FireDoorSelection.SetValue(CByte(Value), ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Door 2 Open External Alarm On "

	''' <summary>
	''' No explicit default is passed, so the starting value is whatever CThreadSafeBoolean begins
	''' with. DefaultReader sets all four door 2 alarm switches to True.
	''' </summary>
	Protected WithEvents _OnDoor2OpenExternalAlarm As New CThreadSafeBoolean

	Public Property OnDoor2OpenExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor2OpenExternalAlarm IsNot Nothing Then Return _OnDoor2OpenExternalAlarm.GetValue
			' Return Nothing in a Boolean property yields False when the wrapper is missing.
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _OnDoor2OpenExternalAlarm IsNot Nothing Then _OnDoor2OpenExternalAlarm.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Door 2 Open Local Alarm On "

	Protected WithEvents _OnDoor2OpenLocalAlarm As New CThreadSafeBoolean

	Public Property OnDoor2OpenLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor2OpenLocalAlarm IsNot Nothing Then Return _OnDoor2OpenLocalAlarm.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _OnDoor2OpenLocalAlarm IsNot Nothing Then _OnDoor2OpenLocalAlarm.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Door 2 Forced External Alarm On "

	Protected WithEvents _OnDoor2ForcedExternalAlarm As New CThreadSafeBoolean

	Public Property OnDoor2ForcedExternalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor2ForcedExternalAlarm IsNot Nothing Then Return _OnDoor2ForcedExternalAlarm.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _OnDoor2ForcedExternalAlarm IsNot Nothing Then _OnDoor2ForcedExternalAlarm.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Door 2 Forced Local Alarm On "

	Protected WithEvents _OnDoor2ForcedLocalAlarm As New CThreadSafeBoolean

	''' <summary>
	''' Like the other three alarm switches, this one is stored in the readers table as a character
	''' through BoolCharConversion rather than as a Boolean.
	''' </summary>
	Public Property OnDoor2ForcedLocalAlarm(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _OnDoor2ForcedLocalAlarm IsNot Nothing Then Return _OnDoor2ForcedLocalAlarm.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _OnDoor2ForcedLocalAlarm IsNot Nothing Then _OnDoor2ForcedLocalAlarm.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Relay 1 Linked channels "
#Region " Define related enums "
	''' <summary>
	''' Relay 1 links default to Door_1 and relay 2 links to Door_2, so each relay starts tied to
	''' its own channel.
	''' </summary>
	Private Enum Relay1LinksChannelsDefaults As Byte
		LowValue = DoorSelectionEnum.Neither
		HighValue = DoorSelectionEnum.Both
		DefaultValue = DoorSelectionEnum.Door_1
	End Enum
#End Region

#Region " Define variable "

	Protected WithEvents _Relay1LinksChannels As New CThreadSafeByte(Relay1LinksChannelsDefaults.DefaultValue)

#End Region

#Region " Define property "

	''' <summary>
	''' Packs relay 2's channel 1 flag, weighted by two, together with relay 1's channel 1 flag into
	''' a single number. The caller therefore gets both relays' links to channel 1 in one value.
	''' Both flags come from the Relay*LinksChannel1 properties, which AND the stored selection with
	''' Door_1.
	''' </summary>
	Public ReadOnly Property Channel1LinksRelays() As Integer
		Get
			Return CShort((2 * Convert.ToInt16(Relay2LinksChannel1)) + Convert.ToInt16(Relay1LinksChannel1))
		End Get
	End Property

	''' <summary>
	''' Builds the channel 2 counterpart from the Door_2-masked flags. It adds relay 2's flag as it
	''' is and relay 1's flag integer-divided by two, instead of using the doubling applied for
	''' channel 1.
	''' </summary>
	Public ReadOnly Property Channel2LinksRelays() As Integer
		Get
			Return CShort(Convert.ToInt16(Relay2LinksChannel2) + (Convert.ToInt16(Relay1LinksChannel2) \ 2))
		End Get
	End Property

	''' <summary>
	''' Masks the stored relay 1 selection with Door_1, so only the bits of Door_1 can survive in
	''' the result.
	''' </summary>
	Public ReadOnly Property Relay1LinksChannel1(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DoorSelectionEnum
		Get
			Return Relay1LinksChannels And DoorSelectionEnum.Door_1
		End Get
	End Property

	Public ReadOnly Property Relay1LinksChannel2(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DoorSelectionEnum
		Get
			Return Relay1LinksChannels And DoorSelectionEnum.Door_2
		End Get
	End Property

	''' <summary>
	''' Applies the same masking to relay 2's stored selection.
	''' </summary>
	Public ReadOnly Property Relay2LinksChannel1(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DoorSelectionEnum
		Get
			Return Relay2LinksChannels And DoorSelectionEnum.Door_1
		End Get
	End Property

	Public ReadOnly Property Relay2LinksChannel2(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As DoorSelectionEnum
		Get
			Return Relay2LinksChannels And DoorSelectionEnum.Door_2
		End Get
	End Property

	''' <summary>
	''' Stored as a DoorSelectionEnum combination of channels. The four Relay*LinksChannel*
	''' properties and the two Channel*LinksRelays properties are all derived from this value and
	''' Relay2LinksChannels.
	''' </summary>
	Public Property Relay1LinksChannels(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Objects.CReader.DoorSelectionEnum
		Get
			If _Relay1LinksChannels IsNot Nothing Then Return CType(_Relay1LinksChannels.GetValue, DoorSelectionEnum)
			Return Nothing
		End Get
		Set(ByVal Value As Objects.CReader.DoorSelectionEnum)
			If _Relay1LinksChannels IsNot Nothing AndAlso (Value >= Relay1LinksChannelsDefaults.LowValue And Value <= Relay1LinksChannelsDefaults.HighValue) Then _Relay1LinksChannels.SetValue(CByte(Value), ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Relay 2 Linked channels "
#Region " Define related enums "
	Private Enum Relay2LinksChannelsDefaults As Byte
		LowValue = DoorSelectionEnum.Neither
		HighValue = DoorSelectionEnum.Both
		DefaultValue = DoorSelectionEnum.Door_2
	End Enum
#End Region

#Region " Define variable "

	Protected WithEvents _Relay2LinksChannels As New CThreadSafeByte(Relay2LinksChannelsDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property Relay2LinksChannels(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Objects.CReader.DoorSelectionEnum
		Get
			If _Relay2LinksChannels IsNot Nothing Then Return CType(_Relay2LinksChannels.GetValue, DoorSelectionEnum)
			Return Nothing
		End Get
		Set(ByVal Value As Objects.CReader.DoorSelectionEnum)
			If _Relay2LinksChannels IsNot Nothing AndAlso (Value >= Relay2LinksChannelsDefaults.LowValue And Value <= Relay2LinksChannelsDefaults.HighValue) Then _Relay2LinksChannels.SetValue(CByte(Value), ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Display Brightness (F1 only) "
#Region " Define related enums "
	''' <summary>
	''' Unlike the time settings, brightness has a real range, 20 to 100, with 100 as the default.
	''' </summary>
	Private Enum DisplayBrightnessDefaults As Byte
		LowValue = 20
		HighValue = 100
		DefaultValue = 100
	End Enum
#End Region

#Region " Define variable "

	Protected WithEvents _DisplayBrightness As New CThreadSafeByte(DisplayBrightnessDefaults.DefaultValue)

#End Region

#Region " Define property "

	Public Property DisplayBrightness(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Byte
		Get
			If _DisplayBrightness IsNot Nothing Then Return _DisplayBrightness.GetValue
			Return 0
		End Get
		Set(ByVal Value As Byte)
			' Out-of-range writes are dropped without an error. Setting 10 or 150 leaves the
			' previous brightness, for example 100, in place. Values loaded from the database are
			' filtered the same way, because the record set constructor goes through this setter.
			If _DisplayBrightness IsNot Nothing AndAlso (Value >= DisplayBrightnessDefaults.LowValue And Value <= DisplayBrightnessDefaults.HighValue) Then _DisplayBrightness.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region
#End Region

#Region " Is Online "

	''' <summary>
	''' Reads go straight to the base. On write, the property also clears relay 2 when the head goes
	''' offline, so the model does not keep reporting relay 2 as active while the controller is
	''' marked offline.
	''' </summary>
	Public Overrides Property IsOnline(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			Return MyBase.IsOnline(ChangeSource)
		End Get
		Set(ByVal Value As Boolean)
			MyBase.IsOnline(ChangeSource) = Value
			' Reads the state back through the property rather than using Value, so the check sees
			' what the base setter actually stored. IsRelay2Activated is written only when it is
			' currently True.
			If Not IsOnline(CThreadSafeMember.ChangeSourceEnum.NotSet) AndAlso IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
				' Written with the default NotSet source, not the caller's ChangeSource.
				IsRelay2Activated = False
			End If
		End Set
	End Property

#End Region

#Region " Is Door 2 Open Alarm Activated "

	''' <summary>
	''' The door 2 status flags from here down are filled from head status replies in
	''' ChangeAndCheckSettings. Serialization, Equals and UpdateReaderSettings include them. Their
	''' wrappers are absent from the Handles lists of both sync handlers, so changing them never
	''' goes through those handlers, and the table writer never stores them.
	''' </summary>
	Protected WithEvents _IsDoor2OpenAlarmActivated As New CThreadSafeBoolean

	Public Property IsDoor2OpenAlarmActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor2OpenAlarmActivated IsNot Nothing Then Return _IsDoor2OpenAlarmActivated.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _IsDoor2OpenAlarmActivated IsNot Nothing Then _IsDoor2OpenAlarmActivated.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Is Door 2 Open Pre-Warn Alarm Activated "

	Protected WithEvents _IsDoor2OpenPreWarnAlarmActivated As New CThreadSafeBoolean

	Public Property IsDoor2OpenPreWarnAlarmActivated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor2OpenPreWarnAlarmActivated IsNot Nothing Then Return _IsDoor2OpenPreWarnAlarmActivated.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _IsDoor2OpenPreWarnAlarmActivated IsNot Nothing Then _IsDoor2OpenPreWarnAlarmActivated.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Is Door 2 Forced Open "

	Protected WithEvents _IsDoor2ForcedOpenAlarmActivated As New CThreadSafeBoolean

	''' <summary>
	''' The property is named IsDoor2ForcedOpen, but its field and serialization key use the longer
	''' AlarmActivated name. A rename must keep the key string identical in the constructor and in
	''' GetObjectData.
	''' </summary>
	Public Property IsDoor2ForcedOpen(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor2ForcedOpenAlarmActivated IsNot Nothing Then Return _IsDoor2ForcedOpenAlarmActivated.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _IsDoor2ForcedOpenAlarmActivated IsNot Nothing Then _IsDoor2ForcedOpenAlarmActivated.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Is Door 2 Open "

	Protected WithEvents _IsDoor2Open As New CThreadSafeBoolean

	Public Property IsDoor2Open(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsDoor2Open IsNot Nothing Then Return _IsDoor2Open.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _IsDoor2Open IsNot Nothing Then _IsDoor2Open.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#Region " Is Relay 2 Activated "

	Protected WithEvents _IsRelay2Activated As New CThreadSafeBoolean

	''' <summary>
	''' Besides status replies, the IsOnline setter also clears this flag when the controller goes
	''' offline.
	''' </summary>
	Public Property IsRelay2Activated(Optional ByVal ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.NotSet) As Boolean
		Get
			If _IsRelay2Activated IsNot Nothing Then Return _IsRelay2Activated.GetValue
			Return Nothing
		End Get
		Set(ByVal Value As Boolean)
			If _IsRelay2Activated IsNot Nothing Then _IsRelay2Activated.SetValue(Value, ChangeSource)
		End Set
	End Property

#End Region

#End Region

#Region " Private Constructor "

	''' <summary>
	''' Base construction runs first. The controller then fixes the name and head number over
	''' whatever values the base set.
	''' </summary>
	Protected Friend Sub New()
		MyBase.new()

		' This sets the default name
		Me.ReaderName(CThreadSafeMember.ChangeSourceEnum.NotSet) = DefaultName

		' The head number is forced to ControllerAddress. WriteInfoToReadersTable later finds a
		' newly inserted row by head number, so this value must be in place before saving.
		Me.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) = CController.ControllerAddress

	End Sub

#End Region

#Region " Shared Functions "

	''' <summary>
	''' Maps a raw integer reading as Input / 10.388 + 1.61. For example, 100 gives about 9.627 +
	''' 1.61 = 11.237. The / operator in VB always yields a Double, so no integer truncation
	''' happens.
	''' </summary>
	Public Shared Function ConvertVoltage(ByVal Input As Integer) As Double

		Return (Input / 10.388) + 1.61
	End Function

	''' <summary>
	''' Inverse of the other overload: subtracts 1.61, multiplies by 10.388 and rounds with CInt,
	''' which uses banker's rounding. Continuing the example, 11.237 gives 9.627 times 10.388, about
	''' 100.0, so the result is 100. The two overloads differ only in parameter type, so a Double
	''' argument, such as a literal with a decimal point, selects this one.
	''' </summary>
	Public Shared Function ConvertVoltage(ByVal Input As Double) As Integer

		Return CInt((Input - 1.61) * 10.388)
	End Function

#End Region

#Region " New Reader Defaults "
	''' <summary>
	''' Builds a controller by copying the generic default reader's settings, then applying the
	''' controller identity and every controller-specific default again. The result therefore does
	''' not depend on the wrappers' initial values.
	''' </summary>
	Public Shared Function DefaultReader() As CController
		Dim NewReader As New CController

		NewReader.UpdateReaderSettings(CReader.DefaultReader)
		' The copy also brings the plain reader's ID, head 1 and name; the controller keeps its own.
		NewReader.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) = CController.ControllerAddress
		NewReader.ReaderName(CThreadSafeMember.ChangeSourceEnum.NotSet) = DefaultName


		' Each default is written through its setter, so the bounds checks apply to the defaults
		' as well.
		NewReader.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet) = Relay2TimeDefaults.DefaultValue
		NewReader.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = Door2HoldOffTimeDefaults.DefaultValue
		NewReader.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = Door2OpenAllowedTimeDefaults.DefaultValue
		NewReader.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = Door2OpenPreWarnTimeDefaults.DefaultValue
		NewReader.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = Door2OpenAlarmTimeDefaults.DefaultValue
		NewReader.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = Door2ForcedAlarmTimeDefaults.DefaultValue
		' The door sense config is set to Neither here, not to the Door_1 field default.
		NewReader.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet) = DoorSelectionEnum.Neither
		NewReader.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) = FRXDoorSelectionDefaults.DefaultValue
		NewReader.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) = FireDoorSelectionDefaults.DefaultValue
		NewReader.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
		NewReader.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
		NewReader.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
		NewReader.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = True
		NewReader.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) = CType(2 ^ 0, DoorSelectionEnum) ' link relay 1 to channel 1 by default
		NewReader.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) = CType(2 ^ 1, DoorSelectionEnum) ' link relay 2 to channel 2 by default
		NewReader.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet) = DisplayBrightnessDefaults.DefaultValue

		Return NewReader
	End Function
#End Region

#Region " Construct from record set "
	''' <summary>
	''' Loads a controller from a readers-table record set. Me.New() first sets the controller name
	''' and head number, and then the base loader and the controller columns below overwrite them.
	''' When the record set has no rows, the object keeps those constructor defaults.
	''' </summary>
	Protected Friend Sub New(ByVal rsRecordSet As CRecordSet)
		Me.New()
		' Every loaded value is tagged Neither instead of the NotSet used elsewhere.
		' WriteInfoToReadersTable uses the same tag when it clears the database sync flag.
		Dim ChangeSource As CThreadSafeMember.ChangeSourceEnum = CThreadSafeMember.ChangeSourceEnum.Neither

		If rsRecordSet.RecordCount > 0 Then
			' The common reader fields come first, through CReader's ConstructFromRecordSet
			' reading the current row.
			ConstructFromRecordSet(rsRecordSet)

			' Each column goes through the matching property setter, so range checks apply. The
			' casts throw if a column value cannot be converted, for example a number above 255
			' for a Byte column.
			AreaFromIDDoor2(ChangeSource) = CInt(rsRecordSet.FieldValue(DBFieldName.AreaFromIDDoor2.ToString))
			AreaToIDDoor2(ChangeSource) = CInt(rsRecordSet.FieldValue(DBFieldName.AreaToIDDoor2.ToString))
			Relay2Time(ChangeSource) = CByte(rsRecordSet.FieldValue(DBFieldName.Relay2Time.ToString))
			Door2HoldOffTime(ChangeSource) = CByte(rsRecordSet.FieldValue(DBFieldName.Door2HoldOffTime.ToString))
			Door2OpenAllowedTime(ChangeSource) = CByte(rsRecordSet.FieldValue(DBFieldName.Door2OpenAllowedTime.ToString))
			Door2OpenPreWarnTime(ChangeSource) = CByte(rsRecordSet.FieldValue(DBFieldName.Door2OpenPreWarnTime.ToString))
			Door2OpenAlarmTime(ChangeSource) = CByte((rsRecordSet.FieldValue(DBFieldName.Door2OpenAlarmTime.ToString)))
			Door2ForcedAlarmTime(ChangeSource) = CByte(rsRecordSet.FieldValue(DBFieldName.Door2ForcedAlarmTime.ToString))
			' Selections pass through CShort before the enum cast. The setter then checks the
			' Neither-to-Both range and narrows the value to Byte.
			ControllerDoorSenseConfig(ChangeSource) = CType(CShort(rsRecordSet.FieldValue(DBFieldName.ControllerDoorSenseConfig.ToString)), DoorSelectionEnum)
			FRXDoorSelection(ChangeSource) = CType(CShort(rsRecordSet.FieldValue(DBFieldName.FRXDoorSelection.ToString)), DoorSelectionEnum)
			FireDoorSelection(ChangeSource) = CType(CShort(rsRecordSet.FieldValue(DBFieldName.FireDoorSelection.ToString)), DoorSelectionEnum)
			' Alarm switches are stored as characters and turned back into Boolean by
			' BoolCharConversion, the same helper WriteCommonReaderDataToTable uses in the other
			' direction.
			OnDoor2OpenExternalAlarm(ChangeSource) = BoolCharConversion(rsRecordSet.FieldValue(DBFieldName.OnDoor2OpenExternalAlarm.ToString))
			OnDoor2OpenLocalAlarm(ChangeSource) = BoolCharConversion(rsRecordSet.FieldValue(DBFieldName.OnDoor2OpenLocalAlarm.ToString))
			OnDoor2ForcedExternalAlarm(ChangeSource) = BoolCharConversion(rsRecordSet.FieldValue(DBFieldName.OnDoor2ForcedExternalAlarm.ToString))
			OnDoor2ForcedLocalAlarm(ChangeSource) = BoolCharConversion(rsRecordSet.FieldValue(DBFieldName.OnDoor2ForcedLocalAlarm.ToString))
			Relay1LinksChannels(ChangeSource) = CType(CShort(rsRecordSet.FieldValue(DBFieldName.Relay1LinksChannels.ToString)), DoorSelectionEnum)
			Relay2LinksChannels(ChangeSource) = CType(CShort(rsRecordSet.FieldValue(DBFieldName.Relay2LinksChannels.ToString)), DoorSelectionEnum)
			' A stored brightness outside 20 to 100 is ignored by the setter, so the default of
			' 100 remains.
			DisplayBrightness(ChangeSource) = CByte((rsRecordSet.FieldValue(DBFieldName.DisplayBrightness.ToString)))
			' Status flags are neither read here nor written by WriteCommonReaderDataToTable, so
			' they start at their wrapper defaults.
			Channel2Name(ChangeSource) = CStr((rsRecordSet.FieldValue(DBFieldName.Channel2Name.ToString)))

		End If
	End Sub
#End Region

#Region " IsController "
	''' <summary>
	''' Lets code that holds a CReader tell the controller head apart without a type test.
	''' </summary>
	Public Overrides Function IsController() As Boolean
		Return True
	End Function
#End Region

#Region " Sync to Controller "

	''' <summary>
	''' Single handler for the SyncToController event of every configuration wrapper: a change in
	''' any of them marks the controller through the inherited _SyncToController flag. A new
	''' configuration field must be added to this Handles list and to subSyncToDatabase's list, or
	''' its changes will not reach either flag.
	''' </summary>
	Protected Sub subSyncToController() Handles _AreaFromIDDoor2.SyncToController, _AreaToIDDoor2.SyncToController, _Relay2Time.SyncToController, _Door2HoldOffTime.SyncToController, _Door2OpenAllowedTime.SyncToController, _Door2OpenPreWarnTime.SyncToController, _Door2OpenAlarmTime.SyncToController, _Door2ForcedAlarmTime.SyncToController, _ControllerDoorSenseConfig.SyncToController, _FRXDoorSelection.SyncToController, _FireDoorSelection.SyncToController, _OnDoor2OpenExternalAlarm.SyncToController, _OnDoor2OpenLocalAlarm.SyncToController, _OnDoor2ForcedExternalAlarm.SyncToController, _OnDoor2ForcedLocalAlarm.SyncToController, _Relay1LinksChannels.SyncToController, _Relay2LinksChannels.SyncToController, _DisplayBrightness.SyncToController, _Channel2Name.SyncToController
		' Only sets the flag to True; nothing in this class clears it.
		If _SyncToController IsNot Nothing Then _SyncToController.SetValue(True, CThreadSafeMember.ChangeSourceEnum.NotSet)
	End Sub

#End Region

#Region " Sync to database "
	''' <summary>
	''' Same wiring for database sync. WriteInfoToReadersTable clears the SyncToDatabase property
	''' after a save.
	''' </summary>
	Protected Sub subSyncToDatabase() Handles _AreaFromIDDoor2.SyncToDatabase, _AreaToIDDoor2.SyncToDatabase, _Relay2Time.SyncToDatabase, _Door2HoldOffTime.SyncToDatabase, _Door2OpenAllowedTime.SyncToDatabase, _Door2OpenPreWarnTime.SyncToDatabase, _Door2OpenAlarmTime.SyncToDatabase, _Door2ForcedAlarmTime.SyncToDatabase, _ControllerDoorSenseConfig.SyncToDatabase, _FRXDoorSelection.SyncToDatabase, _FireDoorSelection.SyncToDatabase, _OnDoor2OpenExternalAlarm.SyncToDatabase, _OnDoor2OpenLocalAlarm.SyncToDatabase, _OnDoor2ForcedExternalAlarm.SyncToDatabase, _OnDoor2ForcedLocalAlarm.SyncToDatabase, _Relay1LinksChannels.SyncToDatabase, _Relay2LinksChannels.SyncToDatabase, _DisplayBrightness.SyncToDatabase, _Channel2Name.SyncToDatabase
		If _SyncToDatabase IsNot Nothing Then _SyncToDatabase.SetValue(True, CThreadSafeMember.ChangeSourceEnum.NotSet)
	End Sub
#End Region

#Region " Comparison Function "

	''' <summary>
	''' Shadows Equals rather than overriding it, so this version runs only when the call is made
	''' through a CController reference. It compares the base fields first and then returns False at
	''' the first differing controller field. Status flags are included, so two controllers with
	''' identical settings but different door states are unequal.
	''' </summary>
	Public Shadows Function Equals(ByVal anotherReader As CController) As Boolean

		' Test the member variables
		If (Not MyBase.Equals(anotherReader)) Then Return False
		If (Me.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		If (Me.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False
		' Compared through the getter, so '<null>' and 'Secondary Channel' count as equal.
		If (Me.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet) <> anotherReader.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then Return False

		Return True

	End Function

#End Region

#Region " Update Reader Settings "

	''' <summary>
	''' Copies the controller fields through their setters, so range checks apply and a missing
	''' wrapper on this side drops the value. It then copies the common reader fields by calling the
	''' base. Status flags are copied along with the configuration.
	''' </summary>
	Public Overloads Sub UpdateReaderSettings(ByVal anotherReader As CController)

		' Update the member variables
		Me.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet)
		Me.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet)
		' Copies the getter's result, so a '<null>' name on the source arrives here as the text
		' 'Secondary Channel'.
		Me.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet) = anotherReader.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet)
		MyBase.UpdateReaderSettings(anotherReader)

	End Sub

#End Region

#Region " Write Info to readers table "

	''' <summary>
	''' Saves the controller row. It opens the row with this ID, adds a row if none exists, lets
	''' WriteCommonReaderDataToTable fill the columns that differ, and calls Update only when
	''' something changed. For a new row it reopens the table by head number to read back the stored
	''' ID. Errors are logged to a file and swallowed, so callers get no signal that the save
	''' failed.
	''' </summary>
	Public Overrides Sub WriteInfoToReadersTable()
		' Declared outside the Try so the Catch block can close it.
		Dim rsTable As CRecordSet = Nothing
		Try

			Dim NewRecord As Boolean = False
			Dim DbMngr As CDatabaseManager = CDatabaseManager.GetInstance
			Dim UpdateRecord As Boolean = False
			rsTable = DbMngr.GetRecordSet
			Dim SqlQuery As String = "Select * from readers where " & DBFieldName.ID.ToString & "=" & Me.ID(CThreadSafeMember.ChangeSourceEnum.NotSet)

			' A static cursor makes RecordCount usable for the empty check below, and optimistic
			' locking allows the fields to be edited and then saved with Update.
			rsTable.Open(SqlQuery, DbMngr.getConnection, adOpenStatic, adLockOptimistic)

			' Determine if we have to add a new record
			If rsTable.RecordCount = 0 Then

				' AddNew moves the record set to a fresh row, so the column writes that follow
				' fill a new record instead of an existing one.
				rsTable.AddNew()
				UpdateRecord = True
				NewRecord = True

			End If

			' Fill the fields in the record from this class
			UpdateRecord = WriteCommonReaderDataToTable(rsTable)

			' Update the database
			If UpdateRecord Then rsTable.Update()
			' Set the data saved to database flag
			Me.SyncToDatabase(CThreadSafeMember.ChangeSourceEnum.Neither) = False

			' For a new row, the record set is reopened read-only and matched on head number, and
			' the ID and IsInDatabase flag are taken from that row. If several rows share the head
			' number, the first row returned supplies the ID.
			If NewRecord Then

				' Close the record set
				rsTable.Close()

				' now get any fields that need to be initialized (for a new database entry)
				rsTable.Open("Select " & DBFieldName.ID.ToString & " from readers where " & DBFieldName.HeadNumber.ToString & " = " & Me.HeadNumber(CThreadSafeMember.ChangeSourceEnum.NotSet), DbMngr.getConnection, adOpenStatic, adLockReadOnly)

				' re-set the variables from db
				Me.ID(CThreadSafeMember.ChangeSourceEnum.NotSet) = CInt(rsTable.FieldValue("ID"))
				Me.IsInDatabase(CThreadSafeMember.ChangeSourceEnum.NotSet) = True

			End If

			' Closes and releases the record set on the success path; the Catch path closes it
			' separately.
			rsTable.Close()
			rsTable = Nothing

		Catch ex As System.Exception
			If rsTable IsNot Nothing Then rsTable.Close()
			' The error text and stack trace go to a fixed log file, and the exception is not
			' rethrown.
			CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\WriteInfoToReadersTable.txt")
		End Try

	End Sub

#End Region

#Region " Write data to readers table "

	''' <summary>
	''' Runs the base column writes first, then writes each controller column only when its stored
	''' value differs. It returns True if the base or any controller column changed, and the caller
	''' uses that result to decide whether Update runs.
	''' </summary>
	Protected Overrides Function WriteCommonReaderDataToTable(ByRef rs As CRecordSet) As Boolean

		Dim IsDataChanged As Boolean

		' Starts from the base result, so a change in any common column still counts even when no
		' controller column differs.
		IsDataChanged = MyBase.WriteCommonReaderDataToTable(rs)

		If rs.FieldValue(DBFieldName.AreaFromIDDoor2.ToString) <> Me.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.AreaFromIDDoor2.ToString) = Me.AreaFromIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.AreaToIDDoor2.ToString) <> Me.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.AreaToIDDoor2.ToString) = Me.AreaToIDDoor2(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Relay2Time.ToString) <> Me.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Relay2Time.ToString) = Me.Relay2Time(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Door2HoldOffTime.ToString) <> Me.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Door2HoldOffTime.ToString) = Me.Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Door2OpenAllowedTime.ToString) <> Me.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Door2OpenAllowedTime.ToString) = Me.Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Door2OpenPreWarnTime.ToString) <> Me.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Door2OpenPreWarnTime.ToString) = Me.Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Door2OpenAlarmTime.ToString) <> Me.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Door2OpenAlarmTime.ToString) = Me.Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Door2ForcedAlarmTime.ToString) <> Me.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Door2ForcedAlarmTime.ToString) = Me.Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		' Enum properties are compared and written as their numeric values.
		If rs.FieldValue(DBFieldName.ControllerDoorSenseConfig.ToString) <> Me.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.ControllerDoorSenseConfig.ToString) = Me.ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.FRXDoorSelection.ToString) <> Me.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.FRXDoorSelection.ToString) = Me.FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.FireDoorSelection.ToString) <> Me.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.FireDoorSelection.ToString) = Me.FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		' Boolean switches are compared in their stored character form, so both sides of the
		' comparison go through BoolCharConversion.
		If rs.FieldValue(DBFieldName.OnDoor2OpenExternalAlarm.ToString) <> BoolCharConversion(Me.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
			rs.FieldValue(DBFieldName.OnDoor2OpenExternalAlarm.ToString) = BoolCharConversion(Me.OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.OnDoor2OpenLocalAlarm.ToString) <> BoolCharConversion(Me.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
			rs.FieldValue(DBFieldName.OnDoor2OpenLocalAlarm.ToString) = BoolCharConversion(Me.OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.OnDoor2ForcedExternalAlarm.ToString) <> BoolCharConversion(Me.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
			rs.FieldValue(DBFieldName.OnDoor2ForcedExternalAlarm.ToString) = BoolCharConversion(Me.OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.OnDoor2ForcedLocalAlarm.ToString) <> BoolCharConversion(Me.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
			rs.FieldValue(DBFieldName.OnDoor2ForcedLocalAlarm.ToString) = BoolCharConversion(Me.OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.NotSet))
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Relay1LinksChannels.ToString) <> Me.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Relay1LinksChannels.ToString) = Me.Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.Relay2LinksChannels.ToString) <> Me.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Relay2LinksChannels.ToString) = Me.Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		If rs.FieldValue(DBFieldName.DisplayBrightness.ToString) <> Me.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.DisplayBrightness.ToString) = Me.DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		' Writes the getter's value, so a '<null>' name is saved as 'Secondary Channel'.
		If rs.FieldValue(DBFieldName.Channel2Name.ToString) <> Me.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
			rs.FieldValue(DBFieldName.Channel2Name.ToString) = Me.Channel2Name(CThreadSafeMember.ChangeSourceEnum.NotSet)
			IsDataChanged = True
		End If

		Return IsDataChanged

	End Function

#End Region

#Region " Update Protected Members "

	''' <summary>
	''' Updates the object's status based on the inputs read from the port
	''' </summary>
	Protected Overrides Function ChangeAndCheckSettings(ByVal comHeadStatus As CComHeadStatusRequest) As Boolean

		' The base status fields are updated first, and the base's change result seeds the flag. A
		' change in either the base fields or the door 2 fields therefore makes the method return
		' True.
		Dim anythingChanged As Boolean = MyBase.ChangeAndCheckSettings(comHeadStatus)

		' Each flag follows the same three steps: remember the current value, assign the value
		' from the status reply, then compare. For example, IsDoor2Open held False and a reply
		' reporting True sets anythingChanged.
		Dim oldValue As Boolean = IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)

		' Assigned with the default NotSet source, like the other status writes here.
		IsDoor2OpenAlarmActivated = comHeadStatus.IsDoor2OpenAlarmActivated
		If IsDoor2OpenAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> oldValue Then anythingChanged = True

		oldValue = IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet)

		IsDoor2OpenPreWarnAlarmActivated = comHeadStatus.IsDoor2OpenPreWarnAlarmActivated
		If IsDoor2OpenPreWarnAlarmActivated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> oldValue Then anythingChanged = True

		oldValue = IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet)

		IsDoor2ForcedOpen = comHeadStatus.IsDoor2ForcedOpen
		If IsDoor2ForcedOpen(CThreadSafeMember.ChangeSourceEnum.NotSet) <> oldValue Then anythingChanged = True

		oldValue = IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet)

		IsDoor2Open = comHeadStatus.IsDoor2Open
		If IsDoor2Open(CThreadSafeMember.ChangeSourceEnum.NotSet) <> oldValue Then anythingChanged = True

		oldValue = IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet)

		IsRelay2Activated = comHeadStatus.IsRelay2Activated
		If IsRelay2Activated(CThreadSafeMember.ChangeSourceEnum.NotSet) <> oldValue Then anythingChanged = True

		' True only if the base or at least one of the five door 2 status flags changed.
		Return anythingChanged

	End Function

#End Region

End Class
