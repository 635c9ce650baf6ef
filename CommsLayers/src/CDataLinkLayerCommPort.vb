' Serial-port link layer. It configures an OpenNETCF SerialPort, writes packaged frames to it and
' feeds each batch of received bytes into the base class's frame parser. GetInstance builds a new
' instance under the base class's shared mutex and stores it as the shared _dllLayer. A call to
' the base four-argument SendData packages the frame, then dispatches to the one-argument override
' here, which writes the bytes and opens the port on demand. Close stops the base frame returner
' and then closes and drops the port, so later writes return False.
Imports System.Windows.Forms
Imports OpenNETCF
Imports OpenNETCF.IO.Ports
Imports WinUSBNet

Public Class CDataLinkLayerCommPort
    Inherits CDataLinkLayerNew

#Region "Declarations"

    Public Enum BaudRates
        br000110 = 110
        br000300 = 300
        br000600 = 600
        br001200 = 1200
        br002400 = 2400
        br004800 = 4800
        br009600 = 9600
        br014400 = 14400
        br019200 = 19200
        br038400 = 38400
        br056000 = 56000
        br057600 = 57600
        br115200 = 115200
        br128000 = 128000
        br256000 = 256000
    End Enum
#End Region

#Region "CommPort Variables"
    Public Enum DataBits
        Five = 5
        Six = 6
        Seven = 7
        Eight = 8
    End Enum
    Public Enum DataParity
        None
        Odd
        Even
        Mark
        Space
    End Enum
    Public Enum DataStopBits
        One
        OnePointFive
        Two
    End Enum
#End Region


