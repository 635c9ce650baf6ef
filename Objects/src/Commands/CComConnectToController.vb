Imports Singletons
Imports Singletons.CSettingsManager

Namespace Commands
    ''' <summary>
    ''' Outgoing, this is either a serial-number request or a session ID with a counter. Incoming,
    ''' it holds a session ID, then an optional decrypted counter, product code and versions.
    ''' </summary>
    <System.Serializable()> Public Class CComConnectToController
        Inherits CComGeneralSynchroniseCommand

        Public Const AllowedRange As Integer = 5
        Private _CorrectCounterValue As Boolean = False
        ''' <summary>
        ''' Stays False until a status constructor or the setter changes it.
        ''' </summary>
        Private _ConnectedToController As TriState = TriState.False

        Public Sub New(ByVal SessionID As Long, Optional ByVal CounterValue As Long = -1, Optional ByVal CorrectCounterValue As Boolean = False)
            ' A SessionID of -1 sends only a single zero byte. Any other value sends a 1 byte, a
            ' four-byte session ID and a four-byte counter.
            If SessionID = -1 Then
                'Basically send a request for the serial number, CounterValue will be ignored
                PushPayload(0, 1) 'Byte 1 starting (0)
            Else
                PushPayload(1, 1) 'Byte 1 starting (0)
                PushPayload(SessionID, 4) 'Byte 2 starting (0)
                'Put an aritificial Counter in until we know that we get to the server
                If CorrectCounterValue = True Then 'Do we use the value given
                    PushPayload(CounterValue, 4) 'Not encrypted as yet, will be encrypted when sent on the line
                Else
                    ' CounterValue is ignored here and zero is sent in its place.
                    PushPayload(0, 4)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds no payload and only records connection state. CType maps True to -1 and False to
        ''' 0, which are TriState.True and TriState.False.
        ''' </summary>
        Public Sub New(ByVal ConnectionStatus As Boolean)
            _ConnectedToController = CType(ConnectionStatus, TriState)
        End Sub

        Public Sub New(ByVal ConnectionStatus As TriState)
            _ConnectedToController = ConnectionStatus
        End Sub

        ''' <summary>
        ''' The four-byte session ID follows the command byte; the later fields are present only if
        ''' the frame is long enough.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes)
            PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 1, 4))
            'The following is the encrypted 4 bytes coming in from serial port
            If FrameBytes.GetByteLength > 5 Then
                Dim EncryptedValue As New CFrame(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 5, 4)) 'Get the counter value
                EncryptedValue.SetFrame = EncryptDecrypt.Decrypt2(EncryptedValue.GetByteArray, 1147570346) 'The master incrementing counter value on the controller, convert to our little earned counter
                PushPayload(EncryptedValue)
            End If
            ' Any frame passing this test also passed the counter test, so the product code always
            ' lands at index 2 as CommandInformation expects.
            If FrameBytes.GetByteLength > 9 Then
                PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 9, 1)) 'Push the controller product code, first character
                PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 10, 1)) 'Push the controller product code, second character
                PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 11, 1)) 'Push the controller product code, third character
                PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 12, 1)) 'Push the controller major version
                PushPayload(FrameBytes.GetByteArray(CCommandFrame.CommandStartPosition + 13)) 'Push the controller eeprom version
                ' Every reply carrying these fields overwrites the stored settings.
                CSettingsManager.GetInstance.SaveSetting(SettingTypes.ControllerMajorVersion, Me.ControllerMajorVersion)
                CSettingsManager.GetInstance.SaveSetting(SettingTypes.ControllerEEPROMVersion, Me.ControllerEEPROMVersion)
            End If
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbConnectToController
            End Get
        End Property

        Public ReadOnly Property SessionID() As Long
            Get
                Return Me._Payload.Item(CommandInformation.SessionID).FrameValue
            End Get
        End Property

        Public ReadOnly Property Counter() As Long
            Get
                ' A one-byte first entry is the flag of a command built for sending, so the counter
                ' sits one place later. If no counter entry exists, 0 is returned instead of reading
                ' a missing entry.
                Dim Index As Integer = CommandInformation.Counter
                If Me._Payload.Count > 0 AndAlso Me._Payload.Item(0).GetByteLength = 1 Then Index += 1
                If Me._Payload.Count > Index Then
                    Return Me._Payload.Item(Index).FrameValue
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property EncryptedCounter() As Long
            Get
                ' Packs Counter into four bytes and runs Decrypt2 with the same key used when
                ' parsing replies.
                Dim NewFrame As New CFrame
                NewFrame.AppendWord(Counter, 4)
                NewFrame.SetFrame = EncryptDecrypt.Decrypt2(NewFrame.GetByteArray, 1147570346)
                Return NewFrame.FrameValue
            End Get
        End Property

        ''' <summary>
        ''' Changed only through this setter, never by the constructor parameter of the same name.
        ''' </summary>
        Public Property CorrectCounterValue() As Boolean
            Get
                Return _CorrectCounterValue
            End Get
            Set(ByVal value As Boolean)
                _CorrectCounterValue = value
            End Set
        End Property

        Public Property ConnectedToController() As TriState
            Get
                Return _ConnectedToController
            End Get
            Set(ByVal value As TriState)
                _ConnectedToController = value
            End Set
        End Property

        Public ReadOnly Property ControllerMajorVersion() As Integer
            Get
                Dim Version As Integer
                ' If the entry cannot be read, as with a short reply, 1 is returned instead.
                Try
                    Version = CType(Me._Payload.Item(CommandInformation.MajorVersion).FrameValue, Integer)
                Catch
                    Version = 1 'Original Software Version Number
                End Try
                Return Version
            End Get
        End Property

        Public ReadOnly Property ControllerEEPROMVersion() As Integer
            Get
                Dim Version As Integer
                ' If the entry cannot be read, as with a short reply, 1 is returned instead.
                Try
                    Version = CType(Me._Payload.Item(CommandInformation.EEPROMVersion).FrameValue, Integer)
                Catch
                    Version = 1 'Original Software Version Number
                End Try
                Return Version
            End Get
        End Property

        Public ReadOnly Property ControllerProductCode() As String
            Get
                Dim Code As String
                ' Falls back to "---" when any of the three code entries cannot be read.
                Try
                    Code = Chr(CType(Me._Payload.Item(CommandInformation.ProductCode1).FrameValue, Integer)) & Chr(CType(Me._Payload.Item(CommandInformation.ProductCode2).FrameValue, Integer)) & Chr(CType(Me._Payload.Item(CommandInformation.ProductCode3).FrameValue, Integer))
                Catch
                    Code = "---"
                End Try
                Return Code
            End Get
        End Property

        ''' <summary>
        ''' Order must match the push order in the frame constructor. Counter must stay at index 1,
        ''' because the Counter property tests Count against this index.
        ''' </summary>
        Private Enum CommandInformation
            SessionID
            Counter
            ProductCode1
            ProductCode2
            ProductCode3
            MajorVersion
            EEPROMVersion
        End Enum
    End Class
End Namespace
