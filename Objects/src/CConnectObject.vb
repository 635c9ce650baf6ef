' Runs the PC side of the controller link: it checks the controller's identity and session ID when
' the controller connects, then runs a two-way synchronisation of tags, readers and system
' settings as commands arrive through PerformSynchronisation. Replies and outgoing records leave
' only through the SendMessageToAppLayer event, and clients hear about incoming data through
' SendMessageToClients. The private State property links the phases: the controller first pushes
' its records, then a synchronise-done command starts sending PC tags, then readers, then (for
' firmware 1.0.11 and later) system settings, with each reply moving on by one record.
' Synchronisation commands are ignored until VersionInformation has run, and each activity that
' marks the link as connected restarts a timeout timer that drops the connection when it elapses.
Option Explicit On

Imports System.Threading

''' <summary>
''' The constructor takes the tag, reader, settings and event stores from GetInstance calls, so
''' everything this class changes goes into those shared objects rather than into private copies.
''' </summary>
Public Class CConnectObject

    ''' <summary>
    ''' Raised with incoming reader and tag sync commands before their data is applied, and with the
    ''' settings command after its values have been saved.
    ''' </summary>
    Public Event SendMessageToClients(ByVal command As CCommandFrame)
    ''' <summary>
    ''' The only way frames leave this class for the controller; every raise in this class passes 0
    ''' as RXAddress.
    ''' </summary>
    Public Event SendMessageToAppLayer(ByVal command As CCommandFrame, ByVal RXAddress As Long)
    ''' <summary>
    ''' Raised from the propConnectedToController setter, and only when the stored flag actually
    ''' changes value.
    ''' </summary>
    Public Event ConnectedToController(ByVal Connected As TriState)

    ''' <summary>
    ''' Set from the Ack or NAck of each tag sync reply, just before the next tag is sent.
    ''' </summary>
    Private boolTagSyncAckReceived As Boolean
    ''' <summary>
    ''' Set from the Ack or NAck of each reader sync reply, just before the next reader is sent.
    ''' </summary>
    Private boolReaderSyncAckReceived As Boolean
    ''' <summary>
    ''' Set during the handshake when the controller reports the blank session marker. While set,
    ''' SynchroniseTag ignores deletions reported by the controller, and the next PC-to-controller
    ''' tag pass sends every tag instead of only the changed ones; that pass clears the flag.
    ''' </summary>
    Private boolBlankSessionIDOnController As Boolean

    Private _SettingsMan As Singletons.CSettingsManager
    ''' <summary>
    ''' Change this only through the State property, because its setter is what starts each sending
    ''' phase and sends the synchronise-done command.
    ''' </summary>
    Private _State As StatesEnum = StatesEnum.NormalExecution

    Private _TagObjects As CTagObjects
    Private _Readers As CReadersSingleton
    Private WithEvents _Events As CEventList
    ''' <summary>
    ''' Cursor into alSyncPCTagsToController. It is reset to 0 when the list is built and
    ''' incremented on each later call, so the record at the cursor is always the one last sent and
    ''' awaiting a reply.
    ''' </summary>
    Private intSyncPCTagsToControllerPointer As Integer
    ''' <summary>
    ''' Nothing means no PC-to-controller tag pass is in progress; SendPCTagsToController builds the
    ''' list on its first call and sets it back to Nothing once the list is used up.
    ''' </summary>
    Private alSyncPCTagsToController As ArrayList
    ''' <summary>
    ''' Same scheme as the tag cursor, applied to alSyncPCReadersToController.
    ''' </summary>
    Private intSyncPCReadersToControllerPointer As Integer
    ''' <summary>
    ''' Nothing marks that no reader pass is running; it is rebuilt from
    ''' getChangedReadersWRTController at the start of each pass.
    ''' </summary>
    Private alSyncPCReadersToController As ArrayList
    ''' <summary>
    ''' Read and written only through propConnectedToController, so each change can raise the event
    ''' and restart the timer.
    ''' </summary>
    Private _ConnectedToController As New CThreadSafeBoolean(False)
    ''' <summary>
    ''' Restarted each time the link is marked connected; its Elapsed handler marks the link lost.
    ''' </summary>
    WithEvents myConnectionTimeOutTimer As RestartTimer
    ''' <summary>
    ''' Persisted in the SETTINGSSTRING table under SESSIONID; the SessionID property writes to the
    ''' database whenever the value changes.
    ''' </summary>
    Private _SessionID As Int64
    ''' <summary>
    ''' Gate for PerformSynchronisation: until VersionInformation sets this, only the connect
    ''' command is processed.
    ''' </summary>
    Private _ReceivedVersionInformation As New CThreadSafeBoolean(False)
    Public Event ConnectionTimedOut()
    ''' <summary>
    ''' The blank session marker, 32 bits all set. It is held in a Long so it does not overlap the 0
    ''' that means "no session stored" on the PC.
    ''' </summary>
    Private Const conBlankSessionID As Long = 4294967295 '  4294967295 = &HFFFFFFFF
    ''' <summary>
    ''' Compared with = during the handshake, so a controller with any other major version is
    ''' reported.
    ''' </summary>
    Private Const conControllerMajorVersion As Integer = 1
    ''' <summary>
    ''' Also compared for exact equality in ConnectToController, although the log text says "up to
    ''' and including".
    ''' </summary>
    Public Const conControllerEEPROMVersion As Integer = 3

    ''' <summary>
    ''' Loads the persisted session ID directly into the backing field, so the constructor does not
    ''' rewrite it to the database.
    ''' </summary>
    Public Sub New()

        _SettingsMan = Singletons.CSettingsManager.GetInstance
        _TagObjects = CTagObjects.GetInstance
        _Readers = CReadersSingleton.GetInstance
        _Events = CEventList.getInstance

        ' 60000 * 0.1 gives 6000 as the timer interval.
        myConnectionTimeOutTimer = New RestartTimer(60000 * 0.1, False)

        Dim db As DatabaseManager.CDatabaseManager = DatabaseManager.CDatabaseManager.GetInstance
        ' Opened forward-only, the same way the SessionID setter opens it, and closed before the
        ' constructor returns.
        Dim rsSessionID As DatabaseManager.CRecordSet = db.GetRecordSet
        'N.B. cannot use FindSingleSettingString here as _SessionID must be set before instances can be created
        '(singleton pattern) so doing this the old fashioned way.
        rsSessionID.Open("select * from SETTINGSSTRING where settingname='SESSIONID'", _
                          db.getConnection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockOptimistic)
        ' A missing row or an empty setting both give 0, which ConnectToController treats as "PC
        ' has no session" and replaces with a new random ID.
        If rsSessionID.RecordCount > 0 Then
            If rsSessionID("Setting") = String.Empty Then
                _SessionID = 0
            Else
                ' A non-numeric stored string makes this conversion throw, and the exception
                ' leaves the constructor.
                _SessionID = CType(rsSessionID("setting"), Long)
            End If
        Else
            _SessionID = 0 'no sessionID set
        End If
        rsSessionID.Close()
        rsSessionID = Nothing

    End Sub
    ''' <summary>
    ''' Handles the controller's connect request: checks compatibility, decides which session ID to
    ''' answer with, updates the connected flag, and sends the acknowledgement back through
    ''' SendMessageToAppLayer.
    ''' </summary>
    Private Sub ConnectToController(ByVal comConnectToController As Commands.CComConnectToController)
        'Check EEPROM version and product codes are compatible
        Commands.CFactory.EEPROMVersion = comConnectToController.ControllerEEPROMVersion
        ' Each mismatch only adds an error event; the session handshake below still runs in every
        ' case.
        If comConnectToController.ControllerProductCode() <> CController.ProductCode Then
            'Controller not of correct type - abort!
            _Events.Add("Connecting to Controller product code " & comConnectToController.ControllerProductCode & _
                       ". Currently supporting product code " & CController.ProductCode & ".", True)
        ElseIf comConnectToController.ControllerMajorVersion <> conControllerMajorVersion Then
            'Controller has wrong major version - abort!
            _Events.Add("Connecting to Controller Major Version " & comConnectToController.ControllerMajorVersion & _
                       ". Currently supporting up to and including major version " & conControllerMajorVersion & ".", True)
        ElseIf comConnectToController.ControllerEEPROMVersion <> conControllerEEPROMVersion Then
            'Controller has wrong EEPROM Version - abort!
            _Events.Add("Connecting to Controller EEPROM version " & comConnectToController.ControllerEEPROMVersion & _
                       ". Currently supporting up to and including EEPROM version " & conControllerEEPROMVersion & ".", True)
        End If

        ' Exactly one branch below assigns this, and the branch order matters because the tests
        ' overlap.
        Dim comConnectAck As Commands.CComConnectToController
        ' Examples, traced through the branches. PC 0 gives a new random ID, and the reply carries
        ' the blank marker. PC 5 with controller 5 is a plain match. PC 5 with the controller
        ' blank takes the third branch. PC blank with controller 7 takes the fourth. PC 5 with
        ' controller 7 is a mismatch.
        If SessionID = 0 Then
            ' Generates and persists a new PC ID, but the reply below still sends the blank marker
            ' rather than the new value.
            RandomizeSessionID()
            comConnectAck = New Commands.CComConnectToController(conBlankSessionID, _
                                                             comConnectToController.EncryptedCounter, comConnectToController.CorrectCounterValue)
            propConnectedToController = True
            _Events.Add("PC has new SessionID.", False)
        ElseIf SessionID = comConnectToController.SessionID Then
            ' Both sides blank: the PC creates a new ID and sends it in the reply, so the two no
            ' longer hold the blank marker.
            If SessionID = conBlankSessionID Then RandomizeSessionID()
            comConnectAck = New Commands.CComConnectToController(SessionID, _
                                  comConnectToController.EncryptedCounter, comConnectToController.CorrectCounterValue)
            propConnectedToController = True
        ElseIf comConnectToController.SessionID = conBlankSessionID Then
            'Controller has blank session ID
            boolBlankSessionIDOnController = True
            ' The reply carries the PC's own ID. The flag set above makes the next tag pass send
            ' the full tag list.
            comConnectAck = New Commands.CComConnectToController(SessionID, _
                                                             comConnectToController.EncryptedCounter, comConnectToController.CorrectCounterValue)
            propConnectedToController = True
            _Events.Add("Controller has blank session ID.", False)
        ElseIf SessionID = conBlankSessionID Then
            'PC has blank session ID
            comConnectAck = New Commands.CComConnectToController(SessionID, comConnectToController.EncryptedCounter, comConnectToController.CorrectCounterValue)
            propConnectedToController = True
            _Events.Add("PC has blank session ID.", False)
        Else
            'Session mismatch
            comConnectAck = New Commands.CComConnectToController(-1, -1, False)
            ' A mismatch replies with -1 values and marks the link disconnected. Setting False
            ' does not stop the timeout timer.
            propConnectedToController = False
            _Events.Add("PC and Controller have different (non-blank) session IDs.", True)
        End If

        ' Sent after the connected flag is set, so the online-versions request raised by that
        ' setter goes out before this acknowledgement.
        RaiseEvent SendMessageToAppLayer(comConnectAck, 0)

    End Sub
    ''' <summary>
    ''' The new ID is a hash of the current time's text; assigning it through SessionID also
    ''' persists it.
    ''' </summary>
    Private Sub RandomizeSessionID()
        SessionID = VariousFunctions.GenerateHashLong(Now.ToString)
    End Sub
    ''' <summary>
    ''' Lets callers put the PC into the blank-session state; the marker is persisted, so the next
    ''' handshake takes the blank-PC or both-blank branch.
    ''' </summary>
    Public Sub BlankSessionID()
        SessionID = conBlankSessionID
    End Sub
    ''' <summary>
    ''' Read-only public view of the thread-safe connected flag.
    ''' </summary>
    Public ReadOnly Property ControllerConnectionStatus() As Boolean
        Get
            Return propConnectedToController
        End Get
    End Property
    ''' <summary>
    ''' Setting True always restarts the timeout timer. The event, the log entry and the version
    ''' request happen only on a real change.
    ''' </summary>
    Private Property propConnectedToController() As Boolean
        Get
            Return _ConnectedToController.GetValue
        End Get
        Set(ByVal Value As Boolean)
            ' The event and log lines run only when SetValue returns True, which the code treats
            ' as the flag having changed.
            If _ConnectedToController.SetValue(Value, CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                ' Converting a Boolean to TriState gives TriState.True (-1) for True and
                ' TriState.False (0) for False.
                RaiseEvent ConnectedToController(CType(propConnectedToController, TriState))
                If propConnectedToController Then
                    _Events.Add("Connected to Controller.", False)
                    'Send "get online version" command to Controller
                    RaiseEvent SendMessageToAppLayer(New Objects.Commands.CComGetOnlineVersions(0), 0)
                Else
                    _Events.Add("Connection to Controller lost.", False)
                End If
            End If
            ' Also runs when the value did not change, so every synchronisation command that sets
            ' True keeps the link alive.
            If propConnectedToController Then
                myConnectionTimeOutTimer.Restart()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only assignments that change the value touch the database, so setting the same ID again
    ''' costs nothing.
    ''' </summary>
    Private Property SessionID() As Int64
        Get
            Return _SessionID
        End Get
        Set(ByVal Value As Int64)
            If _SessionID <> Value Then
                _SessionID = Value
                'N.B. cannot use FindSingleSettingString here as _SessionID must be set before instances can be created
                '(singleton pattern) so doing this the old fashioned way.
                Dim db As DatabaseManager.CDatabaseManager = DatabaseManager.CDatabaseManager.GetInstance
                Dim rsSessionID As DatabaseManager.CRecordSet = db.GetRecordSet
                ' Same query as the constructor. It adds the SESSIONID row if it is missing,
                ' otherwise it overwrites the existing setting.
                rsSessionID.Open("select * from SETTINGSSTRING where settingname='SESSIONID'", _
                               db.getConnection, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockOptimistic)
                If rsSessionID.RecordCount = 0 Then
                    rsSessionID.AddNew()
                    rsSessionID("settingname") = "SESSIONID"
                End If
                ' The Int64 is stored in a string setting table; the constructor converts it back
                ' with CType to Long.
                rsSessionID("setting") = _SessionID
                rsSessionID.Update()
                rsSessionID.Close()
                rsSessionID = Nothing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the controller's firmware and hardware versions for the command factory and enables
    ''' synchronisation. New Version parses the version text, so malformed text throws here, after
    ''' the gate flag has already been set.
    ''' </summary>
    Public Sub VersionInformation(ByVal VerInfo As Commands.CComGetOnlineVersions)
        ReceivedVersionInformation = True
        ' FirmwareVersion decides, in State and SendPCReadersToController, whether a settings
        ' phase follows the reader phase (1.0.11 and later).
        Commands.CFactory.FirmwareVersion = New Version(VerInfo.FirmwareVersion)
        Commands.CFactory.HardwareVersion = New Version(VerInfo.HardwareVersion)
    End Sub
    ''' <summary>
    ''' Backed by a thread-safe flag; nothing in this class sets it back to False.
    ''' </summary>
    Private Property ReceivedVersionInformation() As Boolean
        Get
            Return _ReceivedVersionInformation.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _ReceivedVersionInformation.SetValue(Value, CThreadSafeMember.ChangeSourceEnum.NotSet)
        End Set
    End Property

    ''' <summary>
    ''' Main entry point for controller commands. Connect commands are handled whether or not
    ''' versions are known; every other command is ignored until version information has arrived.
    ''' Returns the state after handling, so the caller can follow the phase.
    ''' </summary>
    Public Function PerformSynchronisation(ByVal Command As Commands.CComGeneralSynchroniseCommand) As StatesEnum
        If Command.CommandByte = CCommandFrame.CommandBytes.cbConnectToController Then
            ' A connect command with an empty payload is ignored here.
            If Command.PayLoad.Count > 0 Then
                Dim comConnToCont As Commands.CComConnectToController = CType(Command, Commands.CComConnectToController)
                ' Set before the handshake. When this moves the state out of the last sending
                ' phase into NormalExecution, the State setter also sends a synchronise-done
                ' command.
                State = StatesEnum.NormalExecution
                ' The line after this copies the resulting connected flag back into the command
                ' object for code outside this class.
                ConnectToController(comConnToCont)
                'if this command has come from Connect Object, add extra information to command for use outside Connect Object
                CType(Command, Commands.CComConnectToController).ConnectedToController = CType(propConnectedToController, TriState)
            End If
        End If

        ' Nothing below runs until VersionInformation has been called at least once.
        If ReceivedVersionInformation Then
            Select Case Command.CommandByte

                ' The controller pushing one reader record: it is applied to the PC and answered
                ' with Ack or NAck.
                Case CCommandFrame.CommandBytes.cbSynchroniseReader
                    Try
                        ' Clients see the command before it is applied, and also when applying it
                        ' later fails.
                        RaiseEvent SendMessageToClients(Command)
                        propConnectedToController = True
                        ' Entering a GettingInfo state starts nothing in the State setter; it only
                        ' records the phase.
                        State = StatesEnum.ReaderSync_GettingInfoFromController
                        ' The dispatcher can throw for an unknown EEPROM version; the Catch below
                        ' turns that into a NAck reply.
                        Dim Resp As CCommandFrame.Responses = SynchroniseReader(Command)
                        Dim comResp As New Commands.CComSynchroniseReaderResponse(Resp)
                        RaiseEvent SendMessageToAppLayer(comResp, 0)
                    Catch
                        RaiseEvent SendMessageToAppLayer(New Commands.CComSynchroniseReaderResponse(CCommandFrame.Responses.NAck), 0)
                    End Try

                ' Same pattern as readers, except the state is set before clients are notified.
                ' SynchroniseTag reports its own failures as NAck instead of throwing.
                Case CCommandFrame.CommandBytes.cbSynchroniseTag
                    Try
                        State = StatesEnum.TagSync_GettingInfoFromController
                        RaiseEvent SendMessageToClients(Command)
                        propConnectedToController = True
                        Dim Resp As CCommandFrame.Responses = SynchroniseTag(CType(Command, Commands.CComSynchroniseTag))
                        Dim comResp As New Commands.CComSynchroniseTagResponse(Resp)
                        RaiseEvent SendMessageToAppLayer(comResp, 0)
                    Catch
                        RaiseEvent SendMessageToAppLayer(New Commands.CComSynchroniseTagResponse(CCommandFrame.Responses.NAck), 0)
                    End Try

                ' The reply to the PC tag last sent. It is acted on only during the tag sending
                ' phase, and only while a tag list exists.
                Case CCommandFrame.CommandBytes.cbSynchroniseTagReply
                    propConnectedToController = True
                    If State = StatesEnum.TagSync_SendingInfoToController Then
                        If Not alSyncPCTagsToController Is Nothing Then
                            ' On Ack, the tag at the current cursor is marked as delivered before
                            ' the cursor moves on.
                            If CType(Command, Commands.CComSynchroniseTagReply).AckNAck = CCommandFrame.Responses.Ack Then
                                Dim myCurrTagObj As CTagObject = CType(alSyncPCTagsToController(intSyncPCTagsToControllerPointer), CTagObject)
                                'tell tag that it has been sent to controller
                                boolTagSyncAckReceived = True
                                ' For counters 1 to 4, copying current into previous marks the
                                ' PC's counts as sent. SynchroniseTag later adds current minus
                                ' previous to the controller's count, so that difference stays 0
                                ' until the PC changes the counter again.
                                For counterIndex As Integer = 1 To 4
                                    myCurrTagObj.CounterPreviousValue(counterIndex, CThreadSafeMember.ChangeSourceEnum.Controller) = _
                                                 myCurrTagObj.CounterCurrentValue(counterIndex, CThreadSafeMember.ChangeSourceEnum.NotSet)
                                Next
                                ' Cleared with the Controller source, so the tag no longer appears
                                ' among the changes that still need sending.
                                myCurrTagObj.SyncToController(CThreadSafeMember.ChangeSourceEnum.Controller) = False
                            Else
                                ' A NAck leaves the tag's sync flag set, but the call below still
                                ' moves the cursor on to the next tag.
                                boolTagSyncAckReceived = False
                            End If
                            ' Advances the cursor and sends the next tag. Once the list is used
                            ' up, it moves the state on to the reader phase.
                            SendPCTagsToController()
                        End If
                    End If

                ' The reply to the reader last sent. It is handled only while in the reader
                ' sending phase.
                Case CCommandFrame.CommandBytes.cbSynchroniseReaderReply
                    propConnectedToController = True
                    If State = StatesEnum.ReaderSync_SendingInfoToController Then
                        If CType(Command, Commands.CComSynchroniseReaderReply).AckNAck = CCommandFrame.Responses.Ack Then
                            'tell Reader object that it has been sent to controller
                            boolReaderSyncAckReceived = True
                            ' The cursor still points at the reader that was just sent, because
                            ' SendPCReadersToController increments it only on its next call.
                            CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CReader).SyncToController(CThreadSafeMember.ChangeSourceEnum.Controller) = False
                        Else
                            boolReaderSyncAckReceived = False
                        End If
                        ' Advances through the list in the same way. Once the list is used up, it
                        ' moves to the settings phase or to NormalExecution.
                        SendPCReadersToController()
                    End If

                ' The controller pushing its system settings. SynchroniseSettings always returns
                ' Ack, so the NAck path only covers exceptions.
                Case CCommandFrame.CommandBytes.cbSynchroniseSystemSettings
                    Try
                        propConnectedToController = True
                        State = StatesEnum.SystemSync_GettingInfoFromController
                        Dim Resp As CCommandFrame.Responses = SynchroniseSettings(CType(Command, Commands.CComSynchroniseSystemSettings))
                        Dim comResp As New Commands.CComSynchroniseSystemSettingsResponse(Resp)
                        RaiseEvent SendMessageToAppLayer(comResp, 0)
                    Catch
                        'should never get here, but just in case...
                        RaiseEvent SendMessageToAppLayer(New Commands.CComSynchroniseSystemSettingsResponse(CCommandFrame.Responses.NAck), 0)
                    End Try

                ' The reply to settings sent by the PC; SendSettingsToController decides whether
                ' to finish or send again.
                Case CCommandFrame.CommandBytes.cbSynchroniseSystemSettingsReply
                    SendSettingsToController(CType(Command, Commands.CComSynchroniseSystemSettingsReply))

                ' Starts the PC-to-controller direction. It is accepted only when idle or after
                ' the controller has pushed tags; other states ignore it.
                Case CCommandFrame.CommandBytes.cbSynchroniseDone
                    Select Case State
                        Case StatesEnum.NormalExecution, StatesEnum.TagSync_GettingInfoFromController
                            ' The State setter calls SendPCTagsToController at once. If there are
                            ' no changed tags, no readers and no pending settings, this one
                            ' assignment runs through every phase back to NormalExecution and
                            ' sends the synchronise-done command before returning.
                            State = StatesEnum.TagSync_SendingInfoToController
                    End Select

            End Select
        End If
        ' Returns the state after all of the nested transitions above have run.
        Return State
    End Function

    ''' <summary>
    ''' Copies the controller's two system settings into the settings store and echoes the command
    ''' to clients; it never returns NAck.
    ''' </summary>
    Private Function SynchroniseSettings(ByVal comSyncSettings As Commands.CComSynchroniseSystemSettings) As CCommandFrame.Responses
        ' TimedTagsFailToOpen is saved as text, while ControllerAttachesToPC is passed as it is.
        _SettingsMan.SaveSetting(Singletons.CSettingsManager.SettingTypes.TimedTagsFailToOpen, comSyncSettings.TimedTagsFailToOpen.ToString)
        _SettingsMan.SaveSetting(Singletons.CSettingsManager.SettingTypes.ControllerAttachesToPC, _
                                comSyncSettings.ControllerAttachesToPC)
        RaiseEvent SendMessageToClients(comSyncSettings)
        Return CCommandFrame.Responses.Ack
    End Function

    ''' <summary>
    ''' Called with Nothing to start or repeat a send, and with the controller's reply to finish.
    ''' The settings phase ends in NormalExecution only after an Ack, or when nothing is flagged for
    ''' sending.
    ''' </summary>
    Private Sub SendSettingsToController(ByVal comSyncSettingsReply As Commands.CComSynchroniseSystemSettingsReply)
        'get out if there are no settings to send to Controller
        If Not comSyncSettingsReply Is Nothing Then
            If comSyncSettingsReply.AckNAck = CCommandFrame.Responses.Ack Then
                ' Clearing the pending flag before leaving the phase means the next settings phase
                ' sends nothing.
                _SettingsMan.SaveSetting(Singletons.CSettingsManager.SettingTypes.SyncSystemSettingsToController, False)
                ' Leaving SystemSync_SendingInfoToController for NormalExecution makes the State
                ' setter send synchronise-done, for firmware 1.0.11 and later.
                State = StatesEnum.NormalExecution
            Else
                ' A NAck resends the settings through the Nothing path. This repeats for each NAck
                ' while SyncSystemSettingsToController is still set.
                SendSettingsToController(Nothing)
            End If
        Else
            ' Settings are sent only while SyncSystemSettingsToController is True; the outgoing
            ' command is built from the stored values at that moment.
            If CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.SyncSystemSettingsToController), Boolean) Then
                Dim comSyncSettings As New Commands.CComSynchroniseSystemSettings( _
                                                  CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.ControllerAttachesToPC), Boolean), _
                                                  CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.TimedTagsFailToOpen), Boolean))
                RaiseEvent SendMessageToAppLayer(comSyncSettings, 0)
            Else
                ' Nothing to send, so the phase ends here with the same synchronise-done step as
                ' an Ack.
                State = StatesEnum.NormalExecution
            End If
        End If

    End Sub

    Private Const conZeroRemoteHeads As Boolean = False
    ''' <summary>
    ''' Applies one controller tag record to the PC tag store. It returns NAck when the store is not
    ''' loaded or on any exception, and Ack otherwise. This includes records that the trump rule
    ''' skipped.
    ''' </summary>
    Private Function SynchroniseTag(ByVal comSyncTag As Commands.CComSynchroniseTag) As CCommandFrame.Responses
        Try
            ' blnTrumpPC is True only when ContentionResolution converts to exactly 1; it decides
            ' which side wins when both have changes.
            Dim blnTrumpPC As Boolean = CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution), Integer) = 1
            Dim boolNewZeroRemoteHeads As Boolean = conZeroRemoteHeads
            Dim boolSyncToController As Boolean

            'need to get all info to do this that we haven't read into PC yet
            If _TagObjects.Instantiated Then

                ' A deletion on the controller is ignored while the controller is in the
                ' blank-session state, because the PC will be pushing its full tag list to it
                ' anyway.
                If comSyncTag.DeletedFromController Then
                    If Not boolBlankSessionIDOnController Then
                        ' reflect deletion in PC database
                        Dim currTag As CTagObject = _TagObjects.getTagByIndex(comSyncTag.TagIndex)
                        ' The same trump rule as below: the deletion is applied unless the PC tag
                        ' has an unsent change and ContentionResolution is not 1. An index with no
                        ' PC tag is ignored.
                        If Not currTag Is Nothing AndAlso _
                           (currTag.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet) And blnTrumpPC Or _
                           Not currTag.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)) Then
                            ' Marked as deleted with the Controller source rather than removed
                            ' from the store.
                            currTag.Deleted(CThreadSafeMember.ChangeSourceEnum.Controller) = True
                        End If
                    End If
                Else

                    Dim NewTagObjectSameIndexOnController As CTagObject
                    Dim OldTagObjectSameIndexOnPC As CTagObject
                    Dim TagObject As CTagObject
                    ' The tag is looked up by serial number, separately from the slot lookup by
                    ' index below.
                    TagObject = _TagObjects.GetTag(comSyncTag.TagSerialNumber)

                    ' Finds whichever PC tag currently occupies the controller's slot index.
                    NewTagObjectSameIndexOnController = _TagObjects.getTagByIndex(comSyncTag.TagIndex)
                    'Different Serial No's with same index means tag has been deleted on controller
                    If (Not NewTagObjectSameIndexOnController Is Nothing) AndAlso (NewTagObjectSameIndexOnController.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet) <> comSyncTag.TagSerialNumber) Then
                        ' Example: the controller sends serial 200 at index 7, while PC tag 150
                        ' still holds index 7. Tag 150 is moved to index 0 and re-added with the
                        ' Database source, which frees slot 7 for tag 200.
                        OldTagObjectSameIndexOnPC = NewTagObjectSameIndexOnController

                        OldTagObjectSameIndexOnPC.TagIndex(CThreadSafeMember.ChangeSourceEnum.Database) = 0
                        _TagObjects.AddTag(OldTagObjectSameIndexOnPC, CThreadSafeMember.ChangeSourceEnum.Database)

                    End If


                    ' A serial unknown to the PC becomes a new tag object, created and added with
                    ' the Controller source.
                    If TagObject Is Nothing Then
                        TagObject = New CTagObject(comSyncTag.TagSerialNumber, CThreadSafeMember.ChangeSourceEnum.Controller)
                        _TagObjects.AddTag(TagObject, CThreadSafeMember.ChangeSourceEnum.Controller)
                    End If
                    If TagObject.ReaderSettingsCount = 0 Then boolNewZeroRemoteHeads = True 'new tag object, so new settings 
                    ' Read before anything is written, so the trump decision reflects only changes
                    ' the PC made before this record arrived.
                    boolSyncToController = TagObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)
                    ' And binds tighter than Or, so this reads (pending And trump) Or Not pending.
                    ' The controller's data is applied unless the PC tag has an unsent change and
                    ' ContentionResolution is not 1.
                    If boolSyncToController And blnTrumpPC Or Not boolSyncToController Then
                        'Copy info from Controller into PC tag object
                        TagObject.TagRights(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.TagRights
                        ' Despite the name, this field receives the controller's serial-number
                        ' value.
                        TagObject.IdentityNumber(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.IdentityNumber 'actually serial no
                        TagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.TagIndex
                        ' Suspension and free-pass state are copied only when
                        ' SendSuspendInfoToController is True; otherwise the PC keeps its own
                        ' values.
                        TagObject.CurrentAPBLevel(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.APBZoneStatus
                        ' No suspension or free pass if not supporting Time Zones
                        If _SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.SendSuspendInfoToController) = True Then
                            TagObject.Suspended(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.ControllerInterfaceTagSuspended
                            TagObject.OneFreeAPBPass(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.ControllerInterfaceOneFreePass
                        End If

                        If boolNewZeroRemoteHeads Or Not boolNewZeroRemoteHeads Then
                            'Iterate through tag object readers' reader setting objects
                            'Copy info from Controller into PC tag object
                            'Create objects for reader settings objects that don't have one
                            Dim alReaders As ArrayList = _Readers.getOnlineAndDatabaseReaders

                            ' Covers head indices 0 to 31, creating any missing per-head record so
                            ' that all 32 receive the controller's values.
                            For index As Integer = 0 To 31
                                Dim currTagReaderSettingsObject As CTagReaderRecord = TagObject.TagReaderRecords(index)
                                If currTagReaderSettingsObject Is Nothing Then
                                    ' New records are created with False as the third argument,
                                    ' and the head number is set with the Controller source.
                                    currTagReaderSettingsObject = New CTagReaderRecord(TagObject.TagNumber(CThreadSafeMember.ChangeSourceEnum.NotSet), index, False)
                                    currTagReaderSettingsObject.HeadNumber(CThreadSafeMember.ChangeSourceEnum.Controller) = index

                                End If

                                ' Each setting is read per head index from the command, except
                                ' Relay, which takes one value for all heads.
                                currTagReaderSettingsObject.AllowAccess(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.RemoteHeadAssociation(index)
                                currTagReaderSettingsObject.APBEnabled(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.APBEnabled(index)
                                currTagReaderSettingsObject.LimitedUsesCounter(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.LUCounterForHead(index)
                                currTagReaderSettingsObject.APBLevel(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.APBZone(index)
                                currTagReaderSettingsObject.LimitedUsesEnabled(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.LimitedUsesEnabled(index)
                                currTagReaderSettingsObject.APBUpDown(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.APBUpDown(index)
                                currTagReaderSettingsObject.APBStructuredFreefall(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.FreeFallForHead(index)
                                currTagReaderSettingsObject.Relay(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.ControllerInterfaceRelay
                                currTagReaderSettingsObject.OfflineAssociation(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.OfflineHeadAssociation(index)
                                ' Records that already existed are re-added as well, so the tag
                                ' holds the updated object for every head.
                                TagObject.AddReaderSetting(currTagReaderSettingsObject, CThreadSafeMember.ChangeSourceEnum.Controller)

                            Next
                        End If

                        'Copy Lu Counter info into PC tag object. Roll forward correct amount as Controller has looked at errors here.
                        For counterIndex As Integer = 1 To 4
                            ' Keeps uses that the PC counted but has not sent yet. For example,
                            ' controller 10, PC current 7 and PC previous 5 give 10 + 7 - 5 = 12.
                            TagObject.CounterCurrentValue(counterIndex, CThreadSafeMember.ChangeSourceEnum.Controller) = _
                                comSyncTag.LimitedUsesCounterValue(counterIndex) + TagObject.CounterCurrentValue(counterIndex, CThreadSafeMember.ChangeSourceEnum.NotSet) - TagObject.CounterPreviousValue(counterIndex, CThreadSafeMember.ChangeSourceEnum.NotSet)
                        Next
                    ElseIf TagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.NotSet) <> comSyncTag.TagIndex Then
                        ' The PC's data wins, but it still adopts the controller's slot index so
                        ' that later replies and deletions refer to the same slot.
                        TagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncTag.TagIndex
                    End If

                End If

            Else
                ' The tag store must be loaded before controller tags can be merged; otherwise the
                ' controller is told NAck.
                Return CCommandFrame.Responses.NAck
            End If
            Return CCommandFrame.Responses.Ack
        Catch ex As Exception
            ' Any changes applied before the exception remain in place; the controller receives
            ' NAck.
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\GetTagsFromController.txt")
            Return CCommandFrame.Responses.NAck
        End Try
    End Function


    ''' <summary>
    ''' Chooses the overload that matches the EEPROM version stored in the handshake and casts the
    ''' command to it. A cast failure or an unknown version throws out of this function instead of
    ''' returning NAck.
    ''' </summary>
    Private Function SynchroniseReader(ByVal comSyncReader As Commands.CComGeneralSynchroniseCommand) As CCommandFrame.Responses
        Select Case Commands.CFactory.EEPROMVersion
            Case 1
                Return SynchroniseReader(CType(comSyncReader, Commands.CComSynchroniseReaderV1))
            Case 2
                Return SynchroniseReader(CType(comSyncReader, Commands.CComSynchroniseReaderV2))
            Case 3
                Return SynchroniseReader(CType(comSyncReader, Commands.CComSynchroniseReaderV3))
            Case Else
                Throw New ApplicationException("Not coded!!")
        End Select
    End Function
    ''' <summary>
    ''' Each reader overload follows the same rule as tags: controller data is applied unless the PC
    ''' has an unsent change and ContentionResolution is not 1.
    ''' </summary>
    Private Function SynchroniseReader(ByVal comSyncReader As Commands.CComSynchroniseReaderV1) As CCommandFrame.Responses
        ' The V1 layout has no hold-off times, low-voltage level, lock-on-open or brightness, so
        ' those values on the PC are left alone.
        Try
            Dim blnTrumpPC As Boolean = CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution), Integer) = 1
            Dim boolSyncToController As Boolean
            ' The reader is found by the command's head address; an unknown head gets a new object
            ' from CReaderFactory.
            Dim ReaderObject As CReader = _Readers.GetReader(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)
            'Create new reader object if it does not exist
            If ReaderObject Is Nothing Then ReaderObject = CReaderFactory.FromHeadNumber(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)

            ' Read before copying, so the Controller-source writes below cannot affect the trump
            ' decision.
            boolSyncToController = ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)
            'Copy information from command into settings object
            If boolSyncToController And blnTrumpPC Or Not boolSyncToController Then
                ReaderObject.Relay1Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay1Time
                ReaderObject.Door1OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAllowedTime
                ReaderObject.Door1OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenPreWarnTime
                ReaderObject.Door1OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAlarmTime
                ReaderObject.Door1ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1ForcedAlarmTime
                ReaderObject.BuzzerOnTag(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.BuzzerOnTag
                ReaderObject.FRXFirePanic(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FRXFirePanic
                ReaderObject.OnFireAlarmOpenDoor(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmOpenDoor
                ReaderObject.SmartSwitchOnCHDLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnCHDEnabled
                ReaderObject.SmartSwitchOnAlarmLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnAlarmEnabled
                ReaderObject.OnDoor1OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenLocalAlarm
                ReaderObject.OnDoor1OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenExternalAlarm
                ReaderObject.OnDoor1ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedLocalAlarm
                ReaderObject.OnDoor1ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedExternalAlarm
                ReaderObject.OnFireAlarmExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmExternalAlarm
                ReaderObject.OnFireAlarmLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmLocalAlarm
                ReaderObject.OnPanicExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmExternalAlarm
                ReaderObject.OnPanicLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmLocalAlarm
                ReaderObject.AdminTagClearsDoorForced(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.AdminTagClearsDoorForced
                ' Second-door, relay-2 and door-selection settings exist only on CController, the
                ' reader type for the controller itself.
                If TypeOf (ReaderObject) Is CController Then
                    CType(ReaderObject, CController).Relay2Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay2Time
                    CType(ReaderObject, CController).Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAllowedTime
                    CType(ReaderObject, CController).Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenPreWarnTime
                    CType(ReaderObject, CController).Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAlarmTime
                    CType(ReaderObject, CController).Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2ForcedAlarmTime
                    CType(ReaderObject, CController).ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.DoorSenseConfiguration
                    CType(ReaderObject, CController).FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FreeExitDoorSelection
                    CType(ReaderObject, CController).FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FireDoorSelection
                    CType(ReaderObject, CController).OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenExternalAlarm
                    CType(ReaderObject, CController).OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenLocalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedExternalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedLocalAlarm
                    CType(ReaderObject, CController).Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay1LinksChannels
                    CType(ReaderObject, CController).Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay2LinksChannels
                End If
                ' Cleared only when the controller's data was applied; when the PC wins, the
                ' reader keeps its flag and is sent back during the PC-to-controller pass.
                ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.Controller) = False
                'try to save object
                _Readers.UpdateReader(ReaderObject)
            End If
            ' Ack is returned whether the data was applied or the PC's version was kept.
            Return CCommandFrame.Responses.Ack
        Catch ex As Exception
            ' Shares its error file with the other reader overloads.
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\GetReadersFromController.txt")
            Return CCommandFrame.Responses.NAck
        End Try
    End Function
    ''' <summary>
    ''' Same as V1, plus hold-off times, low-voltage level, lock-on-open and, for the controller,
    ''' display brightness.
    ''' </summary>
    Private Function SynchroniseReader(ByVal comSyncReader As Commands.CComSynchroniseReaderV2) As CCommandFrame.Responses
        Try
            Dim blnTrumpPC As Boolean = CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution), Integer) = 1
            Dim boolSyncToController As Boolean
            Dim ReaderObject As CReader = _Readers.GetReader(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)
            'Create new reader object if it does not exist
            If ReaderObject Is Nothing Then ReaderObject = CReaderFactory.FromHeadNumber(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)

            boolSyncToController = ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)
            'Copy information from command into settings object
            If boolSyncToController And blnTrumpPC Or Not boolSyncToController Then
                ReaderObject.Relay1Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay1Time
                ReaderObject.Door1HoldOffTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1HoldOffTime
                ReaderObject.Door1OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAllowedTime
                ReaderObject.Door1OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenPreWarnTime
                ReaderObject.Door1OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAlarmTime
                ReaderObject.Door1ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1ForcedAlarmTime
                ReaderObject.BuzzerOnTag(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.BuzzerOnTag
                ReaderObject.FRXFirePanic(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FRXFirePanic
                ReaderObject.OnFireAlarmOpenDoor(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmOpenDoor
                ReaderObject.SmartSwitchOnCHDLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnCHDEnabled
                ReaderObject.SmartSwitchOnAlarmLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnAlarmEnabled
                ReaderObject.OnDoor1OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenLocalAlarm
                ReaderObject.OnDoor1OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenExternalAlarm
                ReaderObject.OnDoor1ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedLocalAlarm
                ReaderObject.OnDoor1ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedExternalAlarm
                ReaderObject.OnFireAlarmExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmExternalAlarm
                ReaderObject.OnFireAlarmLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmLocalAlarm
                ReaderObject.OnPanicExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmExternalAlarm
                ReaderObject.OnPanicLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmLocalAlarm
                ReaderObject.AdminTagClearsDoorForced(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.AdminTagClearsDoorForced
                ' CType to Byte throws when the value lies outside 0 to 255, and the Catch then
                ' answers NAck.
                ReaderObject.LowVoltageAlarmLevel(CThreadSafeMember.ChangeSourceEnum.Controller) = CType(comSyncReader.LowVoltageAlarmLevel, Byte)
                ReaderObject.LockOnOpen(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.LockOnOpen
                If TypeOf (ReaderObject) Is CController Then
                    CType(ReaderObject, CController).Relay2Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay2Time
                    CType(ReaderObject, CController).Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2HoldOffTime
                    CType(ReaderObject, CController).Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAllowedTime
                    CType(ReaderObject, CController).Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenPreWarnTime
                    CType(ReaderObject, CController).Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAlarmTime
                    CType(ReaderObject, CController).Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2ForcedAlarmTime
                    CType(ReaderObject, CController).ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.DoorSenseConfiguration
                    CType(ReaderObject, CController).FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FreeExitDoorSelection
                    CType(ReaderObject, CController).FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FireDoorSelection
                    CType(ReaderObject, CController).OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenExternalAlarm
                    CType(ReaderObject, CController).OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenLocalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedExternalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedLocalAlarm
                    CType(ReaderObject, CController).Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay1LinksChannels
                    CType(ReaderObject, CController).Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay2LinksChannels
                    CType(ReaderObject, CController).DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.DisplayBrightness
                End If
                ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.Controller) = False
                'try to save object
                _Readers.UpdateReader(ReaderObject)
            End If
            Return CCommandFrame.Responses.Ack
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\GetReadersFromController.txt")
            Return CCommandFrame.Responses.NAck
        End Try
    End Function
    ''' <summary>
    ''' Same as V2, plus door-sense enable, and the relay link bytes are laid out differently on the
    ''' wire.
    ''' </summary>
    Private Function SynchroniseReader(ByVal comSyncReader As Commands.CComSynchroniseReaderV3) As CCommandFrame.Responses
        Try
            Dim blnTrumpPC As Boolean = CType(_SettingsMan.GetSetting(Singletons.CSettingsManager.SettingTypes.ContentionResolution), Integer) = 1
            Dim boolSyncToController As Boolean
            Dim ReaderObject As CReader = _Readers.GetReader(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)
            'Create new reader object if it does not exist
            If ReaderObject Is Nothing Then ReaderObject = CReaderFactory.FromHeadNumber(CType(comSyncReader, Commands.CComSynchroniseReaderParent).HeadAddress)

            boolSyncToController = ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.NotSet)
            'Copy information from command into settings object
            If boolSyncToController And blnTrumpPC Or Not boolSyncToController Then
                ReaderObject.Relay1Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay1Time
                ReaderObject.Door1HoldOffTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1HoldOffTime
                ReaderObject.Door1OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAllowedTime
                ReaderObject.Door1OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenPreWarnTime
                ReaderObject.Door1OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1OpenAlarmTime
                ReaderObject.Door1ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door1ForcedAlarmTime
                ReaderObject.BuzzerOnTag(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.BuzzerOnTag
                ReaderObject.FRXFirePanic(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FRXFirePanic
                ReaderObject.OnFireAlarmOpenDoor(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmOpenDoor
                ReaderObject.SmartSwitchOnCHDLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnCHDEnabled
                ReaderObject.SmartSwitchOnAlarmLine(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.SmartSwitchOnAlarmEnabled
                ReaderObject.OnDoor1OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenLocalAlarm
                ReaderObject.OnDoor1OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1OpenExternalAlarm
                ReaderObject.OnDoor1ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedLocalAlarm
                ReaderObject.OnDoor1ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor1ForcedExternalAlarm
                ReaderObject.OnFireAlarmExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmExternalAlarm
                ReaderObject.OnFireAlarmLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnFireAlarmLocalAlarm
                ReaderObject.OnPanicExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmExternalAlarm
                ReaderObject.OnPanicLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnPanicAlarmLocalAlarm
                ReaderObject.AdminTagClearsDoorForced(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.AdminTagClearsDoorForced
                ReaderObject.LowVoltageAlarmLevel(CThreadSafeMember.ChangeSourceEnum.Controller) = CType(comSyncReader.LowVoltageAlarmLevel, Byte)
                ReaderObject.LockOnOpen(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.LockOnOpen
                ' Applies to every reader type, not only the controller.
                ReaderObject.EnableDoorSense(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.EnableDoorSense
                'controller object only section
                If TypeOf (ReaderObject) Is CController Then
                    CType(ReaderObject, CController).Relay2Time(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Relay2Time
                    CType(ReaderObject, CController).Door2HoldOffTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2HoldOffTime
                    CType(ReaderObject, CController).Door2OpenAllowedTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAllowedTime
                    CType(ReaderObject, CController).Door2OpenPreWarnTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenPreWarnTime
                    CType(ReaderObject, CController).Door2OpenAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2OpenAlarmTime
                    CType(ReaderObject, CController).Door2ForcedAlarmTime(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.Door2ForcedAlarmTime
                    CType(ReaderObject, CController).ControllerDoorSenseConfig(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.DoorSenseConfiguration
                    CType(ReaderObject, CController).FRXDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FreeExitDoorSelection
                    CType(ReaderObject, CController).FireDoorSelection(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.FireDoorSelection
                    CType(ReaderObject, CController).OnDoor2OpenExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenExternalAlarm
                    CType(ReaderObject, CController).OnDoor2OpenLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2OpenLocalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedExternalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedExternalAlarm
                    CType(ReaderObject, CController).OnDoor2ForcedLocalAlarm(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.OnDoor2ForcedLocalAlarm
                    ' Takes bit 0 of each wire byte: bit 0 of Relay1LinksChannels becomes value 1,
                    ' and bit 0 of Relay2LinksChannels becomes value 2. For example, wire 1 and 1
                    ' gives 3, and wire 1 and 0 gives 1.
                    CType(ReaderObject, CController).Relay1LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = CType((2 * (comSyncReader.Relay2LinksChannels And CType(1, Byte)) + (comSyncReader.Relay1LinksChannels And CType(1, Byte))), CReader.DoorSelectionEnum)
                    ' Takes bit 1 of each wire byte in the same way; division binds tighter than
                    ' +, so only the Relay1 term is halved. For example, wire Relay1=2 and
                    ' Relay2=2 gives 2 + 1 = 3, and wire Relay1=3 and Relay2=0 gives 1.
                    CType(ReaderObject, CController).Relay2LinksChannels(CThreadSafeMember.ChangeSourceEnum.Controller) = CType((comSyncReader.Relay2LinksChannels And CType(2, Byte)) + (comSyncReader.Relay1LinksChannels And CType(2, Byte)) / 2, CReader.DoorSelectionEnum)
                    CType(ReaderObject, CController).DisplayBrightness(CThreadSafeMember.ChangeSourceEnum.Controller) = comSyncReader.DisplayBrightness
                End If
                ' Cleared only on the path that applied the controller's data, as in the other
                ' overloads.
                ReaderObject.SyncToController(CThreadSafeMember.ChangeSourceEnum.Controller) = False
                'try to save object
                _Readers.UpdateReader(ReaderObject)
            End If
            Return CCommandFrame.Responses.Ack
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\GetReadersFromController.txt")
            Return CCommandFrame.Responses.NAck
        End Try
    End Function

    ''' <summary>
    ''' Sends one changed reader per call: the first call of a pass builds the list, and each reader
    ''' reply calls this again to send the next one. When the list is used up, the state moves on.
    ''' </summary>
    Private Sub SendPCReadersToController()
        Try
            'Create synchronisation array if it is empty
            If alSyncPCReadersToController Is Nothing Then
                ' Only readers that changed with respect to the controller are sent; there is no
                ' send-everything mode like the one for tags.
                alSyncPCReadersToController = _Readers.getChangedReadersWRTController
                ' Interlocked keeps the cursor updates atomic. Reset and increment are the only
                ' writes to the cursor.
                Interlocked.Exchange(intSyncPCReadersToControllerPointer, 0)
            Else
                ' Incrementing here means the reply handler must run before this, while the cursor
                ' still points at the record that was answered.
                Interlocked.Increment(intSyncPCReadersToControllerPointer)
            End If
            'If there are readers to send, send the next one 
            If Not alSyncPCReadersToController Is Nothing AndAlso _
               intSyncPCReadersToControllerPointer < alSyncPCReadersToController.Count Then
                Dim comSyncReader As Commands.CComGeneralSynchroniseCommand = Nothing
                ' The record is encoded in the same version layout used for decoding. A
                ' CController is passed to the constructor overload that takes it, so the
                ' second-door fields are included.
                Select Case Commands.CFactory.EEPROMVersion
                    Case 1
                        If TypeOf (alSyncPCReadersToController(intSyncPCReadersToControllerPointer)) Is CController Then
                            comSyncReader = New Commands.CComSynchroniseReaderV1(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CController))
                        Else
                            comSyncReader = New Commands.CComSynchroniseReaderV1(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CReader))
                        End If
                    Case 2
                        If TypeOf (alSyncPCReadersToController(intSyncPCReadersToControllerPointer)) Is CController Then
                            comSyncReader = New Commands.CComSynchroniseReaderV2(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CController))
                        Else
                            comSyncReader = New Commands.CComSynchroniseReaderV2(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CReader))
                        End If
                    Case 3
                        If TypeOf (alSyncPCReadersToController(intSyncPCReadersToControllerPointer)) Is CController Then
                            comSyncReader = New Commands.CComSynchroniseReaderV3(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CController))
                        Else
                            comSyncReader = New Commands.CComSynchroniseReaderV3(CType(alSyncPCReadersToController(intSyncPCReadersToControllerPointer), CReader))
                        End If
                End Select
                ' The controller's reply comes back through the cbSynchroniseReaderReply case,
                ' which calls this method again.
                RaiseEvent SendMessageToAppLayer(comSyncReader, 0)
            Else
                'No readers to send - synchronisation complete
                alSyncPCReadersToController = Nothing
                ' Firmware earlier than 1.0.11 has no settings phase, so the pass ends here. For
                ' example, 1.0.10 compared with 1.0.11 is negative, so the state goes straight to
                ' NormalExecution.
                If Commands.CFactory.FirmwareVersion.CompareTo(New Version(1, 0, 11)) < 0 Then
                    State = StatesEnum.NormalExecution
                Else
                    ' The State setter calls SendSettingsToController(Nothing) as soon as this
                    ' phase is entered.
                    State = StatesEnum.SystemSync_SendingInfoToController
                End If
            End If
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\SendReadersToController.txt")
        End Try
    End Sub
    ''' <summary>
    ''' Sends one PC tag per call, in the same way as readers. A list that is used up moves the
    ''' state on to the reader phase, which sends the first reader at once.
    ''' </summary>
    Private Sub SendPCTagsToController()
        Try
            'Try to create new Tags to send array if there isn't one
            If alSyncPCTagsToController Is Nothing Then
                'If doing synchronisation due to session mismatch, then send all tags instead of just ones changed
                'wrt Controller
                If boolBlankSessionIDOnController Then
                    ' Used after a handshake in which the controller reported a blank session:
                    ' every tag is sent, and the flag is cleared so the next pass goes back to
                    ' sending only changed tags.
                    alSyncPCTagsToController = _TagObjects.GetAllTags(True)
                    boolBlankSessionIDOnController = False
                Else
                    ' In the normal case, only tags changed with respect to the controller are
                    ' sent.
                    alSyncPCTagsToController = _TagObjects.getChangedTagsWRTController
                End If
                ' Each new pass starts at the first entry.
                Interlocked.Exchange(intSyncPCTagsToControllerPointer, 0)
            Else
                ' Moves past the tag whose reply was just handled, whether that reply was Ack or
                ' NAck.
                Interlocked.Increment(intSyncPCTagsToControllerPointer)
            End If

            'Send next tag
            If intSyncPCTagsToControllerPointer < alSyncPCTagsToController.Count Then
                Dim currPCTagObject As CTagObject = CType(alSyncPCTagsToController(intSyncPCTagsToControllerPointer), CTagObject)
                'make a blank tag command if the tag object has been deleted
                If currPCTagObject.Deleted(CThreadSafeMember.ChangeSourceEnum.NotSet) Then
                    RaiseEvent SendMessageToAppLayer(New Commands.CComSynchroniseTag(currPCTagObject.TagIndex(CThreadSafeMember.ChangeSourceEnum.NotSet), True), 0)
                Else
                    ' Live tags are encoded from the tag object itself; the reply comes back
                    ' through cbSynchroniseTagReply.
                    Dim comSyncTag As New Commands.CComSynchroniseTag(currPCTagObject)
                    RaiseEvent SendMessageToAppLayer(comSyncTag, 0)
                End If
            Else
                'No tags to send - synchronisation has moved on to doing readers
                alSyncPCTagsToController = Nothing 'necessary for Controllers v1.0.15 and v1.0.16 - the tag delete bug fix
                ' The State setter then calls SendPCReadersToController at once, continuing the
                ' chain in the same call.
                State = StatesEnum.ReaderSync_SendingInfoToController
            End If
        Catch ex As Exception
            ' Errors are logged to a file only; the state is left where it was, and no message is
            ' sent.
            Singletons.CErrorManager.WriteToFile(ex.Message & ControlChars.NewLine & ex.StackTrace, "c:\SendDBTagsToControllerErrors.txt")
        End Try


    End Sub

    ''' <summary>
    ''' The GettingInfo states mark a push from the controller to the PC, and the SendingInfo states
    ''' mark the PC pushing back. Only entering a SendingInfo state triggers a send.
    ''' </summary>
    Public Enum StatesEnum
        NormalExecution
        TagSync_GettingInfoFromController
        TagSync_SendingInfoToController
        ReaderSync_SendingInfoToController
        ReaderSync_GettingInfoFromController
        SystemSync_SendingInfoToController
        SystemSync_GettingInfoFromController
    End Enum
    ''' <summary>
    ''' Assigning a new value can send synchronise-done and start the next send. Because of that,
    ''' one assignment can chain several phases through nested calls; assigning the current value
    ''' does nothing.
    ''' </summary>
    Private Property State() As StatesEnum
        Get
            Return _State
        End Get
        Set(ByVal Value As StatesEnum)
            Dim blnDoFinished As Boolean
            ' Only a real change runs the logic below. Re-entering the same phase does not restart
            ' its send.
            If State <> Value Then
                ' CFactory.FirmwareVersion must already have been set by VersionInformation before
                ' any real state change reaches this comparison.
                If Commands.CFactory.FirmwareVersion.CompareTo(New Version(1, 0, 11)) < 0 Then
                    ' Before 1.0.11 the last sending phase is readers, so leaving it for
                    ' NormalExecution completes the synchronisation.
                    If _State = StatesEnum.ReaderSync_SendingInfoToController And Value = StatesEnum.NormalExecution Then
                        blnDoFinished = True
                    End If
                ElseIf _State = StatesEnum.SystemSync_SendingInfoToController And Value = StatesEnum.NormalExecution Then
                    ' From 1.0.11, the settings phase is last, and leaving it for NormalExecution
                    ' completes the synchronisation.
                    blnDoFinished = True
                End If
                If blnDoFinished Then
                    ' Synchronise-done goes out before the new state is stored and before any send
                    ' for the new phase.
                    RaiseEvent SendMessageToAppLayer(New Commands.CComSynchroniseDone(), 0)
                End If

                ' Stored before the Select, so nested State assignments made by the send calls
                ' compare against the new phase.
                _State = Value
                Select Case _State
                    ' Entering a sending phase sends its first record immediately; later records
                    ' are driven by the controller's replies.
                    Case StatesEnum.TagSync_SendingInfoToController
                        SendPCTagsToController()
                    Case StatesEnum.ReaderSync_SendingInfoToController
                        SendPCReadersToController()
                    Case StatesEnum.SystemSync_SendingInfoToController
                        ' Nothing asks SendSettingsToController to check the pending flag, then
                        ' either send the settings or finish at once.
                        SendSettingsToController(Nothing)
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs when no activity has restarted the timer within its interval, and marks the link lost.
    ''' </summary>
    Private Sub myConnectionTimeOutTimer_Elapsed( _
                                      ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) _
                                      Handles myConnectionTimeOutTimer.Elapsed
        ' Stops further Elapsed events; it is switched back on only by a later Restart when the
        ' link is marked connected.
        myConnectionTimeOutTimer.Enabled = False
        ' Raises ConnectedToController with False and logs the loss, if the flag was still set.
        propConnectedToController = False
        ' Raised after the connected flag has been cleared, so handlers see the disconnected
        ' state.
        RaiseEvent ConnectionTimedOut()

    End Sub
End Class