#Region "CommPort Properties"

    ''' <summary>
    ''' Creates a new instance with the passed settings, which becomes the shared one. A link made
    ''' to test a port (Auto Detect) so never takes over, or closes, the link already open.
    ''' </summary>
    Public Shared Function GetInstance(ByVal Port As Integer, _
                                       ByVal Address As Long, _
                                       Optional ByVal BaudRate As BaudRates = BaudRates.br057600, _
                                       Optional ByVal BufferSize As Integer = 4096, _
                                       Optional ByVal pWordWidth As Integer = 1, _
                                       Optional ByVal DataBit As DataBits = DataBits.Eight, _
                                       Optional ByVal Parity As DataParity = DataParity.None, _
                                       Optional ByVal StopBit As DataStopBits = DataStopBits.One) As CDataLinkLayerNew

        ' Serializes replacement of the shared _dllLayer with other users of _mu. The Finally
        ' releases the mutex even when the constructor throws.
        _mu.WaitOne() 'Waiting for other thread to release the dlllayer object
        Try
                ' Any instance stored earlier is overwritten here without being closed, so the
                ' last successful call decides what _dllLayer refers to.
                _dllLayer = New CDataLinkLayerCommPort(Port, _
                                                       Address, _
                                                       BaudRate, _
                                                       BufferSize, pWordWidth, _
                                                       DataBit, _
                                                       Parity, _
                                                       StopBit)
        Catch ex As Exception
            Throw ex
        Finally
            _mu.ReleaseMutex()
        End Try
        Return _dllLayer
    End Function

    Private Sub New(ByVal Port As Integer, _
                    ByVal Address As Long, _
                    Optional ByVal BaudRate As BaudRates = BaudRates.br057600, _
                    Optional ByVal BufferSize As Integer = 4096, _
                    Optional ByVal pWordWidth As Integer = 1, _
                    Optional ByVal DataBit As DataBits = DataBits.Eight, _
                    Optional ByVal Parity As DataParity = DataParity.None, _
                    Optional ByVal StopBit As DataStopBits = DataStopBits.One)

        MyBase.New()
        ' The base constructor has already added BootLoaderChannel, so Address becomes the second
        ' list entry, which the three-argument SendData uses as sender. An Address equal to
        ' BootLoaderChannel is not added twice.
        AddAddress(Address)

        myCommport = New SerialPort
        myCommport.StopBits = StopBit
        myCommport.DataBits = DataBit
        myCommport.Parity = Parity
        myCommport.BaudRate = BaudRate
        ' Port 3, for example, gives the port name "Com3".
        myCommport.PortName = "Com" & Port
        myCommport.ReadBufferSize = BufferSize
        ' A threshold of one raises the received event as soon as any byte waits, so one frame can
        ' arrive over several events; the base parser buffers the pieces.
        myCommport.ReceivedBytesThreshold = 1
    End Sub

    Private WithEvents myCommport As SerialPort


    ''' <summary>
    ''' Reads whatever bytes are available and hands them to NewDataArrived. A dropped or closed
    ''' port makes the handler do nothing, and any exception is written to a log file rather than
    ''' leaving the handler.
    ''' </summary>
    Private Sub port_ReceivedEvent(ByVal sender As Object, ByVal e As OpenNETCF.IO.Ports.SerialReceivedEventArgs) Handles myCommport.ReceivedEvent
        Try
            Try
                If (myCommport IsNot Nothing) AndAlso (myCommport.IsOpen) Then
                    Dim myBytes() As Byte = myCommport.Read()
                    NewDataArrived(myBytes)
                    Return
                End If
            Catch ex As Exception
                Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
            End Try
        Catch ex As Exception
            Singletons.CErrorManager.WriteToFile(ex.Message & " » " & ex.StackTrace, "C:\ServiceErrors.txt")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the port is already open or opens now, and False on any failure.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        Try
            If Not myCommport.IsOpen Then myCommport.Open()
            Return True
        Catch appException As ApplicationException
            ' Only COM-port messages ending in "not found" or "being used by another application"
            ' are shown, as a service-notification message box. Every other failure just returns
            ' False.
            If appException.Message.StartsWith("COM") Then
                If appException.Message.EndsWith("not found on this computer.", StringComparison.InvariantCultureIgnoreCase) Then
                    MessageBox.Show(appException.Message, _
                                    "Error!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error, Windows.Forms.MessageBoxDefaultButton.Button1, _
                                    MessageBoxOptions.ServiceNotification)
                ElseIf appException.Message.EndsWith("is being used by another application.", StringComparison.InvariantCultureIgnoreCase) Then
                    MessageBox.Show(appException.Message, _
                                    "Error!", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error, Windows.Forms.MessageBoxDefaultButton.Button1, _
                                    MessageBoxOptions.ServiceNotification)
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the envelope bytes and then lets the base raise RawDataSent. It returns False when
    ''' the write throws, or when Close has set the port to Nothing.
    ''' </summary>
    Public Overrides Function SendData(ByVal RawData As Objects.CFrame) As Boolean
        Try
            If Not myCommport Is Nothing Then
                ' Open's result is ignored here, so the write that follows decides the outcome.
                If Not myCommport.IsOpen Then Open()
                myCommport.Write(RawData.GetByteArray)
                MyBase.SendData(RawData)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens the port first so a failure is reported as a port problem. The base then packages the
    ''' frame and calls back into the override above to write it.
    ''' </summary>
    Public Overrides Sub SendData(ByVal myData As Objects.CFrame, ByVal RXAddress As Long, ByVal TXAddress As Long, Optional ByVal SequenceNumber As Byte = Nothing)
        Try
            If Not myCommport Is Nothing Then
                If Not myCommport.IsOpen Then myCommport.Open()
            End If
        Catch e As Exception
            Throw New Exception("Could not open comm port. Has it already been opened by another application?")
        End Try

        MyBase.SendData(myData, RXAddress, TXAddress, SequenceNumber)
    End Sub

    Public Overrides ReadOnly Property UsesUSB() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The base shutdown runs before the port is closed and dropped, and every exception here is
    ''' swallowed.
    ''' </summary>
    Public Overrides Sub Close()
        Try
            MyBase.Close()
            If myCommport IsNot Nothing AndAlso myCommport.IsOpen Then
                myCommport.Close()
            End If
            myCommport = Nothing
        Catch ex As Exception
            'Throws an Exception when already closed!
        End Try
    End Sub

#End Region

End Class
