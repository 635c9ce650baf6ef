Option Strict On
Namespace Commands
<Serializable()> Public Class CComBootloaderAck
    Inherits CComBootloaderParent
    ''' <summary>
    ''' Response After a boot loader Command; or the response from the engineer login
    ''' </summary>
    Public Enum AckResponses
        ''' <summary>
        ''' Zero is plain success and one asks for confirmation later. Failure codes count down from
        ''' &amp;HFF.
        ''' </summary>
        arSuccessButConfirmLater = &H1
        arSuccess = &H0
        arChecksumFailure = &HFF
        arDiscriminatorFailure = &HFE
        arIncorrectCommand = &HFD
        arIncorrectArgument = &HFC
        arIncorrectMemoryAddress = &HFB
        arBootloaderUnlocked = &HFA
        arWriteFailure = &HF9
        arPowerOnFailure = &HF8
        ' The two replies to the bootloader status query (cbBootloaderQueryBootloaderStatus): the
        ' next free success code and the next free failure code.
        Requested_Information_Succeeded = &H2
        Failed = &HF7
    End Enum

#Region "Construction"
    ''' <summary>
    ''' Response to a request Command; or Acknowledge a real command
    ''' </summary>
    Public Sub New(ByVal Response As AckResponses)
        MyClass.New()
        ' The response is pushed as a single byte, so every AckResponses value must stay within 0
        ' to &HFF.
        PushPayload(CInt(Response), 1)
    End Sub

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        ' Keeps the frame bytes from index 1 onward. AckResponse reads the first payload entry of
        ' these.
        PushPayload(FrameBytes.GetByteArray(1))
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
#End Region


#Region "Properties"
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbBootloaderAck
        End Get
    End Property
    Public ReadOnly Property AckResponse() As AckResponses
        Get
            ' A received byte that matches no AckResponses member is still cast and returned as
            ' its bare number, not rejected.
            Return CType(_Payload(CommandInformation.ciAckResponse).FrameValue, AckResponses)
        End Get
    End Property

#End Region
#Region "Command Information"
    Private Enum CommandInformation
        ciAckResponse = 0
    End Enum
#End Region

End Class
End Namespace
