' Compares, copies and refreshes the state of a reader object. Equals checks configuration and
' status properties pairwise and stops at the first difference. UpdateReaderSettings copies the
' same set of properties plus the two sync flags from another instance. UpdateReaderStatus turns a
' ping command's response into the online flag and raises ReaderStatusChanged when that flag
' flips. The two shared ConvertVoltage overloads convert between a raw integer reading and volts
' with one linear formula and its inverse.
Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Data.SqlClient
Imports Objects.CCommandFrame
Imports Objects.Commands

Partial Public Class CReader
    Inherits CObject
    Implements ISerializable

#Region " Public Functions "
    ''' <summary>
    ''' Overloads rather than overrides the inherited Equals, so it is picked only when the argument
    ''' is statically typed as CReader. A call through an Object reference uses the inherited
    ''' version instead. SyncToController and SyncToDatabase are not compared, so two readers
    ''' differing only in those flags count as equal. anotherReader must not be Nothing, because its
    ''' members are read without a check.
    ''' </summary>
    Public Overloads Function Equals(ByVal anotherReader As CReader) As Boolean
        If Me.IsOnline <> anotherReader.IsOnline Then Return False
        If Me.IsInDatabase <> anotherReader.IsInDatabase Then Return False
        If Me.ID <> anotherReader.ID Then Return False
        If Me.HeadNumber <> anotherReader.HeadNumber Then Return False
        If Me.ReaderName <> anotherReader.ReaderName Then Return False
        If Me.Description <> anotherReader.Description Then Return False
        If Me.AreaFromIDDoor1 <> anotherReader.AreaFromIDDoor1 Then Return False
        If Me.AreaToIDDoor1 <> anotherReader.AreaToIDDoor1 Then Return False
        If Me.Relay1Time <> anotherReader.Relay1Time Then Return False
        If Me.Door1HoldOffTime <> anotherReader.Door1HoldOffTime Then Return False
        If Me.Door1OpenAllowedTime <> anotherReader.Door1OpenAllowedTime Then Return False
        If Me.Door1OpenPreWarnTime <> anotherReader.Door1OpenPreWarnTime Then Return False
        If Me.Door1OpenAlarmTime <> anotherReader.Door1OpenAlarmTime Then Return False
        If Me.Door1ForcedAlarmTime <> anotherReader.Door1ForcedAlarmTime Then Return False
        If Me.BuzzerOnTag <> anotherReader.BuzzerOnTag Then Return False
        If Me.FRXFirePanic <> anotherReader.FRXFirePanic Then Return False
        If Me.OnFireAlarmOpenDoor <> anotherReader.OnFireAlarmOpenDoor Then Return False
        If Me.SmartSwitchOnCHDLine <> anotherReader.SmartSwitchOnCHDLine Then Return False
        If Me.SmartSwitchOnAlarmLine <> anotherReader.SmartSwitchOnAlarmLine Then Return False
        If Me.OnDoor1OpenLocalAlarm <> anotherReader.OnDoor1OpenLocalAlarm Then Return False
        If Me.OnDoor1OpenExternalAlarm <> anotherReader.OnDoor1OpenExternalAlarm Then Return False
        If Me.OnDoor1ForcedLocalAlarm <> anotherReader.OnDoor1ForcedLocalAlarm Then Return False
        If Me.OnDoor1ForcedExternalAlarm <> anotherReader.OnDoor1ForcedExternalAlarm Then Return False
        If Me.OnFireAlarmLocalAlarm <> anotherReader.OnFireAlarmLocalAlarm Then Return False
        If Me.OnFireAlarmExternalAlarm <> anotherReader.OnFireAlarmExternalAlarm Then Return False
        If Me.OnPanicLocalAlarm <> anotherReader.OnPanicLocalAlarm Then Return False
        If Me.OnPanicExternalAlarm <> anotherReader.OnPanicExternalAlarm Then Return False
        If Me.LowVoltageAlarmLevel <> anotherReader.LowVoltageAlarmLevel Then Return False
        ' Status flags are part of equality as well as stored settings. A reader whose inputs or
        ' alarms change state therefore stops equalling a copy taken earlier.
        If Me.IsFireInputActivated <> anotherReader.IsFireInputActivated Then Return False
        If Me.IsPanicInputActivated <> anotherReader.IsPanicInputActivated Then Return False
        If Me.IsDoor1ForcedOpen <> anotherReader.IsDoor1ForcedOpen Then Return False
        If Me.IsDoor1Open <> anotherReader.IsDoor1Open Then Return False
        If Me.IsRelay1Activated <> anotherReader.IsRelay1Activated Then Return False
        If Me.IsFRXInputActivated <> anotherReader.IsFRXInputActivated Then Return False
        If Me.IsVoltageTooHigh <> anotherReader.IsVoltageTooHigh Then Return False
        If Me.IsVoltageTooLow <> anotherReader.IsVoltageTooLow Then Return False
        If Me.IsVoltageBelowWarningLevel <> anotherReader.IsVoltageBelowWarningLevel Then Return False
        If Me.IsDoor1OpenAlarmPreWarnActivated <> anotherReader.IsDoor1OpenAlarmPreWarnActivated Then Return False
        If Me.IsDoor1OpenAlarmActivated <> anotherReader.IsDoor1OpenAlarmActivated Then Return False
        If Me.IsAuxiliaryOutputNormalActivated <> anotherReader.IsAuxiliaryOutputNormalActivated Then Return False
        If Me.IsAuxiliaryOutputSmartActivated <> anotherReader.IsAuxiliaryOutputSmartActivated Then Return False
        If Me.IsFindMeActivated <> anotherReader.IsFindMeActivated Then Return False
        If Me.IsEEPROMWriting <> anotherReader.IsEEPROMWriting Then Return False
        If Me.IsEEPROMError <> anotherReader.IsEEPROMError Then Return False
        If Me.IsASICError <> anotherReader.IsASICError Then Return False
        If Me.LockOnOpen <> anotherReader.LockOnOpen Then Return False
        If Me.EnableDoorSense <> anotherReader.EnableDoorSense Then Return False
        If Me.Channel1Name <> anotherReader.Channel1Name Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Copies everything Equals compares plus the two sync flags, one property setter at a time.
    ''' Any logic in those setters runs once per property, in this order.
    ''' </summary>
    Public Sub UpdateReaderSettings(ByVal anotherReader As CReader)
        ' change the settings here
        Me.IsOnline = anotherReader.IsOnline
        Me.IsInDatabase = anotherReader.IsInDatabase
        ' ID and HeadNumber are overwritten too, so this instance takes on the other reader's
        ' identity, not just its settings.
        Me.ID = anotherReader.ID
        Me.HeadNumber = anotherReader.HeadNumber
        Me.ReaderName = anotherReader.ReaderName
        Me.Description = anotherReader.Description
        Me.AreaFromIDDoor1 = anotherReader.AreaFromIDDoor1
        Me.AreaToIDDoor1 = anotherReader.AreaToIDDoor1
        Me.Relay1Time = anotherReader.Relay1Time
        Me.Door1HoldOffTime = anotherReader.Door1HoldOffTime
        Me.Door1OpenAllowedTime = anotherReader.Door1OpenAllowedTime
        Me.Door1OpenPreWarnTime = anotherReader.Door1OpenPreWarnTime
        Me.Door1OpenAlarmTime = anotherReader.Door1OpenAlarmTime
        Me.Door1ForcedAlarmTime = anotherReader.Door1ForcedAlarmTime
        Me.BuzzerOnTag = anotherReader.BuzzerOnTag
        Me.FRXFirePanic = anotherReader.FRXFirePanic
        Me.OnFireAlarmOpenDoor = anotherReader.OnFireAlarmOpenDoor
        Me.SmartSwitchOnCHDLine = anotherReader.SmartSwitchOnCHDLine
        Me.SmartSwitchOnAlarmLine = anotherReader.SmartSwitchOnAlarmLine
        Me.OnDoor1OpenLocalAlarm = anotherReader.OnDoor1OpenLocalAlarm
        Me.OnDoor1OpenExternalAlarm = anotherReader.OnDoor1OpenExternalAlarm
        Me.OnDoor1ForcedLocalAlarm = anotherReader.OnDoor1ForcedLocalAlarm
        Me.OnDoor1ForcedExternalAlarm = anotherReader.OnDoor1ForcedExternalAlarm
        Me.OnFireAlarmLocalAlarm = anotherReader.OnFireAlarmLocalAlarm
        Me.OnFireAlarmExternalAlarm = anotherReader.OnFireAlarmExternalAlarm
        Me.OnPanicLocalAlarm = anotherReader.OnPanicLocalAlarm
        Me.OnPanicExternalAlarm = anotherReader.OnPanicExternalAlarm
        Me.LowVoltageAlarmLevel = anotherReader.LowVoltageAlarmLevel
        Me.IsFireInputActivated = anotherReader.IsFireInputActivated
        Me.IsPanicInputActivated = anotherReader.IsPanicInputActivated
        Me.IsDoor1ForcedOpen = anotherReader.IsDoor1ForcedOpen
        Me.IsDoor1Open = anotherReader.IsDoor1Open
        Me.IsRelay1Activated = anotherReader.IsRelay1Activated
        Me.IsFRXInputActivated = anotherReader.IsFRXInputActivated
        Me.IsVoltageTooHigh = anotherReader.IsVoltageTooHigh
        Me.IsVoltageTooLow = anotherReader.IsVoltageTooLow
        Me.IsVoltageBelowWarningLevel = anotherReader.IsVoltageBelowWarningLevel
        Me.IsDoor1OpenAlarmPreWarnActivated = anotherReader.IsDoor1OpenAlarmPreWarnActivated
        Me.IsDoor1OpenAlarmActivated = anotherReader.IsDoor1OpenAlarmActivated
        Me.IsAuxiliaryOutputNormalActivated = anotherReader.IsAuxiliaryOutputNormalActivated
        Me.IsAuxiliaryOutputSmartActivated = anotherReader.IsAuxiliaryOutputSmartActivated
        Me.IsFindMeActivated = anotherReader.IsFindMeActivated
        Me.IsEEPROMWriting = anotherReader.IsEEPROMWriting
        Me.IsEEPROMError = anotherReader.IsEEPROMError
        Me.IsASICError = anotherReader.IsASICError
        Me.LockOnOpen = anotherReader.LockOnOpen
        Me.EnableDoorSense = anotherReader.EnableDoorSense
        Me.Channel1Name = anotherReader.Channel1Name
        ' The sync flags are copied here even though Equals ignores them.
        Me.SyncToController = anotherReader.SyncToController
        Me.SyncToDatabase = anotherReader.SyncToDatabase
    End Sub

    ''' <summary>
    ''' Updates only the online flag from a ping result. It returns True, and raises
    ''' ReaderStatusChanged with this instance, only when that flag actually changes value. comPing
    ''' must not be Nothing.
    ''' </summary>
    Public Function UpdateReaderStatus(ByVal comPing As CComPing) As Boolean
        Dim anyChanges As Boolean
        Dim oldIsOnline As Boolean
        anyChanges = False
        ' The old value is read from the backing field rather than the IsOnline property. It is
        ' captured before the setter below runs, so the later comparison sees the state from
        ' before this ping.
        oldIsOnline = Me._IsOnline.GetValue

        ' Any response other than Ack marks the reader offline.
        If comPing.Response = Responses.Ack Then
            Me.IsOnline = True
        Else
            Me.IsOnline = False
        End If

        If Me.IsOnline <> oldIsOnline Then anyChanges = True

        If anyChanges Then
            ' Repeated pings with the same outcome raise nothing. For example, Ack while already
            ' online returns False with no event.
            RaiseEvent ReaderStatusChanged(Me)
        End If

        Return anyChanges
    End Function

    ''' <summary>
    ''' Computes Input / 10.352 + 1.47 with no range check. Integer divided by Double already yields
    ''' a Double. Worked example: Input 0 gives 1.47, and Input 16 gives 16 / 10.352 + 1.47, about
    ''' 3.0156. Negative inputs give values below 1.47. The two overloads differ only in parameter
    ''' type, so an Integer argument selects this one and a Double argument selects the other.
    ''' </summary>
    Public Shared Function ConvertVoltage(ByVal Input As Integer) As Double
        'reader goes from 1.47V to 3.02V on input of 0 - 158 mili/volt
        ' (Input/ mV / 10) * 1V / V * (3.02V - 1.47V) / (15.8V - 0.0V) + 1.47
        ' = Input / 10.352 + 1.47
        Return CDbl(Input / 10.352 + 1.47)
    End Function

    ''' <summary>
    ''' Inverts the formula above and rounds with CInt, which rounds to the nearest integer and
    ''' sends exact halves to the even neighbour. Worked example: 3.02 gives 1.55 * 10.352 =
    ''' 16.0456, which rounds to 16. Round trip: 16 becomes about 3.0156 and then converts back to
    ''' 16. Inputs below 1.47 give negative results. A Double far enough out that the product leaves
    ''' the Integer range makes CInt throw an OverflowException.
    ''' </summary>
    Public Shared Function ConvertVoltage(ByVal Input As Double) As Integer
        ' see above
        Return CInt((Input - 1.47) * 10.352)
    End Function

#End Region
End Class
