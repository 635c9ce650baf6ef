Namespace Commands
    ''' <summary>
    ''' Turns a received frame into the command object for its command byte. It also holds the
    ''' device versions that are set from outside.
    ''' </summary>
    Public Class CFactory

        ''' <summary>
        ''' Starts at 3. In CreateCommands only the synchronise-reader command reads it, to pick
        ''' which reader layout to build.
        ''' </summary>
        Private Shared _EEPROMVersion As New CThreadSafeInteger(3)

        ''' <summary>
        ''' Shared across every caller and thread, and kept in a CThreadSafeInteger so that reads
        ''' and writes go through its GetValue and SetValue. Changing it changes only which
        ''' synchronise-reader class later CreateCommands calls build. Frames already turned into
        ''' objects keep the class they were given.
        ''' </summary>
        Public Shared Property EEPROMVersion() As Integer
            Get
                ' Each read returns the current value. CreateCommands reads it once per
                ' synchronise-reader frame, at the moment that frame is built.
                Return _EEPROMVersion.GetValue
            End Get
            Set(ByVal Value As Integer)
                ' Writes always pass NotSet as the change source.
                _EEPROMVersion.SetValue(Value, CThreadSafeMember.ChangeSourceEnum.NotSet)
            End Set
        End Property

        ''' <summary>
        ''' This and HardwareVersion start as 0.0 until assigned. CreateCommands reads neither of
        ''' them.
        ''' </summary>
        Private Shared _FirmwareVersion As New Version
        ''' <summary>
        ''' Unlike EEPROMVersion, this is a plain shared field with no thread-safe wrapper. A read
        ''' on one thread and an assignment on another touch the same static reference.
        ''' </summary>
        Public Shared Property FirmwareVersion() As Version
            Get
                ' Returns the stored Version object itself, not a copy. Version is immutable, so a
                ' caller cannot alter the stored value through this reference.
                Return _FirmwareVersion
            End Get
            Set(ByVal Value As Version)
                ' Any Version is accepted, including Nothing. After Nothing is assigned, the
                ' getter returns Nothing until another value is set.
                _FirmwareVersion = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts as a new Version, which reads 0.0, the same as _FirmwareVersion.
        ''' </summary>
        Private Shared _HardwareVersion As New Version
        ''' <summary>
        ''' Works the same way as FirmwareVersion: a shared getter and setter over a plain field,
        ''' with no checks.
        ''' </summary>
        Public Shared Property HardwareVersion() As Version
            Get
                Return _HardwareVersion
            End Get
            Set(ByVal Value As Version)
                _HardwareVersion = Value
            End Set
        End Property

        ''' <summary>
        ''' Most branches hand the whole frame to the command's constructor. The bootloader request
        ''' commands are the exception. A command byte that is not listed gives a CComNullCommand
        ''' rather than Nothing.
        ''' </summary>
        Public Shared Function CreateCommands(ByVal FrameBytes As CFrame) As CCommandFrame
            ' No starting value is given. Each Case below assigns it, except the
            ' synchronise-reader branch when EEPROMVersion is not 1, 2 or 3.
            Dim CommandFrame As CCommandFrame
            ' Byte 6 of the frame holds the command byte. A value with no matching enum member
            ' falls through to Case Else.
            Dim CommandByte As CCommandFrame.CommandBytes = FrameBytes.GetByte(6)
            ' The cases are tested in order and only the first match runs. For example, if byte 6
            ' holds the cbPing value, only a CComPing is built and no other constructor is called.
            Select Case CommandByte
                Case CCommandFrame.CommandBytes.cbHeadStatusRequest
                    ' This builds the CComHeadStatusRequest type that CWriteToTransactionsTable
                    ' takes in order to write one tag row into TRANSACTIONS.
                    CommandFrame = New CComHeadStatusRequest(FrameBytes)
                Case CCommandFrame.CommandBytes.cbPing
                    CommandFrame = New CComPing(FrameBytes)
                Case CCommandFrame.CommandBytes.cbOpenDoor
                    CommandFrame = New CComOpenDoor(FrameBytes)
                Case CCommandFrame.CommandBytes.cbCloseDoor
                    CommandFrame = New CComCloseDoor(FrameBytes)
                Case CCommandFrame.CommandBytes.cbActivateAuxiliaryOutputNormal
                    CommandFrame = New CComActivateAuxOutputNormal(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDeactivateAuxiliaryOutputNormal
                    CommandFrame = New CComDeactivateAuxOutputNormal(FrameBytes)
                Case CCommandFrame.CommandBytes.cbActivateAuxiliaryOutputSmart
                    CommandFrame = New CComActivateAuxOutputSmart(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDeactivateAuxiliaryOutputSmart
                    CommandFrame = New CComDeactivateAuxOutputSmart(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetHeadParameters
                    CommandFrame = New CComGetHeadParameters(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDefaultHeadParameters
                    CommandFrame = New CComDefaultHeadParameters(FrameBytes)
                Case CCommandFrame.CommandBytes.cbStoreTag
                    CommandFrame = New CComStoreTag(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDeleteTag
                    CommandFrame = New CComDeleteTag(FrameBytes)
                Case CCommandFrame.CommandBytes.cbClearTagMemory
                    CommandFrame = New CComClearTagMemory(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetVoltageLevel
                    CommandFrame = New CComGetVoltageLevel(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetRAMLocation
                    CommandFrame = New CComGetRAMLocation(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetInteralEEPROMLocation
                    ' Here and on the next case, the enum member and the class have different
                    ' names. This byte builds CComGetEEPROMAddress, and the write byte builds
                    ' CComWriteEEPROMLocation.
                    CommandFrame = New CComGetEEPROMAddress(FrameBytes)
                Case CCommandFrame.CommandBytes.cbWriteInteralEEPROMLocation
                    CommandFrame = New CComWriteEEPROMLocation(FrameBytes)
                Case CCommandFrame.CommandBytes.cbMakeYourselfVisible
                    CommandFrame = New CComMakeYourselfVisible(FrameBytes)
                Case CCommandFrame.CommandBytes.cbMakeYourselfInvisible
                    CommandFrame = New CComMakeYourselfInvisible(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetFirmwareVersion
                    CommandFrame = New CComGetFirmwareVersion(FrameBytes)

                ' From here to cbControllerTagCount, each case again hands the whole frame to its
                ' constructor. Any parsing is left to those classes.
                Case CCommandFrame.CommandBytes.cbEnterBootLoader
                    CommandFrame = New CComEnterBootloaderSequence(FrameBytes)
                Case CCommandFrame.CommandBytes.cbActivateFireAlarm
                    CommandFrame = New CComActivateFireAlarm(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDeactivateFireAlarm
                    CommandFrame = New CComDeactivateFireAlarm(FrameBytes)
                Case CCommandFrame.CommandBytes.cbTurnAlarmsOn
                    CommandFrame = New CComTurnAlarmsOn(FrameBytes)
                Case CCommandFrame.CommandBytes.cbTurnAlarmsOff
                    CommandFrame = New CComTurnAlarmsOff(FrameBytes)
                Case CCommandFrame.CommandBytes.cbTagAtTakeUpHead
                    CommandFrame = New CComTagAtTakeUpHead(FrameBytes)
                Case CCommandFrame.CommandBytes.cbConnectToController
                    CommandFrame = New CComConnectToController(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseTag
                    CommandFrame = New CComSynchroniseTag(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseDone
                    CommandFrame = New CComSynchroniseDone(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseTagReply
                    CommandFrame = New CComSynchroniseTagReply(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseReader
                    ' EEPROMVersion values 1, 2 and 3 choose the matching reader class. Any other
                    ' value leaves CommandFrame unassigned, so this command byte returns Nothing.
                    Select Case EEPROMVersion
                        ' Example: with EEPROMVersion at its starting 3, a synchronise-reader
                        ' frame becomes CComSynchroniseReaderV3. After EEPROMVersion is set to 1,
                        ' the same frame becomes CComSynchroniseReaderV1. A value of 0 or 4 builds
                        ' nothing.
                        Case 1
                            CommandFrame = New CComSynchroniseReaderV1(FrameBytes)
                        Case 2
                            CommandFrame = New CComSynchroniseReaderV2(FrameBytes)
                        Case 3
                            CommandFrame = New CComSynchroniseReaderV3(FrameBytes)
                    End Select

                ' The synchronise system settings command and its reply each map to their own
                ' class, with no version check like the one used for the reader.
                Case CCommandFrame.CommandBytes.cbSynchroniseSystemSettings
                    CommandFrame = New CComSynchroniseSystemSettings(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseSystemSettingsReply
                    CommandFrame = New CComSynchroniseSystemSettingsReply(FrameBytes)
                Case CCommandFrame.CommandBytes.cbSynchroniseReaderReply
                    CommandFrame = New CComSynchroniseReaderReply(FrameBytes)
                Case CCommandFrame.CommandBytes.cbAccessGrantedDenied
                    CommandFrame = New CComAccessGrantedDenied(FrameBytes)
                Case CCommandFrame.CommandBytes.cbDongleInfo
                    CommandFrame = New CComDongleInfo(FrameBytes)
                Case CCommandFrame.CommandBytes.cbControllerTagCount
                    CommandFrame = New CComControllerTagCount(FrameBytes)

                ' These bootloader requests are built without the frame, so none of their content
                ' comes from the received bytes.
                Case CCommandFrame.CommandBytes.cbBootloaderRequestSerialNumber
                    ' The frame is not passed here, so the resulting object cannot depend on the
                    ' received bytes.
                    CommandFrame = New CComBootloaderRequestSerialNumber
                Case CCommandFrame.CommandBytes.cbBootloaderRequestFirmwareVersion
                    CommandFrame = New CComBootloaderRequestFirmwareVersion
                Case CCommandFrame.CommandBytes.cbBootloaderRequestHardwareVersion
                    CommandFrame = New CComBootloaderRequestHardwareVersion
                Case CCommandFrame.CommandBytes.cbBootloaderRequestProductCode
                    CommandFrame = New CComBootloaderRequestProductCode
                Case CCommandFrame.CommandBytes.cbBootloaderRequestEEPROMVersion
                    CommandFrame = New CComBootloaderRequestEEPROMVersion
                Case CCommandFrame.CommandBytes.cbBootloaderUpdateFirmwareVersion
                    ' The bootloader update commands, unlike the request commands just above, take
                    ' the frame, so their contents come from the received bytes.
                    CommandFrame = New CComBootloaderUpdateFirmwareVersion(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderUpdateHardwareVersion
                    CommandFrame = New CComBootloaderUpdateHardwareVersion(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderUpdateProductCode
                    CommandFrame = New CComBootloaderUpdateProductCode(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderUpdateEEPROMVersion
                    CommandFrame = New CComBootloaderUpdateEEPROMVersion(FrameBytes)
                ' Each bootloader reply byte has its own class, and every reply class is given the
                ' frame.
                Case CCommandFrame.CommandBytes.cbBootloaderReplySerialNumber
                    CommandFrame = New CComBootloaderReplySerialNumber(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderReplyFirmwareVersion
                    CommandFrame = New CComBootloaderReplyFirmwareVersion(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderReplyHardwareVersion
                    CommandFrame = New CComBootloaderReplyHardwareVersion(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderReplyProductCode
                    CommandFrame = New CComBootloaderReplyProductCode(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderReplyEEPROMVersion
                    CommandFrame = New CComBootloaderReplyEEPROMVersion(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderReplyReadEEPROM
                    CommandFrame = New CComBootLoaderReplyReadEEPROM(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderAck
                    CommandFrame = New CComBootloaderAck(FrameBytes)
                ' From here to cbGetOnlineVersions, each byte maps one-to-one to a class built
                ' from the frame.
                Case CCommandFrame.CommandBytes.cbBootloaderEEPROMAddressOrder
                    CommandFrame = New CComBootloaderEEPROMAddressOrder(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderEnableDisable
                    CommandFrame = New CComBootloaderEnableDisable(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderLockUnlock
                    CommandFrame = New CComBootloaderLockUnlock(FrameBytes)
                Case CCommandFrame.CommandBytes.cbGetOnlineVersions
                    CommandFrame = New CComGetOnlineVersions(FrameBytes)

                ' This group, like most cases, passes the frame unchanged.
                Case CCommandFrame.CommandBytes.cbBootloaderWriteEEPROM
                    CommandFrame = New CComBootLoaderWriteEEPROM(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderEraseProgramMemoryComplete
                    CommandFrame = New CComBootloaderEraseProgramMemoryComplete(FrameBytes)
                Case CCommandFrame.CommandBytes.cbBootloaderEraseEntireProgramMemory
                    CommandFrame = New CComBootloaderEraseEntireProgramMemory(FrameBytes)
                ' This enum member and the class it builds have different names:
                ' cbBootloaderTargetPowerUp creates CComBootloaderTargetBootup.
                Case CCommandFrame.CommandBytes.cbBootloaderTargetPowerUp
                    CommandFrame = New CComBootloaderTargetBootup(FrameBytes)

                ' Gives callers an object for bytes no case handles; the frame is still passed to
                ' its constructor.
                Case Else
                    ' Because of this fallback, an unrecognised command byte never leaves
                    ' CommandFrame unassigned. A result of Nothing can come only from the
                    ' synchronise-reader branch.
                    CommandFrame = New CComNullCommand(FrameBytes)
            End Select

            ' Every call builds a new object, and nothing is cached between calls. The result is
            ' one of three things: the matching command class, CComNullCommand for an unlisted
            ' byte, or Nothing for a synchronise-reader frame when EEPROMVersion is not 1, 2 or 3.
            Return CommandFrame
        End Function


    End Class
End Namespace
