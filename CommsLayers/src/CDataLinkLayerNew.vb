' Abstract link layer that wraps payloads in an addressed, checksummed envelope for sending and
' rebuilds envelopes from a received byte stream. Subclasses supply Open, the raw write and
' UsesUSB, and push incoming bytes into NewDataArrived. ProcessData3 appends those bytes to a
' per-instance buffer, cuts out complete valid frames addressed to this layer and queues them on a
' frame returner. The returner's callback raises NewDLLDataAvailable on a thread-pool thread. The
' sequence counter, the mutexes and _dllLayer are shared by all instances.
Imports System.Threading
Imports Objects

Public MustInherit Class CDataLinkLayerNew


    'Events an die höhere Ebene
    Public Event NewDLLDataAvailable(ByVal NewFrames As Objects.CFrame)
    Public Event RawDataReceived(ByVal Data() As Byte)
    Public Event RawDataSent(ByVal Data() As Byte)
    ''' <summary>
    ''' With WordWidth 1 an envelope is header, receiver, sender, length, sequence number, payload,
    ''' checksum and footer, each one byte except the payload.
    ''' </summary>
    Private Const constHeader As Long = &H5A
    Private Const constFooter As Long = &HBD
    Public Const BootLoaderChannel As Long = &HB0


#Region "Private Declarations"
    Private InputBuffer() As Byte = New Byte(1023) {}
    Private alInputBuffer As CFrame

    'Neues Empfangsprotokoll

    Private WordWidth As Integer = 2


#End Region

#Region "Send Data"


#End Region

#Region "Commands from DataLinkLayerPC"

    Protected Shared _dllLayer As CDataLinkLayerNew = Nothing
    Private _FrameReturner As CFrameReturnerThreadedThreadPool
    ''' <summary>
    ''' Shared by every instance but recreated by each constructor, so building a new layer restarts
    ''' the count.
    ''' </summary>
    Private Shared mySequenceNumber As Objects.CThreadSafeByte
    ''' <summary>
    ''' The constructor puts BootLoaderChannel at index 0 before any subclass address. Received
    ''' frames are kept only when their receiver byte is in this list.
    ''' </summary>
    Protected myAddresses As New ArrayList

