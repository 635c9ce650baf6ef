Namespace Commands

    ''' <summary>
    ''' Decodes a ping reply. The head number comes from offset 1, and everything from offset 2 to
    ''' the end becomes one response entry.
    ''' </summary>
    <Serializable()> _
    Public Class CComPing
        Inherits CCommandFrame


#Region "   Constructors "

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Each PushPayload call adds the next _Payload entry, so this push must stay first for
            ' HeadAddress to read entry 0.
            PushPayload(FrameBytes.GetByteArray(1, 1))
            PushPayload(FrameBytes.GetByteArray(2, -1))
        End Sub

#End Region

#Region "    Enumerators     "

        ''' <summary>
        ''' Indexes follow the constructor's push order, so a new field needs its own push at the
        ''' matching position.
        ''' </summary>
        Private Enum CommandInformation As Integer
            ciHeadNumber = 0
            ciResponse = 1
        End Enum

#End Region

#Region "   Properties  "

        Public Overrides ReadOnly Property HeadAddress() As Integer
            Get
                Return _Payload(CommandInformation.ciHeadNumber).FrameValue
            End Get
        End Property

        Public ReadOnly Property Response() As CCommandFrame.Responses
            Get
                ' The numeric FrameValue of the tail entry is returned as a Responses value
                ' without being checked against that enum's members.
                Return _Payload(CommandInformation.ciResponse).FrameValue
            End Get
        End Property

        Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
            Get
                Return CommandBytes.cbPing
            End Get
        End Property

#End Region

    End Class


End Namespace
