Imports Singletons
Imports System.Timers

<Serializable()> Public MustInherit Class CCommandFrame
	Const FILE_NAME = "c:\FrameOutput.txt"

	Private Enum FrameOrder
		Header = 1
		RecipientAddress = 2
		SenderAddress = 3
		Length = 4
		SequenceNumber = 5
		CommandByte = 6

	End Enum
	''' <summary>
	''' Index of the command byte in the frame a receiving constructor is handed once the base
	''' constructor has stripped the header: the first payload byte is at CommandStartPosition + 1.
	''' </summary>
	Public Const CommandStartPosition As Integer = 0

	Public Enum CommandBytes
		cbNullCommand = 0
		cbHeadStatusRequest = 1
		cbPing = 2
		cbOpenDoor = 3
		cbCloseDoor = 4
		cbActivateAuxiliaryOutputNormal = 5
		cbDeactivateAuxiliaryOutputNormal = 6
		cbActivateAuxiliaryOutputSmart = 7
		cbDeactivateAuxiliaryOutputSmart = 8
		cbGetHeadParameters = 9
		cbWriteHeadParameters = 10
		cbDefaultHeadParameters = 11
		cbStoreTag = 12
		cbDeleteTag = 13
		cbClearTagMemory = 14
		cbGetVoltageLevel = 15
		cbGetRAMLocation = 16
		cbGetInteralEEPROMLocation = 17
		cbWriteInteralEEPROMLocation = 18
		cbMakeYourselfVisible = 19
		cbMakeYourselfInvisible = 20
		cbGetFirmwareVersion = 21
		cbEnterBootLoader = 22
		cbActivateFireAlarm = 23
		cbDeactivateFireAlarm = 24
		cbTurnAlarmsOn = 27
		cbTurnAlarmsOff = 28

		cbTagAtTakeUpHead = 170
		'Communication between components and the controller computer
		cbConnectToController = 128
		cbSynchroniseTag = 130
		cbSynchroniseReader = 131
		cbSynchroniseSystemSettings = 137
		cbSynchroniseSystemSettingsReply = 138
		cbSynchroniseDone = 132
		cbSynchroniseTagReply = 133
		cbSynchroniseReaderReply = 134
		cbControllerTagCount = 135
		cbGetOnlineVersions = 136

		cbAccessGrantedDenied = 160

		cbDongleInfo = 176

		'--- commands for boot loader
		cbBootloaderTargetPowerUp = 192
		cbBootloaderEnableDisable = 193
		cbBootloaderRequestSerialNumber = 194
		cbBootloaderRequestProductCode = 196		'--- There are id's for UniqueProductCode, FirmwareVersion, HardwareVersion, EEPROMVersion in Microchip
		cbBootloaderRequestFirmwareVersion = 198
		cbBootloaderRequestHardwareVersion = 200
		cbBootloaderRequestEEPROMVersion = 202
		cbBootloaderLockUnlock = 204
		cbBootloaderUpdateProductCode = 205		'--- There are id's for UniqueProductCode, FirmwareVersion, HardwareVersion, EEPROMVersion in Microchip
		cbBootloaderUpdateFirmwareVersion = 206
		cbBootloaderUpdateHardwareVersion = 207
		cbBootloaderUpdateEEPROMVersion = 208
		cbBootloaderEraseProgramRow = 209				'--- Pass the address (3 bytes LSB, MSB, Bank) in the command

		cbBootloaderUpdateBlockAddress = 210
		cbBootloaderWriteDataBlock = 211					'--- Write the 64 byte block here
		cbBootloaderReadEEPROM = 212
		cbBootloaderWriteEEPROM = 214
		cbBootloaderEraseEntireProgramMemory = 215
		cbBootloaderEraseProgramMemoryComplete = 216			'--- Replies with 0 (no regions erased) or > 1 (regions erased) bytes
		cbBootloaderEEPROMAddressOrder = 217
		cbBootloaderAck = &HDF	'223
		cbBootloaderQueryBootloaderStatus = 218

		'--- replies
		cbBootloaderReplySerialNumber = 195		'--- Replies with 4 bytes Serial Number LSB-MSB
		cbBootloaderReplyProductCode = 197		'--- SUB TYPES as above in cbBootloaderRequestProductCode 3 bytes LSB-MSB
		cbBootloaderReplyFirmwareVersion = 199			' 3 bytes LSB-MSB
		cbBootloaderReplyHardwareVersion = 201			' 3 bytes LSB-MSB
		cbBootloaderReplyEEPROMVersion = 203			' 2 bytes LSB-MSB
		cbBootloaderReplyReadEEPROM = 213				' 5 bytes LSB-MSB reply with 64 bytes of read data
	End Enum
	Public Enum Responses
		NAck
		Ack
	End Enum

	Protected _Payload As PayLoadContainer
	Protected _TransactionTime As DateTime
	Protected _OriginalFrameBytes As CFrame

	Sub New()
		_Payload = New PayLoadContainer
		_TransactionTime = Date.Now()
	End Sub

	Public Sub New(ByVal FrameBytes As Objects.CFrame, Optional ByVal WriteFrameToFile As Boolean = False)
		Me.New()

		_OriginalFrameBytes = New CFrame(FrameBytes)
		If WriteFrameToFile = True Then
			Me.WriteToFile(_OriginalFrameBytes)
		End If

		'--- Strip any Frame Header, Length and CommandByte out of FrameBytes
		FrameBytes.SetFrame() = FrameBytes.GetByteArray(FrameOrder.SequenceNumber, Me.Length(False))
		If _OriginalFrameBytes.GetByte(FrameOrder.CommandByte) <> Me.CommandByte Then
			Throw New System.Exception("First byte of Frame doesn't match command byte! Command:" & CInt(Me.CommandByte) & ", Frame: " & FrameBytes.PrintHexBytes(" "))
		End If
	End Sub

	Public Shared Function PackageFrame(ByVal commandByte As CCommandFrame.CommandBytes, ByVal myData As PayLoadContainer) As CFrame
		'--- This will construct a full frame comprising of the message header and the content within the framework container
		Dim objFrame As New CFrame()
		objFrame.AppendByte(CType(commandByte, Byte))

		For i As Integer = myData.GetLowerBound To myData.GetUpperBound
			objFrame.AddRange(myData(i).GetByteArray)
		Next
		Return objFrame
	End Function

	Public Function PackageFrame() As CFrame
		'--- This will construct a full frame comprising of the message header and the content within the framework container
		Dim objFrame As New CFrame()
		objFrame.AppendByte(CType(Me.CommandByte, Byte))

		For i As Integer = Me._Payload.GetLowerBound To Me._Payload.GetUpperBound
			objFrame.AddRange(Me._Payload(i).GetByteArray)
		Next
		Return objFrame
	End Function

	Protected Sub PushPayload(ByVal BytesToAdd As Long, Optional ByVal WordWidth As Integer = 1)
		'--- Big Notice here: Push The LSB FIRST
		Dim objFrame As New CFrame()
		objFrame.AppendWord(BytesToAdd, CType(WordWidth, Byte))
		_Payload.Add(objFrame)
	End Sub

	Protected Sub PushPayload(ByVal BytesToAdd As Integer, Optional ByVal WordWidth As Byte = 1)
		Dim objFrame As New CFrame()
		objFrame.AppendWord(BytesToAdd, WordWidth)
		_Payload.Add(objFrame)
	End Sub

	Protected Sub PushPayload(ByVal BytesToAdd As Byte)
		Dim objFrame As New CFrame(BytesToAdd)
		_Payload.Add(objFrame)
	End Sub

	Protected Sub PushPayload(ByVal FrameToAdd As CFrame)
		_Payload.Add(FrameToAdd)
	End Sub

	Protected Sub PushPayload(ByVal BytesToAdd() As Byte)
		If BytesToAdd IsNot Nothing Then
			Dim objFrame As New CFrame(BytesToAdd)
			_Payload.Add(objFrame)
		End If
	End Sub

	Public MustOverride ReadOnly Property CommandByte() As CommandBytes

	ReadOnly Property PayLoad() As PayLoadContainer
		Get
			Return _Payload
		End Get
	End Property

	Public Overridable ReadOnly Property HeadAddress() As Integer
		Get
			Return -1
		End Get
	End Property

	Public ReadOnly Property FrameBytes() As CFrame
		Get
			Return _OriginalFrameBytes
		End Get
	End Property

	Public ReadOnly Property PayLoadAsArrayOfCFrame() As CFrame()
		Get
			Dim aryTemp() As CFrame
			ReDim aryTemp(Me._Payload.Count - 1)
			For i As Integer = 0 To Me._Payload.Count - 1
				aryTemp(i) = Me._Payload(i)
			Next
			Return aryTemp
		End Get
	End Property

	Public ReadOnly Property SequenceNumber() As Byte
		Get
			Try
				Return _OriginalFrameBytes.GetByte(FrameOrder.SequenceNumber)
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	ReadOnly Property Length(Optional ByVal IncludingSequenceByte As Boolean = True) As Byte
		Get
			Try
				If IncludingSequenceByte = True Then
					Return _OriginalFrameBytes.GetByte(FrameOrder.Length)
				Else
					Return _OriginalFrameBytes.GetByte(FrameOrder.Length) - 1
				End If
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	Public ReadOnly Property RecipientAddress() As Byte
		Get
			Try
				Return _OriginalFrameBytes.GetByte(FrameOrder.RecipientAddress)
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	Public ReadOnly Property SenderAddress() As Byte
		Get
			Try
				Return _OriginalFrameBytes.GetByte(FrameOrder.SenderAddress)
			Catch ex As Exception
				Return 0
			End Try
		End Get
	End Property

	Protected Function EncryptTagSerial(ByVal lngTag As Int64) As Int64
		'--- Note the Recipient should decrypt the serial number before processing it in the 
		Return (lngTag Xor &H30DB974)
	End Function

	Public Shared Function DecryptTagSerialNumber(ByVal lngTag As Int64) As Int64
		'--- I think I can use anyone here
		Return (lngTag Xor &H30DB974)
	End Function

	Protected Sub WriteToFile(ByVal FrameBytes As CFrame)
		Call CErrorManager.WriteToFile(FrameBytes.PrintHexBytes(" "), CCommandFrame.FILE_NAME)
	End Sub

	Protected Sub WriteToFile(ByVal strToWrite As String)
		Call CErrorManager.WriteToFile(strToWrite, CCommandFrame.FILE_NAME)
	End Sub

	ReadOnly Property TransactionTime() As Date
		Get
			'--- This should reflect the Date & Time of the Frame Processing
			'   Date & time is of NOW with the time unique to 0.001
			Return _TransactionTime
		End Get
	End Property


	Public Function PrintHexBytes(Optional ByVal IncludeCommandByte As Boolean = False, Optional ByVal CommandByteAsHex As Boolean = True) As String
		'--- Use this function when debugging via the console to help

		Dim strDoubleHex As String
		strDoubleHex = String.Empty

		Dim aryPayLoad() As CFrame
		aryPayLoad = Me.PayLoadAsArrayOfCFrame
		If IncludeCommandByte = True Then
			If CommandByteAsHex = True Then
				strDoubleHex = strDoubleHex & Hex(CInt(Me.CommandByte)).PadLeft(2, "0"c) & " "
			Else
				strDoubleHex = strDoubleHex & Me.CommandByte.ToString & ": "
			End If
		End If
		For i As Integer = aryPayLoad.GetLowerBound(0) To aryPayLoad.GetUpperBound(0)
			strDoubleHex = strDoubleHex & aryPayLoad(i).PrintHexBytes(" ") & " "
		Next
		If strDoubleHex = String.Empty Then
			Return String.Empty
		Else
			Return strDoubleHex.TrimEnd(" "c, ":"c)
		End If
	End Function

	Public Function PrintBytes(Optional ByVal IncludeCommandByte As Boolean = False, Optional ByVal CommandByteAsByte As Boolean = True) As String
		'--- Use this function when debugging via the console to help

		Dim strDoubleHex As String
		strDoubleHex = String.Empty

		Dim aryPayLoad() As CFrame
		aryPayLoad = Me.PayLoadAsArrayOfCFrame
		If IncludeCommandByte = True Then
			If CommandByteAsByte = True Then
				strDoubleHex = CType(Me.CommandByte, Integer) & ", "
			Else
				strDoubleHex = Me.CommandByte.ToString & ": "
			End If
		End If
		For i As Integer = aryPayLoad.GetLowerBound(0) To aryPayLoad.GetUpperBound(0)
			strDoubleHex = strDoubleHex & aryPayLoad(i).PrintBytes() & "; "
		Next
		If strDoubleHex = String.Empty Then
			Return String.Empty
		Else
			Return strDoubleHex.Trim(","c, " "c)
		End If
	End Function


End Class
