' Models the tag synchronise exchange with a controller as three serializable command classes
' built on CComGeneralSynchroniseCommand. CComSynchroniseTag carries a 60-byte tag record,
' CComSynchroniseTagResponse carries a one-byte response code, and CComSynchroniseTagReply carries
' an acknowledgement. Each class stores its fields as an ordered list of payload entries through
' PushPayload, and its properties read them back by position through a private enum. The push
' order in each constructor must therefore match its enum order. A tag record can be built from a
' tag index as a deleted placeholder, from a CTagObject, or parsed from received frame bytes;
' parsing also decides whether the record is deleted, and ValidateData then checks the parsed
' values.
Option Strict Off
Option Explicit On
Namespace Commands
<Serializable()> Public Class CComSynchroniseTag
  Inherits CComGeneralSynchroniseCommand
#Region "Constructors"
  ''' <summary>
  ''' Builds the record for a deleted tag. The 2-byte index is pushed in reversed byte order,
  ''' followed by 58 single bytes of &amp;HFF, which gives the same 60-byte length the frame-parsing
  ''' constructor reads. _Deleted keeps its initial True.
  ''' </summary>
  Public Sub New(ByVal TagIndex As Integer, Optional ByVal DeletedTag As Boolean = True)
    Dim SerialNumber As New CFrame(Bytes.WordToBytes(TagIndex, 2))
    Dim i As Integer
    PushPayload(SerialNumber.GetReverseByteArray)
    For i = 1 To 58
      PushPayload(&HFF, 1)
    Next
  End Sub
  ''' <summary>
  ''' Pushes the whole tag frame as one payload entry and marks the record as present on the
  ''' controller.
  ''' </summary>
  Public Sub New(ByVal myTagObject As CTagObject)
    _Deleted = False
    PushPayload(myTagObject.ToFrame)
  End Sub
  Public Sub New()

  End Sub
  Public Sub New(ByVal FrameBytes As CFrame)
    ' Splits bytes 1 to 60 into one payload entry per field, using 1-based start positions and
    ' lengths. The order is index (2 bytes), serial (4), identity (2), remote and offline head
    ' masks (4 each), four single-byte fields, four 2-byte counters, then one settings byte for
    ' the controller and one for each of heads 1 to 31.
    MyBase.New(FrameBytes, False)
    PushPayload(FrameBytes.GetByteArray(1, 2))
    PushPayload(FrameBytes.GetByteArray(3, 4))
    PushPayload(FrameBytes.GetByteArray(7, 2))
    PushPayload(FrameBytes.GetByteArray(9, 4))
    PushPayload(FrameBytes.GetByteArray(13, 4))
    PushPayload(FrameBytes.GetByteArray(17, 1))
    PushPayload(FrameBytes.GetByteArray(18, 1))
    PushPayload(FrameBytes.GetByteArray(19, 1))
    PushPayload(FrameBytes.GetByteArray(20, 1))
    PushPayload(FrameBytes.GetByteArray(21, 2))
    PushPayload(FrameBytes.GetByteArray(23, 2))
    PushPayload(FrameBytes.GetByteArray(25, 2))
    PushPayload(FrameBytes.GetByteArray(27, 2))
    PushPayload(FrameBytes.GetByteArray(29, 1))
    PushPayload(FrameBytes.GetByteArray(30, 1))
    PushPayload(FrameBytes.GetByteArray(31, 1))
    PushPayload(FrameBytes.GetByteArray(32, 1))
    PushPayload(FrameBytes.GetByteArray(33, 1))
    PushPayload(FrameBytes.GetByteArray(34, 1))
    PushPayload(FrameBytes.GetByteArray(35, 1))
    PushPayload(FrameBytes.GetByteArray(36, 1))
    PushPayload(FrameBytes.GetByteArray(37, 1))
    PushPayload(FrameBytes.GetByteArray(38, 1))
    PushPayload(FrameBytes.GetByteArray(39, 1))
    PushPayload(FrameBytes.GetByteArray(40, 1))
    PushPayload(FrameBytes.GetByteArray(41, 1))
    PushPayload(FrameBytes.GetByteArray(42, 1))
    PushPayload(FrameBytes.GetByteArray(43, 1))
    PushPayload(FrameBytes.GetByteArray(44, 1))
    PushPayload(FrameBytes.GetByteArray(45, 1))
    PushPayload(FrameBytes.GetByteArray(46, 1))
    PushPayload(FrameBytes.GetByteArray(47, 1))
    PushPayload(FrameBytes.GetByteArray(48, 1))
    PushPayload(FrameBytes.GetByteArray(49, 1))
    PushPayload(FrameBytes.GetByteArray(50, 1))
    PushPayload(FrameBytes.GetByteArray(51, 1))
    PushPayload(FrameBytes.GetByteArray(52, 1))
    PushPayload(FrameBytes.GetByteArray(53, 1))
    PushPayload(FrameBytes.GetByteArray(54, 1))
    PushPayload(FrameBytes.GetByteArray(55, 1))
    PushPayload(FrameBytes.GetByteArray(56, 1))
    PushPayload(FrameBytes.GetByteArray(57, 1))
    PushPayload(FrameBytes.GetByteArray(58, 1))
    PushPayload(FrameBytes.GetByteArray(59, 1))
    PushPayload(FrameBytes.GetByteArray(60, 1))
    'The last 29 bytes are always the same command from the controller, and always deleted.
    'So if the response is not a deleted tag, they'll be different. 
    Dim DeletedTest As Byte
    'Check a deleted tag. All bytes look the same.
    DeletedTest = CType(FrameBytes.GetByte(6) And FrameBytes.GetByte(15) And FrameBytes.GetByte(20) And FrameBytes.GetByte(30) And FrameBytes.GetByte(45) And FrameBytes.GetByte(55), Byte)
    ' ANDing six sampled bytes first lets a frame with any of them not &HFF skip the full scan.
    ' The loop then requires every byte from position 4 to the end to be &HFF. Positions 1 to 3
    ' are not tested, so index bytes 00 05 followed only by &HFF still give _Deleted = True.
    If DeletedTest = 255 Then
      For i As Integer = 4 To FrameBytes.GetByteLength
        DeletedTest = CType(DeletedTest And FrameBytes.GetByte(i), Byte)
      Next
      If DeletedTest = 255 Then
        _Deleted = True
      Else
        _Deleted = False
      End If
    Else
      _Deleted = False
    End If
  End Sub
#End Region
#Region "Methods"
#Region "Data Validation Methods"
  Public Enum InvalidReasonEnum
    NoProblem
    TooLong
    TagNumberIsAllF
    TagNumberIsZero
    TagIndexGreaterThanMaxTags
    APBStatusIsInvalid
    TagRightsInvalid
  End Enum
  ''' <summary>
  ''' Returns the first check that fails, in this order: length over 68 bytes, then, only for a
  ''' record present on the controller, serial all ones, serial zero, rights byte not a defined
  ''' TagRightsEnum value, and index above 1000. A deleted record passes whenever the length check
  ''' passes.
  ''' </summary>
  Public Function ValidateData() As InvalidReasonEnum
    If FrameBytes.GetByteLength > 68 Then Return InvalidReasonEnum.TooLong
    'If the tag is deleted (not assigned in the controller) valididty is unimportant;
    'but if it does exist the valididty of everything is important.
    If Not DeletedFromController Then
      ' Checks the raw payload serial, not TagSerialNumber, which passes it through
      ' EncryptTagSerial. 4294967295 is the 32-bit value with every bit set.
      Dim SerialNumber As Long = CType(_Payload(1).ReverseFrameValue, Long)
      If SerialNumber = 4294967295 Then Return InvalidReasonEnum.TagNumberIsAllF
      If SerialNumber = 0 Then Return InvalidReasonEnum.TagNumberIsZero
      If Not System.Enum.IsDefined(GetType(CTagObject.TagRightsEnum), TagRights) Then Return InvalidReasonEnum.TagRightsInvalid
      If TagIndex > 1000 Then Return InvalidReasonEnum.TagIndexGreaterThanMaxTags
    End If
    Return InvalidReasonEnum.NoProblem
  End Function
#End Region
#Region "Private Methods"
#End Region
#End Region
#Region "Properties"
  ''' <summary>
  ''' Starts True, so the parameterless and index constructors yield a deleted record; the
  ''' CTagObject constructor and frame parsing overwrite it.
  ''' </summary>
  Private _Deleted As Boolean = True
  Public ReadOnly Property DeletedFromController() As Boolean
    Get
      Return _Deleted
    End Get
  End Property
  Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
    Get
      Return CCommandFrame.CommandBytes.cbSynchroniseTag
    End Get
  End Property
#Region "Tag properties"
  ''' <summary>
  ''' Positions follow the PushPayload order in the frame-parsing constructor. Head entries come
  ''' right after the controller entry, so adding a head number to that entry's value selects the
  ''' head's byte.
  ''' </summary>
  Private Enum CommandInformationEnum
    ciSyncTagTagIndex = 0
    ciSyncTagTagSerialNumber
    ciSyncTagIdentityNumber
    ciSyncTagRemoteHeadAssociations
    ciSyncTagOfflineHeadAssociations
    ciSyncTagControllerInterface
    ciSyncTagTagRights
    ciSyncTagTimeZones
    ciSyncTagAPBStatus
    ciSyncTagLimitedUsesCounter1
    ciSyncTagLimitedUsesCounter2
    ciSyncTagLimitedUsesCounter3
    ciSyncTagLimitedUsesCounter4
    ciSyncTagAPBAndLUSettingsForController
    ciSyncTagAPBAndLUSettingsForHead01
    ciSyncTagAPBAndLUSettingsForHead02
    ciSyncTagAPBAndLUSettingsForHead03
    ciSyncTagAPBAndLUSettingsForHead04
    ciSyncTagAPBAndLUSettingsForHead05
    ciSyncTagAPBAndLUSettingsForHead06
    ciSyncTagAPBAndLUSettingsForHead07
    ciSyncTagAPBAndLUSettingsForHead08
    ciSyncTagAPBAndLUSettingsForHead09
    ciSyncTagAPBAndLUSettingsForHead10
    ciSyncTagAPBAndLUSettingsForHead11
    ciSyncTagAPBAndLUSettingsForHead12
    ciSyncTagAPBAndLUSettingsForHead13
    ciSyncTagAPBAndLUSettingsForHead14
    ciSyncTagAPBAndLUSettingsForHead15
    ciSyncTagAPBAndLUSettingsForHead16
    ciSyncTagAPBAndLUSettingsForHead17
    ciSyncTagAPBAndLUSettingsForHead18
    ciSyncTagAPBAndLUSettingsForHead19
    ciSyncTagAPBAndLUSettingsForHead20
    ciSyncTagAPBAndLUSettingsForHead21
    ciSyncTagAPBAndLUSettingsForHead22
    ciSyncTagAPBAndLUSettingsForHead23
    ciSyncTagAPBAndLUSettingsForHead24
    ciSyncTagAPBAndLUSettingsForHead25
    ciSyncTagAPBAndLUSettingsForHead26
    ciSyncTagAPBAndLUSettingsForHead27
    ciSyncTagAPBAndLUSettingsForHead28
    ciSyncTagAPBAndLUSettingsForHead29
    ciSyncTagAPBAndLUSettingsForHead30
    ciSyncTagAPBAndLUSettingsForHead31
  End Enum
  Public ReadOnly Property TagIndex() As Integer
    Get
      ' Read with ReverseFrameValue, the same byte-order handling used for the other multi-byte
      ' fields here.
      Return CType(_Payload(CommandInformationEnum.ciSyncTagTagIndex).ReverseFrameValue, Integer)
    End Get
  End Property

  Public ReadOnly Property TagSerialNumber() As Long
    Get
      Dim TagSerial As Long = CType(_Payload(CommandInformationEnum.ciSyncTagTagSerialNumber).ReverseFrameValue, Long)
      ' Callers get the value after EncryptTagSerial, not the stored bytes.
      Return EncryptTagSerial(TagSerial)
    End Get
  End Property
  Public ReadOnly Property IdentityNumber() As Integer
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagIdentityNumber).ReverseFrameValue, Integer)
    End Get
  End Property
  ''' <summary>
  ''' Tests bit HeadNumber of the 4-byte mask. 2 ^ HeadNumber is a Double converted to Long, so head
  ''' 3 tests mask 8.
  ''' </summary>
  Public Function RemoteHeadAssociation(ByVal HeadNumber As Integer) As Boolean
    Dim HeadAssociations As Long = CType(_Payload(CommandInformationEnum.ciSyncTagRemoteHeadAssociations).ReverseFrameValue, Long)

    If (HeadAssociations And CType(2 ^ HeadNumber, Long)) > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Same bit test as RemoteHeadAssociation, applied to the offline mask.
  ''' </summary>
  Public Function OfflineHeadAssociation(ByVal HeadNumber As Integer) As Boolean
    Dim HeadAssociation As Long = CType(_Payload(CommandInformationEnum.ciSyncTagOfflineHeadAssociations).ReverseFrameValue, Long)
    If (HeadAssociation And CType(2 ^ HeadNumber, Long)) > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' With Option Strict Off the masked value converts to Boolean, so any nonzero result is True.
  ''' The same conversion applies to the free-pass (8) and time-enabled (16) bits below.
  ''' </summary>
  Public ReadOnly Property ControllerInterfaceTagSuspended() As Boolean
    Get
      Return _Payload(CommandInformationEnum.ciSyncTagControllerInterface).FrameValue And 4
    End Get
  End Property
  Public ReadOnly Property ControllerInterfaceOneFreePass() As Boolean
    Get
      Return _Payload(CommandInformationEnum.ciSyncTagControllerInterface).FrameValue And 8
    End Get
  End Property
  Public ReadOnly Property ControllerInterfaceTimeEnabledTag() As Boolean
    Get
      Return _Payload(CommandInformationEnum.ciSyncTagControllerInterface).FrameValue And 16
    End Get
  End Property
  Public ReadOnly Property ControllerInterfaceRelay() As CReader.DoorSelectionEnum
    Get
      ' Only the bits present in DoorSelectionEnum.Both survive the mask.
      Return CLng(_Payload(CommandInformationEnum.ciSyncTagControllerInterface).FrameValue And CReader.DoorSelectionEnum.Both)
    End Get
  End Property
  Public ReadOnly Property TagRights() As CTagObject.TagRightsEnum
    Get
      ' The raw byte is cast without a range check; ValidateData uses Enum.IsDefined to catch
      ' values outside TagRightsEnum.
      Dim rightsValue As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagTagRights).FrameValue, Byte)
      Return CType(rightsValue, CTagObject.TagRightsEnum)
    End Get
  End Property

  Public ReadOnly Property TagHasAPBOrLUSetting() As Boolean
    Get
      ' Bit 7 of the status byte is the flag; the low seven bits are read by APBZoneStatus.
      Dim StatusByte As Byte = Convert.ToByte(_Payload(CommandInformationEnum.ciSyncTagAPBStatus).FrameValue)
      If (StatusByte And 128) > 0 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property APBZoneStatus() As Byte
    Get
      Dim StatusByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBStatus).FrameValue, Byte)
      'Remove the 'has APB/LU' indicator.
      StatusByte = CType(StatusByte And 127, Byte)
      ' Converts the low seven bits through log2(value + 1). &H87 masks to 7, and log2(8) = 3; a
      ' value of 0 gives 0. Other values give a fraction that CType rounds, so 2 gives log2(3) ≈
      ' 1.58, returned as 2.
      Return CType(Math.Log(StatusByte + 1, 2), Byte)
    End Get
  End Property

  ''' <summary>
  ''' Counter numbers outside 1 to 4 match no case, so the function returns the Integer default of
  ''' 0.
  ''' </summary>
  Public Function LimitedUsesCounterValue(ByVal Counter As Integer) As Integer
    Select Case Counter
      Case 1
        Return LimitedUsesCounter1Value
      Case 2
        Return LimitedUsesCounter2Value
      Case 3
        Return LimitedUsesCounter3Value
      Case 4
        Return LimitedUsesCounter4Value
    End Select
  End Function
  Public ReadOnly Property LimitedUsesCounter1Value() As Integer
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagLimitedUsesCounter1).ReverseFrameValue, Integer)
    End Get
  End Property
  Public ReadOnly Property LimitedUsesCounter2Value() As Integer
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagLimitedUsesCounter2).ReverseFrameValue, Integer)
    End Get
  End Property
  Public ReadOnly Property LimitedUsesCounter3Value() As Integer
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagLimitedUsesCounter3).ReverseFrameValue, Integer)
    End Get
  End Property
  Public ReadOnly Property LimitedUsesCounter4Value() As Integer
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagLimitedUsesCounter4).ReverseFrameValue, Integer)
    End Get
  End Property
  ''' <summary>
  ''' Limited uses count as enabled whenever the 3-bit counter for that head is nonzero.
  ''' </summary>
  Public Function LimitedUsesEnabled(ByVal HeadNumber As Integer) As Boolean
    If LUCounterForHead(HeadNumber) = 0 Then
      Return False
    Else
      Return True
    End If
  End Function
  ''' <summary>
  ''' HeadNumber 0 reads the controller settings byte, and 1 to 31 read the head bytes. The top
  ''' three bits are the counter: &amp;HA3 And 224 = 160, and 160 \ 32 = 5, so results range from 0
  ''' to 7.
  ''' </summary>
  Public Function LUCounterForHead(ByVal HeadNumber As Integer) As Byte
    Dim HeadByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBAndLUSettingsForController + HeadNumber).FrameValue, Byte)
    LUCounterForHead = CType((HeadByte And 224) \ 32, Byte)
  End Function

  Public Function FreeFallForHead(ByVal HeadNumber As Integer) As CTagReaderRecord.StructuredFreeFallEnum
    Dim HeadByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBAndLUSettingsForController + HeadNumber).FrameValue, Byte)
    ' A set bit 16 means free fall; a clear bit means structured.
    If (HeadByte And 16) > 0 Then
      Return CTagReaderRecord.StructuredFreeFallEnum.FreeFall
    Else
      Return CTagReaderRecord.StructuredFreeFallEnum.Structured
    End If
  End Function

  Public Function APBUpDown(ByVal HeadNumber As Integer) As CTagReaderRecord.UpDownEnum
    Dim HeadByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBAndLUSettingsForController + HeadNumber).FrameValue, Byte)
    ' A set bit 8 means Down; a clear bit means Up.
    If (HeadByte And 8) > 0 Then
      Return CTagReaderRecord.UpDownEnum.Down
    Else
      Return CTagReaderRecord.UpDownEnum.Up
    End If
  End Function
  Public Function APBZone(ByVal HeadNumber As Integer) As Byte
    Dim HeadByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBAndLUSettingsForController + HeadNumber).FrameValue, Byte)
    ' The low three bits give a zone from 0 to 7.
    Return CType(HeadByte And 7, Byte)
  End Function
  Public Function APBEnabled(ByVal HeadNumber As Integer) As Boolean
    Dim HeadByte As Byte = CType(_Payload(CommandInformationEnum.ciSyncTagAPBAndLUSettingsForController + HeadNumber).FrameValue, Byte)
    ' Any of the low four bits counts, so either a nonzero zone or the Down bit enables it. &H08
    ' is enabled with zone 0 and Down, while &H10 (free fall only) is not.
    If (HeadByte And 15) > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
#End Region
#End Region
End Class
''' <summary>
''' Response code for the tag synchronise command, sent under the same CommandByte as
''' CComSynchroniseTag.
''' </summary>
<Serializable()> Public Class CComSynchroniseTagResponse
  Inherits CComGeneralSynchroniseCommand
#Region "Constructors"
  Public Sub New()

  End Sub
  Public Sub New(ByVal response As CCommandFrame.Responses)
    ' Pushed as a single byte, which Response reads back from payload position 0.
    PushPayload(CType(response, Int32), 1)
  End Sub
  Public Sub New(ByVal FrameBytes As CFrame)
    MyBase.New(FrameBytes, False)
    ' Only the first frame byte is kept as the response code.
    PushPayload(FrameBytes.GetByteArray(1, 1))
  End Sub
#End Region
#Region "Methods"
#End Region
#Region "Properties"
  Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
    Get
      Return CCommandFrame.CommandBytes.cbSynchroniseTag
    End Get
  End Property
  Public ReadOnly Property Response() As CCommandFrame.Responses
    Get
      Return CType(_Payload(CommandInformation.ciSynchroniseTagResponse).FrameValue, CCommandFrame.Responses)
    End Get
  End Property
  Private Enum CommandInformation
    ciSynchroniseTagResponse = 0
  End Enum
#End Region
End Class
''' <summary>
''' Acknowledgement message with its own CommandByte, cbSynchroniseTagReply, unlike the other two
''' classes.
''' </summary>
<Serializable()> Public Class CComSynchroniseTagReply
  Inherits CComGeneralSynchroniseCommand
#Region "Constructors"
  Public Sub New(ByVal FrameBytes As CFrame)
    MyBase.New(FrameBytes, False)
    ' Pushes one payload entry starting at byte 1, which AckNAck reads back as position 0.
    PushPayload(FrameBytes.GetByteArray(1, -1))
  End Sub
#End Region
#Region "Methods"
#End Region
#Region "Properties"
  Private Enum CommandInformationEnum
    ciSyncTagAckNAck = 0
  End Enum
  Public ReadOnly Property AckNAck() As CCommandFrame.Responses
    Get
      Return CType(_Payload(CommandInformationEnum.ciSyncTagAckNAck).FrameValue, CCommandFrame.Responses)
    End Get
  End Property
  Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
    Get
      Return CCommandFrame.CommandBytes.cbSynchroniseTagReply
    End Get
  End Property

#End Region
End Class
End Namespace
