' Decodes a head status frame into flag bits and an optional tag serial, then holds the access
' decision and reasons that other code attaches to it afterwards. The CFrame constructor pushes
' the head number, three flag bytes and, depending on the tag bits in the first flag byte, the tag
' data into the base payload, and the read-only properties index that payload through
' CommandInformation. Access results come in only through AccessAllowed, SetAccessAllowedReason
' and SetAccessDeniedReason, which build up bit flags and text that the reason properties format
' on read. A head address of 0 marks the controller, and only the controller exposes the door-2
' bits of the third flag byte.
Namespace Commands


    <Serializable()> _
    Public Class CComHeadStatusRequest
        Inherits CCommandFrame

#Region "  Constructors"
        ''' <summary>
        ''' Frame layout read here: byte 1 is the head number, bytes 2 to 4 are the three flag
        ''' bytes, and tag data starts at byte 5. Payload entries 0 to 3 are therefore the head and
        ''' flags, and entry 4 is the tag serial of whichever kind is present.
        ''' </summary>
        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            Try
                'Get Frame Data
                PushPayload(FrameBytes.GetByteArray(1, 1))

                ' HeadAddress reads payload entry 0, so this test relies on the head number having
                ' just been pushed.
                If HeadAddress = 0 Then
                    _isController = True
                End If
                'load flags
                PushPayload(FrameBytes.GetByteArray(2, 1))
                PushPayload(FrameBytes.GetByteArray(3, 1))
                PushPayload(FrameBytes.GetByteArray(4, 1))

                ' Only the two tag bits are kept: 0 means no tag, 1 a CenturionTagPresent serial,
                ' 2 a PhantomTagPresent serial. If both bits are set (3), no case matches,
                ' _tagAttached keeps its default None, and no tag bytes are read.
                Select Case (FlagByte1 And (FlagByte1Enum.CenturionTagPresent Or FlagByte1Enum.PhantomTagPresent))
                    Case 0
                        _tagAttached = SerialsAttached.None
                    Case FlagByte1Enum.CenturionTagPresent
                        _tagAttached = SerialsAttached.Centurion
                        'load centurion serial
                        PushPayload(FrameBytes.GetByteArray(5, 4))
                        ' load reserverd byte (checksum byte = original Frame length byte)
                        PushPayload(FrameBytes.GetByteArray(9, 1))
                        ' The checksum, drawer value and message data are pushed only when the
                        ' frame runs past byte 10; a frame of exactly 10 bytes ends at the
                        ' reserved byte.
                        If FrameBytes.GetByteLength > 10 Then
                            ' load checksum byte
                            PushPayload(FrameBytes.GetByteArray(10, 1))
                            'load the drawer value
                            PushPayload(FrameBytes.GetByteArray(11, 2))
                            'load message data
                            PushPayload(FrameBytes.GetByteArray(13, -1))
                        End If
                    Case FlagByte1Enum.PhantomTagPresent
                        _tagAttached = SerialsAttached.Phantom
                        ' Takes the bytes from frame byte 5 onward (length argument -1) as one
                        ' payload entry, whose FrameValue TagSerialNumber returns unchanged.
                        PushPayload(FrameBytes.GetByteArray(5, -1))
                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

#Region "  Data"

        ''' <summary>
        ''' Set only in the constructor; it stays None (0) unless exactly one tag bit was
        ''' recognised.
        ''' </summary>
        Private _tagAttached As SerialsAttached
        ''' <summary>
        ''' Holds the denial bits built up so far. Starting at Access_Allowed (0) means no denial
        ''' bit is set until SetAccessDeniedReason ORs one in.
        ''' </summary>
        Private _AccessDeniedReason As AccessDeniedReasonEnum = AccessDeniedReasonEnum.Access_Allowed
        Private _AccessAllowedReason As AccessAllowedInfoEnum = 0
        Private _VerboseAccessDeniedReason As String
        Private _VerboseAccessAllowedReason As String
        ''' <summary>
        ''' True when the head address is 0; the door-2 properties return their bits only when this
        ''' is set.
        ''' </summary>
        Private _isController As Boolean = False
        Private _AckError As DatabaseManager.CDatabaseManager.AckErrorsEnum
        ''' <summary>
        ''' Set by callers; AccessAllowedInfo and ShortAccessDeniedReason change their output
        ''' depending on it.
        ''' </summary>
        Private _AccessAllowed As Boolean = False

#End Region

#Region "  Properties"
        Public Property AckStatus() As DatabaseManager.CDatabaseManager.AckErrorsEnum
            Get
                Return _AckError
            End Get
            Set(ByVal Value As DatabaseManager.CDatabaseManager.AckErrorsEnum)
                _AckError = Value
            End Set
        End Property

        ''' <summary>
        ''' The three flag getters convert the raw single-byte payload value to the matching Flags
        ''' enum so each Is property can mask one bit.
        ''' </summary>
        Private ReadOnly Property FlagByte1() As FlagByte1Enum
            Get
                Return _Payload(CommandInformation.ciFlagByte1).FrameValue
            End Get
        End Property

        Private ReadOnly Property FlagByte2() As FlagByte2Enum
            Get
                Return _Payload(CommandInformation.ciFlagByte2).FrameValue
            End Get
        End Property

        Private ReadOnly Property FlagByte3() As FlagByte3Enum
            Get
                Return _Payload(CommandInformation.ciFlagByte3).FrameValue
            End Get
        End Property

        '' // Flag Byte 1 // ''
        Public ReadOnly Property IsFireInputActivated() As Boolean
            Get
                ' In the first flag byte, bits 0 and 1 are the tag-present bits used by the
                ' constructor; bits 2 to 7 are the inputs and door-1 state tested by these
                ' properties.
                Return ((FlagByte1 And FlagByte1Enum.FireInputActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsPanicInputActivated() As Boolean
            Get
                Return ((FlagByte1 And FlagByte1Enum.PanicInputActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsDoor1ForcedOpen() As Boolean
            Get
                Return ((FlagByte1 And FlagByte1Enum.Door1ForcedOpen) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsDoor1Open() As Boolean
            Get
                Return ((FlagByte1 And FlagByte1Enum.Door1Open) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsRelay1Activated() As Boolean
            Get
                Return ((FlagByte1 And FlagByte1Enum.Relay1Activated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsFRXInputActivated() As Boolean
            Get
                Return ((FlagByte1 And FlagByte1Enum.FreeExitInputActivated) <> 0)
            End Get
        End Property

        '' // Flag Byte 2 // ''
        Public ReadOnly Property IsVoltageBelowWarningLevel() As Boolean
            Get
                ' Second flag byte: voltage warnings, door-1 alarms, the two auxiliary outputs and
                ' find-me, one bit each.
                Return ((FlagByte2 And FlagByte2Enum.VoltageBelowWarningLevel) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsVoltageTooLow() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.VoltageTooLow) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsVoltageTooHigh() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.VoltageTooHigh) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsDoor1OpenPreWarnAlarmActivated() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.Door1OpenPreWarnAlarmActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsDoor1OpenAlarmActivated() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.Door1OpenAlarmActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsNormalAuxilliaryOutputActivated() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.NormalAuxilliaryOutputActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsSmartAuxilliaryOutputActivated() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.SmartAuxilliaryOutputActivated) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsFindMeActivated() As Boolean
            Get
                Return ((FlagByte2 And FlagByte2Enum.FindMeActivated) <> 0)
            End Get
        End Property

        '' // Flag Byte 3 // ''
        Public ReadOnly Property IsEEPROMBusyWriting() As Boolean
            Get
                ' Third flag byte: bits 0 to 2 report device errors for any head; bits 3 to 7 hold
                ' the door-2 state.
                Return ((FlagByte3 And FlagByte3Enum.EEPROMBusyWriting) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsEEPROMError() As Boolean
            Get
                Return ((FlagByte3 And FlagByte3Enum.EEPROMError) <> 0)
            End Get
        End Property
        Public ReadOnly Property IsASICError() As Boolean
            Get
                Return ((FlagByte3 And FlagByte3Enum.ASICError) <> 0)
            End Get
        End Property
        ''' <summary>
        ''' Door-2 bits are reported only for the controller; for any other head these properties
        ''' return False even if the bit is set in the frame.
        ''' </summary>
        Public ReadOnly Property IsDoor2OpenAlarmActivated() As Boolean
            Get
                If _isController Then
                    Return ((FlagByte3 And FlagByte3Enum.Door2OpenAlarmActivated) <> 0)
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property IsDoor2OpenPreWarnAlarmActivated() As Boolean
            Get
                If _isController Then
                    Return ((FlagByte3 And FlagByte3Enum.Door2OpenPreWarnAlarmActivated) <> 0)
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property IsDoor2ForcedOpen() As Boolean
            Get
                If _isController Then
                    Return ((FlagByte3 And FlagByte3Enum.Door2ForcedOpen) <> 0)
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property IsDoor2Open() As Boolean
            Get
                If _isController Then
                    Return ((FlagByte3 And FlagByte3Enum.Door2Open) <> 0)
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property IsRelay2Activated() As Boolean
            Get
                If _isController Then
                    Return ((FlagByte3 And FlagByte3Enum.Relay2Activated) <> 0)
                End If
                Return False
            End Get
        End Property


        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbHeadStatusRequest
            End Get
        End Property

        Public Property AccessAllowed() As Boolean
            Get
                Return _AccessAllowed
            End Get
            Set(ByVal value As Boolean)
                _AccessAllowed = value
            End Set
        End Property

        ''' <summary>
        ''' ORs the reason into the flags and appends its enum name, with underscores turned into
        ''' spaces, plus optional extra text and a trailing ", ". For example, APB_Enabled with
        ''' "zone 2" and then Time_Lock_Enabled gives flags 512 Or 32 = 544 and the text "APB
        ''' Enabled: zone 2, Time Lock Enabled, ", which VerboseAccessAllowedReason trims. Repeating
        ''' a reason leaves the flags unchanged but appends its text again. Always returns True.
        ''' </summary>
        Public Function SetAccessAllowedReason(ByVal AllowedReason As AccessAllowedInfoEnum, Optional ByVal AdditionalInformation As String = "") As Boolean
            _AccessAllowedReason = _AccessAllowedReason Or AllowedReason
            _VerboseAccessAllowedReason &= AllowedReason.ToString.Replace("_", " ")
            If AdditionalInformation <> String.Empty Then
                _VerboseAccessAllowedReason &= ": " & AdditionalInformation
            End If
            _VerboseAccessAllowedReason &= ", "
            Return True
        End Function

        ''' <summary>
        ''' Builds up denials the same way, but uses the caller's explanation word for word instead
        ''' of the enum name. It does not touch AccessAllowed and always returns False.
        ''' </summary>
        Public Function SetAccessDeniedReason(ByVal DeniedReason As AccessDeniedReasonEnum, ByVal DeniedExplanation As String) As Boolean
            _AccessDeniedReason = _AccessDeniedReason Or DeniedReason
            _VerboseAccessDeniedReason &= DeniedExplanation & ", "
            Return False
        End Function

        ''' <summary>
        ''' Adds bit 32768, the value of AccessAllowedInfoEnum.Access_Allowed, when AccessAllowed is
        ''' True, so the earlier example of 544 becomes 33312.
        ''' </summary>
        Public ReadOnly Property AccessAllowedInfo() As Integer
            Get
                If AccessAllowed Then
                    Return _AccessAllowedReason Or 32768
                Else
                    Return _AccessAllowedReason
                End If
            End Get
        End Property

        Public ReadOnly Property AccessDenied() As Integer
            Get
                Return _AccessDeniedReason
            End Get
        End Property

        ''' <summary>
        ''' TrimEnd strips any trailing run of spaces and commas, removing the last ", " separator;
        ''' an explanation that itself ends in a comma or space loses those characters too. With
        ''' nothing set, the result is an empty string.
        ''' </summary>
        Public ReadOnly Property VerboseAccessDeniedReason() As String
            Get
                If _VerboseAccessDeniedReason IsNot Nothing Then
                    Return _VerboseAccessDeniedReason.TrimEnd(New Char() {" "c, ","c})
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property VerboseAccessAllowedReason() As String
            Get
                If _VerboseAccessAllowedReason IsNot Nothing Then
                    Return _VerboseAccessAllowedReason.TrimEnd(New Char() {" "c, ","c})
                End If
                Return String.Empty

            End Get
        End Property
        ''' <summary>
        ''' When access is allowed, the denial flags are ignored. Otherwise each set bit adds a
        ''' fixed phrase, in the order of the If chain rather than bit order, so 512 Or 16 gives
        ''' "APB rules violated, Suspended". Timed_APB_Expired has no phrase here, so a value
        ''' holding only that bit reads "No reason set".
        ''' </summary>
        Public ReadOnly Property ShortAccessDeniedReason() As String
            Get
                If AccessAllowed Then
                    Return "Access Granted"
                Else
                    Dim msg As String

                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Timed_APB_Violated) = AccessDeniedReasonEnum.Timed_APB_Violated Then msg &= "Timed APB violated, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.APB_Violated) = AccessDeniedReasonEnum.APB_Violated Then msg &= "APB rules violated, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Reader_Access_Disabled) = AccessDeniedReasonEnum.Reader_Access_Disabled Then msg &= "Access to reader disallowed, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Limited_Uses_Exhausted) = AccessDeniedReasonEnum.Limited_Uses_Exhausted Then msg &= "Limited uses exhausted, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Time_Barred) = AccessDeniedReasonEnum.Time_Barred Then msg &= "Time-barred, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Tag_Not_In_PC_Database) = AccessDeniedReasonEnum.Tag_Not_In_PC_Database Then msg &= "Tag not in PC Database, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Time_Locked) = AccessDeniedReasonEnum.Time_Locked Then msg &= "Time locked, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Tag_Not_In_Controller) = AccessDeniedReasonEnum.Tag_Not_In_Controller Then msg &= "Tag not in controller, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Tag_Waiting_To_Be_Deleted) = AccessDeniedReasonEnum.Tag_Waiting_To_Be_Deleted Then msg &= "Tag waiting to be deleted, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Phantom_Tag) = AccessDeniedReasonEnum.Phantom_Tag Then msg &= "Non Centurion Tag, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Tag_Suspended) = AccessDeniedReasonEnum.Tag_Suspended Then msg &= "Suspended, "
                    If (_AccessDeniedReason And AccessDeniedReasonEnum.Tag_Expired) = AccessDeniedReasonEnum.Tag_Expired Then msg &= "Expired, "
                    ' msg starts as Nothing, and Visual Basic string comparison treats Nothing as
                    ' equal to String.Empty, so this also catches the case where no bit matched.
                    If msg = String.Empty Then msg = "No reason set"
                    Return msg.TrimEnd(New Char() {" "c, ","c})
                End If
            End Get
        End Property

        Public ReadOnly Property TagType() As SerialsAttached
            Get
                Return _tagAttached
            End Get
        End Property

        Public ReadOnly Property TagAttached() As Boolean
            Get
                If _tagAttached = SerialsAttached.None Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A Centurion serial is passed through EncryptTagSerial before it is returned, a Phantom
        ''' serial is returned as stored, and no tag gives 0.
        ''' </summary>
        Public ReadOnly Property TagSerialNumber() As Long
            Get
                Select Case _tagAttached
                    Case SerialsAttached.Centurion
                        Return EncryptTagSerial(_Payload(CommandInformation.ciCenturionTag).FrameValue)
                    Case SerialsAttached.Phantom
                        Return _Payload(CommandInformation.ciPhantomTag).FrameValue
                End Select
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

#End Region

#Region "  Enumerations"
        ''' <summary>
        ''' Payload indices; both tag kinds map to 4 because the constructor pushes at most one of
        ''' them, right after the three flag entries.
        ''' </summary>
        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
            ciFlagByte1 = 1
            ciFlagByte2 = 2
            ciFlagByte3 = 3
            ciCenturionTag = 4
            ciPhantomTag = 4
        End Enum

        <Flags()> _
        Public Enum FlagByte1Enum As Integer
            CenturionTagPresent = 1
            PhantomTagPresent = 2
            FireInputActivated = 4
            PanicInputActivated = 8
            Door1ForcedOpen = 16
            Door1Open = 32
            Relay1Activated = 64
            FreeExitInputActivated = 128
        End Enum

        <Flags()> _
        Public Enum FlagByte2Enum As Integer
            VoltageBelowWarningLevel = 1
            VoltageTooLow = 2
            VoltageTooHigh = 4
            Door1OpenPreWarnAlarmActivated = 8
            Door1OpenAlarmActivated = 16
            NormalAuxilliaryOutputActivated = 32
            SmartAuxilliaryOutputActivated = 64
            FindMeActivated = 128
        End Enum

        <Flags()> _
        Public Enum FlagByte3Enum As Integer
            EEPROMBusyWriting = 1
            EEPROMError = 2
            ASICError = 4
            Door2OpenAlarmActivated = 8
            Door2OpenPreWarnAlarmActivated = 16
            Door2ForcedOpen = 32
            Door2Open = 64
            Relay2Activated = 128
        End Enum

        ''' <summary>
        ''' None (0) is also the default of _tagAttached, so an unmatched tag bit pattern reads as
        ''' no tag.
        ''' </summary>
        Public Enum SerialsAttached As Integer
            None = 0
            Centurion = 1
            Phantom = 2
        End Enum

        ''' <summary>
        ''' Denial bits run from 4 to 16384 and combine with Or in SetAccessDeniedReason.
        ''' Access_Allowed is 0, so it cannot be detected by masking and only means no bit is set.
        ''' </summary>
        <Flags()> _
        Public Enum AccessDeniedReasonEnum As Integer
            Access_Allowed = 0
            Phantom_Tag = 16384
            Tag_Not_In_Controller = 8192
            Tag_Not_In_PC_Database = 4096
            Reader_Access_Disabled = 2048
            Limited_Uses_Exhausted = 1024
            APB_Violated = 512
            Timed_APB_Violated = 256
            Time_Barred = 128
            Tag_Waiting_To_Be_Deleted = 64
            Time_Locked = 32
            Tag_Suspended = 16
            Tag_Expired = 8
            Timed_APB_Expired = 4 ' within the timed APB time, and the structured or freefall rule refused the tag
        End Enum

        ''' <summary>
        ''' AccessAllowedInfo ORs in the Access_Allowed value (32768) from the AccessAllowed
        ''' property, so that bit appears whether or not it was passed as a reason.
        ''' </summary>
        <Flags()> _
        Public Enum AccessAllowedInfoEnum As Integer
            Access_Allowed = 32768
            Limited_Uses_Enabled = 1024
            APB_Enabled = 512
            Timed_APB_Enabled = 256
            Time_Barring_Enabled = 128
            Time_Lock_Enabled = 32
            One_Free_APB_Go = 8
        End Enum

#End Region

    End Class


End Namespace