#Region "Prozedur mit Sicherungsmechanismus"

    Private Shared _muProcessData As New Mutex
    Protected Shared _mu As New Mutex
    Private Shared _muReturnFrame As New Mutex
    Public MustOverride ReadOnly Property UsesUSB() As Boolean
    Public MustOverride Function Open() As Boolean
    Public Overridable ReadOnly Property IsDevicePresent() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    Private WithEvents myEventRaiser As CFrameEventRaiser


    Public Enum DataLinkLayerMessages
        dlmSuccess = 0
        dlmNewDataReceived = 1
        dlmNoNewData = 2
    End Enum

    Public Overridable Function SendData(ByVal RawData As CFrame) As Boolean
        RaiseEvent RawDataSent(RawData.GetByteArray)
    End Function


    ''' <summary>
    ''' Packages the payload and passes the envelope to the one-argument SendData, which subclasses
    ''' override to write it. When IsDevicePresent is False nothing is sent and no error is raised.
    ''' Any failure is rethrown as a new exception carrying the envelope's bytes, or the payload's
    ''' bytes if packaging itself failed.
    ''' </summary>
    Public Overridable Sub SendData(ByVal myData As Objects.CFrame, ByVal RXAddress As Long, ByVal TXAddress As Long, Optional ByVal SequenceNumber As Byte = Nothing)
        Dim PackagedFrame As Objects.CFrame = Nothing
        Try
            PackagedFrame = New Objects.CFrame(PackageFrame(myData, RXAddress, TXAddress, SequenceNumber))
            If IsDevicePresent Then
                If Not SendData(PackagedFrame) Then
                    Throw New Exception("Frame was not sent.")
                End If
            End If
        Catch ex As Exception
            If PackagedFrame IsNot Nothing Then
                Throw New Exception("Error writing to comm port. PackagedFrame.GetByteArray=" & PackagedFrame.PrintBytes & ControlChars.NewLine & ex.StackTrace)
            Else
                Throw New Exception("Error writing to comm port. myData.GetByteArray=" & myData.PrintBytes & ControlChars.NewLine & ex.StackTrace)
            End If
        End Try
    End Sub

    Public Sub SendData(ByVal myData As Objects.CFrame, ByVal RXAddress As Long, Optional ByVal SequenceNumber As Byte = Nothing)
        Try
            ' Uses the second address in the list, the one the subclass added, as sender.
            SendData(myData, RXAddress, Me.myAddresses.Item(1), SequenceNumber)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Public Function ResetSequenceNumber() As Boolean
        mySequenceNumber.SetValue(0)
    End Function

    ''' <summary>
    ''' Clears the shared _dllLayer whether or not it refers to this instance.
    ''' </summary>
    Public Overridable Sub Close()
        If _FrameReturner IsNot Nothing Then
            _FrameReturner.Cancel()
            _FrameReturner = Nothing
        End If
        _FrameReturner = Nothing
        _dllLayer = Nothing
    End Sub

    ''' <summary>
    ''' Counts from 1 to 255 and then wraps to 1, so 0 appears only after ResetSequenceNumber or a
    ''' new constructor. For example, 254 gives 255 and 255 gives 1.
    ''' </summary>
    Public Function GetNextSequenceNumber() As Byte
        If mySequenceNumber.GetValue >= 255 Then
            mySequenceNumber.SetValue(1)
        Else
            mySequenceNumber.SetValue(mySequenceNumber.GetValue + 1)
        End If
        Return mySequenceNumber.GetValue
    End Function
#End Region


#Region "Events"
    Public Event USBDeviceAdded()
    Public Event USBDevicePresent(ByVal DevicePresent As Boolean)
    Public Event USBDeviceRemoved()
#End Region

#Region "Constructor"
    Protected Sub New()
        MyBase.New()
        AddAddress(BootLoaderChannel)
        _FrameReturner = New CFrameReturnerThreadedThreadPool
        _FrameReturner.OnNewFrameData = AddressOf _FrameReturner_NewFrameData
        alInputBuffer = New CFrame
        ' Overrides the field's initial 2, so envelopes are built and parsed with one-byte words.
        WordWidth = 1
        mySequenceNumber = New Objects.CThreadSafeByte
    End Sub

#End Region

#Region "Private Functions"

    Protected Sub AddAddress(ByVal newAddress As Long)
        If Not myAddresses.Contains(newAddress) Then
            myAddresses.Add(newAddress)
        End If
    End Sub

    ''' <summary>
    ''' Prepending in reverse order puts header, receiver, sender, length and sequence number ahead
    ''' of the payload. Length is measured after the sequence number is added, so a 3-byte payload
    ''' gets length 4. The zero checksum word is then replaced through SetSpecificWord with the XOR
    ''' checksum of the frame.
    ''' </summary>
    Private Function PackageFrame(ByVal myFrame As CFrame, ByVal RXAddress As Long, ByVal TXAddress As Long, ByVal SequenceNumber As Byte) As CFrame
        Dim myNewFrame As New CFrame
        Try
            myNewFrame.AddRange(myFrame.GetByteArray)
            myNewFrame.PrependWord(SequenceNumber, WordWidth)
            myNewFrame.PrependWord(myNewFrame.GetWordLength(WordWidth), WordWidth)
            myNewFrame.PrependWord(TXAddress, WordWidth)
            myNewFrame.PrependWord(RXAddress, WordWidth)
            myNewFrame.PrependWord(constHeader, WordWidth)
            myNewFrame.AppendWord(&H0, WordWidth) 'Checksumme hier anlegen! 
            myNewFrame.AppendWord(constFooter, WordWidth)
            myNewFrame.SetSpecificWord(myNewFrame.XORChecksum(0, -1, WordWidth), myNewFrame.GetWordLength(WordWidth) - 1, WordWidth)
            Return myNewFrame
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the complete frames found in this call and leaves any partial tail in alInputBuffer
    ''' for the next call. On an exception it logs and returns Nothing, which NewDataArrived
    ''' tolerates.
    ''' </summary>
    Private Function ProcessData3(ByVal input() As Byte) As Queue
        Try
            Dim myQueue As New Queue
            Dim myPos As Integer = 1


            RaiseEvent RawDataReceived(input)
            alInputBuffer.AddRange(input)

            ' Drops leading bytes until a header value sits at myPos, and stops if the buffer
            ' empties.
            While Not (alInputBuffer.GetByte(myPos) = constHeader)
                'Keep on taking away bytes
                If alInputBuffer.Count > 0 Then
                    alInputBuffer.RemoveAt(0)
                Else
                    Exit While
                End If
            End While
            ' Seven bytes is the smallest envelope with WordWidth 1: a sequence number and no
            ' payload.
            While (alInputBuffer.GetByteLength >= 7) AndAlso (myPos <= alInputBuffer.GetByteLength - 5)
                ' The length byte sits three bytes after the header and counts sequence number
                ' plus payload. The footer is therefore expected at myPos + length + 5, so length
                ' 4 puts it at myPos + 9.
                Dim myLength As Long = alInputBuffer.GetByte(myPos + 3)

                If (alInputBuffer.GetByte(myPos) = constHeader) AndAlso _
                    (alInputBuffer.GetByte((myPos + myLength) + (5 * WordWidth)) = constFooter) Then
                    ' A header and footer that match on a buffer shorter than the declared frame
                    ' end the loop and wait for more bytes.
                    If alInputBuffer.GetWordLength(WordWidth) < myLength + 5 Then Exit While
                    ' A nonzero XOR marks a false header, so the scan moves on one byte instead of
                    ' discarding data.
                    If alInputBuffer.XORChecksum(myPos - 1, myLength + (5 * WordWidth), 1) = 0 Then
                        Dim FrameBytes() As Byte = alInputBuffer.GetByteArray(myPos - 1, myLength + (5 * WordWidth) + 1)
                        Dim ReceivedFrame As CFrame = New CFrame(FrameBytes)
                        'Only put into Array when the Address resides in the list of the specific object
                        If myAddresses.Contains(CLng(alInputBuffer.GetByte(myPos + 1))) Then
                            'Bleibt innerhalb der Schleife! Hier wird der Hüllrahmen verifiziert. Dieser ist wichtig, 
                            'um nicht den Datenstrom durcheinanderzubringen
                            If ReceivedFrame.GetByteLength > 70 Then
                                ' Frames longer than 70 bytes are logged but still delivered.
                                Singletons.CErrorManager.WriteToFile("Long Frame: " & ReceivedFrame.PrintHexBytes(" "), "C:\Sync.txt")
                            End If
                            myQueue.Enqueue(ReceivedFrame)
                        End If
                        ' Removes the consumed frame from the front of the buffer whether or not
                        ' it was addressed here, then restarts the scan at the new front.
                        alInputBuffer.SetFrame = alInputBuffer.GetByteArray(myPos + myLength + (6 * WordWidth) - 1, -1)
                        myPos = 1
                    Else
                        myPos = myPos + 1
                    End If
                Else
                    myPos = myPos + 1
                End If

            End While

            Return myQueue


        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Function

