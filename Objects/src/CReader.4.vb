' Fills a reader object's properties from one database record and exposes a fixed product code for
' the class. ConstructFromRecordSet reads each column by name and converts it to the type of the
' matching property. Every setter is called with the same change source value. Any read or
' conversion error is rethrown to the caller unchanged.
Option Explicit On 

Imports System
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports ADODB
Imports DatabaseManager

Partial Public Class CReader
    Inherits CObject
    Implements ISerializable

    ''' <summary>
    ''' Expects rsRecordSet to be positioned on a row that holds every column named here, since each
    ''' column is looked up by its name.
    ''' </summary>
    Protected Sub ConstructFromRecordSet(ByVal rsRecordSet As CRecordSet)

        Try

            ' Each column name comes from the ToString of a DBFieldName enum member, so renaming a
            ' member also changes which column is read.
            With Me
                Dim lChangeSource As CThreadSafeMember.ChangeSourceEnum

                ' This one value is passed to every property setter below, so all assignments in
                ' this method share the same change source.
                lChangeSource = CThreadSafeMember.ChangeSourceEnum.Neither


                ' CInt throws if the column holds DBNull or a value that is not numeric, and that
                ' ends the whole method.
                .ID(lChangeSource) = CInt(rsRecordSet.FieldValue(CReader.DBFieldName.ID.ToString))
                ' CByte accepts only 0 to 255; a stored value such as 300 raises an
                ' OverflowException rather than being cut down.
                .HeadNumber(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.HeadNumber.ToString))

                ' CStr on a DBNull value throws InvalidCastException, so a null name or
                ' description stops the load.
                .ReaderName(lChangeSource) = CStr(rsRecordSet.FieldValue(CReader.DBFieldName.ReaderName.ToString))
                .Description(lChangeSource) = CStr(rsRecordSet.FieldValue(CReader.DBFieldName.Description.ToString))

                .AreaFromIDDoor1(lChangeSource) = CInt(rsRecordSet.FieldValue(CReader.DBFieldName.AreaFromIDDoor1.ToString))
                .AreaToIDDoor1(lChangeSource) = CInt(rsRecordSet.FieldValue(CReader.DBFieldName.AreaToIDDoor1.ToString))

                .Relay1Time(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Relay1Time.ToString))
                .Door1HoldOffTime(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Door1HoldOffTime.ToString))
                .Door1OpenAllowedTime(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Door1OpenAllowedTime.ToString))
                .Door1OpenPreWarnTime(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Door1OpenPreWarnTime.ToString))
                .Door1OpenAlarmTime(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Door1OpenAlarmTime.ToString))
                .Door1ForcedAlarmTime(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.Door1ForcedAlarmTime.ToString))

                ' Flag columns go through BoolCharConversion rather than CBool.
                .BuzzerOnTag(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.BuzzerOnTag.ToString))
                ' CType does not check that the stored integer is a defined FRXFirePanicEnum
                ' member, so an undefined number still becomes an enum value.
                .FRXFirePanic(lChangeSource) = CType(rsRecordSet.FieldValue(CReader.DBFieldName.FRXFirePanic.ToString), FRXFirePanicEnum)

                .OnFireAlarmOpenDoor(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnFireAlarmOpenDoor.ToString))
                .SmartSwitchOnCHDLine(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.SmartSwitchOnCHDLine.ToString))
                .SmartSwitchOnAlarmLine(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.SmartSwitchOnAlarmLine.ToString))

                .OnDoor1OpenLocalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnDoor1OpenLocalAlarm.ToString))
                .OnDoor1OpenExternalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnDoor1OpenExternalAlarm.ToString))

                .OnDoor1ForcedLocalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnDoor1ForcedLocalAlarm.ToString))
                .OnDoor1ForcedExternalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnDoor1ForcedExternalAlarm.ToString))

                .OnFireAlarmLocalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnFireAlarmLocalAlarm.ToString))
                .OnFireAlarmExternalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnFireAlarmExternalAlarm.ToString))

                .OnPanicLocalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnPanicLocalAlarm.ToString))
                .OnPanicExternalAlarm(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.OnPanicExternalAlarm.ToString))
                .LowVoltageAlarmLevel(lChangeSource) = CByte(rsRecordSet.FieldValue(CReader.DBFieldName.LowVoltageAlarmLevel.ToString))
                .AdminTagClearsDoorForced(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.AdminTagClearsDoorForced.ToString))
                .LockOnOpen(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.LockOnOpen.ToString))
                .EnableDoorSense(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.EnableDoorSense.ToString))


                .Channel1Name(lChangeSource) = CStr(rsRecordSet.FieldValue(CReader.DBFieldName.Channel1Name.ToString))
                ' This flag is set directly, not read from a column, because the object is being
                ' built from a stored row.
                .IsInDatabase(lChangeSource) = True
                ' SyncToController is read from the Changed column, not from a column named after
                ' the property.
                .SyncToController(lChangeSource) = .BoolCharConversion(rsRecordSet.FieldValue(CReader.DBFieldName.Changed.ToString))
            End With

        Catch ex As Exception
            ' Properties assigned before the failing conversion keep their new values, so the
            ' object may be only partly loaded when this exception reaches the caller.
            Throw ex
        End Try

    End Sub

#Region "Product Code"

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    '''     This product's unique code.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Shared ReadOnly Property ProductCode() As String
        Get
            ' Returns the same fixed string on every call, and no instance is needed.
            Return "AEU"
        End Get
    End Property

#End Region

End Class
