' Carries a controller's one-byte response to a reader synchronise, built either from a Responses
' value or from a received frame. Its command byte is cbSynchroniseReader, the same one the
' request classes report, so the command byte alone does not tell request and response apart.
Option Strict On
Namespace Commands
''' <summary>
''' Sent From A Controller In repsonse to a synchronise command for the Secondary Reader Configuration
''' </summary>
<Serializable()> Public Class CComSynchroniseReaderResponse
    Inherits CComGeneralSynchroniseCommand

#Region "Construction"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal response As CCommandFrame.Responses)
        MyBase.New()
        ' The value is stored as a single byte, so only Responses values from 0 to 255 round-trip
        ' through Response.
        PushPayload(CInt(response), 1)
    End Sub
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes, False)
        ' Takes exactly one byte, starting at index 1, as payload item 0, which Response later
        ' reads.
        PushPayload(FrameBytes.GetByteArray(1, 1))
    End Sub

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseReader
        End Get
    End Property
    Public ReadOnly Property Response() As CCommandFrame.Responses
        Get
            Return CType(_Payload(CommandInformation.ciSynchroniseReaderResponse).FrameValue, CCommandFrame.Responses)
        End Get
    End Property
#End Region
#Region "Command Information"
    Private Enum CommandInformation
        ciSynchroniseReaderResponse = 0
    End Enum
#End Region

End Class
End Namespace
