' Checks whether a device is sending on a port by opening an application layer on it and waiting
' for incoming data. The NewDataAvailable handler sets DataReceived, and its setter sets the
' manual-reset event that TestPort waits on.
Imports System.Threading
Imports Objects

Public Class CTestCommPort

#Region "<<<Port Test variables>>>"

    Private WithEvents _AppLayer As CApplicationLayer
    Private _DataReceived As New CThreadSafeBoolean(False)
    Private _manualReset As New ManualResetEvent(False)
    Private _Command As CCommandFrame

#End Region

    Public Function TestPort(ByVal Port As Integer, Optional ByVal GUID As String = "") As Boolean
        ' An exception is swallowed here, and the result keeps its default of False.
        Try
            'Setup a link to the port for 1 similarity test
            Me._AppLayer = New CApplicationLayer(Port, &HFF, True, CDataLinkLayerCommPort.BaudRates.br057600, 1, False, False, GUID, Nothing)

            '<<<< Open the Port >>>>
            Me._AppLayer.Open()

            '<<<< Wait for a similarity frame >>>>
            If _manualReset.WaitOne(2000, False) Then
                ' Data arrived within 2000 ms of opening the port. Otherwise the wait times out
                ' and the result is False.
                TestPort = True
            Else
                TestPort = False
            End If

            'Close the port.
            Me._AppLayer.Close()

        Catch ex As Exception
        End Try

    End Function


    Private Property DataReceived() As Boolean
        Get
            Return _DataReceived.GetValue
        End Get
        Set(ByVal Value As Boolean)
            _DataReceived.SetValue(Value, CThreadSafeMember.ChangeSourceEnum.Neither)
            'Only reset if true!!!
            If DataReceived Then _manualReset.Set()
        End Set
    End Property

    Private Sub _AppLayer_NewDataAvailable(ByVal Command As Objects.CCommandFrame) Handles _AppLayer.NewDataAvailable
        DataReceived = True
        Me._Command = Command
    End Sub
End Class
