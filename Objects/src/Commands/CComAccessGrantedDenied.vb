Option Strict On
Namespace Commands
''' <summary>
''' Instructs a Controller if access is to be Granted or Denied
''' </summary>
<Serializable()> Public Class CComAccessGrantedDenied
    Inherits CCommandFrame

    ''' <summary>
    ''' Instructs a head to allow or deny access
    ''' </summary>
    ''' <param name="myTagRecord">The tag record to be sent to the reader</param>
    ''' <param name="myHeadStatusRequest">The head status command may have altered the grant reason, so send it back</param>
    Public Sub New(ByVal myTagRecord As CTagObject, ByVal myHeadStatusRequest As CComHeadStatusRequest)
        MyBase.New()
        Dim b As Integer
        ' Payload order is head address (1 byte), reason (2), then 1+1+2+1+2 tag bytes, 10 bytes
        ' in all either way.
        PushPayload(myHeadStatusRequest.HeadAddress, 1)
        ' Granted sends the AccessAllowedInfo code and denied sends the AccessDenied code, both in
        ' the same two-byte slot.
        If myHeadStatusRequest.AccessAllowed = True Then
            b = myHeadStatusRequest.AccessAllowedInfo
        Else
            b = myHeadStatusRequest.AccessDenied
        End If
        PushPayload(b, 2)
        If Not myTagRecord Is Nothing Then
            PushPayload(0, 1)
            ' This head's limited-uses counter number is sent and also picks which counter value
            ' follows it.
            Dim i As Integer = myTagRecord.GetReaderSettings(myHeadStatusRequest.HeadAddress).LimitedUsesCounter
            PushPayload(i, 1)
            Dim f As CFrame = New CFrame(Bytes.WordToBytes(myTagRecord.CounterCurrentValue(i), 2))
            ' The counter value and the tag index each go as two bytes, in the reverse order of
            ' WordToBytes output.
            PushPayload(f.GetReverseByteArray)
            PushPayload(myTagRecord.CurrentAPBLevel, 1)
            f = New CFrame(Bytes.WordToBytes(myTagRecord.TagIndex, 2))
            PushPayload(f.GetReverseByteArray)
        Else
            ' With no tag record the tag fields are zero-filled, so the frame keeps the same
            ' 10-byte length.
            PushPayload(0, 1)
            PushPayload(0, 1)
            PushPayload(0, 2)
            PushPayload(0, 1)
            PushPayload(0, 2)
        End If
    End Sub

    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        PushPayload(FrameBytes.GetByteArray(1, 1))
    End Sub

    Public Overrides ReadOnly Property HeadAddress() As Integer
        Get
            ' The head address is the first payload entry, because the sending constructor pushes
            ' it first.
            Return CType(_Payload(CommandInformation.ciHeadNumber).FrameValue, Integer)
        End Get
    End Property

    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbAccessGrantedDenied
        End Get
    End Property
    Private Enum CommandInformation
        ciHeadNumber = 0
    End Enum

End Class
End Namespace