#Region "DataLinkLayerPC Frame arrived, where should it go"

    ''' <summary>
    ''' The mutex guards only the queuing of the work item, and waiting more than 10 seconds for it
    ''' raises an ApplicationException. Each frame is raised from its own thread-pool work item, so
    ''' subscribers can receive frames out of order or concurrently.
    ''' </summary>
    Private Sub _FrameReturner_NewFrameData(ByVal myFrame As CFrame)
        Try
            If _muReturnFrame.WaitOne(10000, False) Then
                Try
                    Threading.ThreadPool.QueueUserWorkItem(AddressOf EventRaiser2, myFrame)
                Finally
                    _muReturnFrame.ReleaseMutex()
                End Try
            Else
                Throw New ApplicationException("_muReturnFrame Timeout in CDataLinkLayerNew")
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub EventRaiser2(ByVal state As Object)
        RaiseEvent NewDLLDataAvailable(CType(state, CFrame))
    End Sub

    Private Sub myEventRaiser_Raise_Event(ByVal myFrame As Objects.CFrame) Handles myEventRaiser.Raise_Event
        RaiseEvent NewDLLDataAvailable(myFrame)
    End Sub


#End Region

#End Region
#Region "Public Subs"

    ''' <summary>
    ''' Called by subclasses with each received byte batch. After Close has cleared the frame
    ''' returner, incoming bytes are still parsed but the frames are discarded.
    ''' </summary>
    Protected Sub NewDataArrived(ByVal data() As Byte)
        Dim myQueue As Queue = ProcessData3(data)
        If _FrameReturner IsNot Nothing Then
            If (myQueue IsNot Nothing) AndAlso (myQueue.Count > 0) Then
                _FrameReturner.AppendQueue(myQueue)
            End If
        End If
    End Sub

    Protected Sub RaiseEvent_USBDeviceAdded()
        RaiseEvent USBDeviceAdded()
    End Sub

    Protected Sub RaiseEvent_USBDevicePresent(ByVal DevicePresent As Boolean)
        RaiseEvent USBDevicePresent(DevicePresent)
    End Sub

    Protected Sub RaiseEvent_USBDeviceRemoved()
        RaiseEvent USBDeviceRemoved()
    End Sub

#End Region


End Class
