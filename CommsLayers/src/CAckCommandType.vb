' Pairs a request frame with the reply that answers it, and lets one thread wait for that reply. A
' waiter blocks on AutoResetEvent. Assigning ReplyCommand stores the frame and sets the event,
' which releases one waiter and then resets itself.
Imports System
Imports Objects
Imports System.Threading

Public Class CAckCommandType

#Region "Variables"

    Private _ReplyCommand As CCommandFrame
    Private _AutoResetEvent As New System.Threading.AutoResetEvent(False)
    Private _RequestingData As CFrame

#End Region

#Region "Constructors"

    Public Sub New(ByVal RequestingCommand As CFrame)
        _RequestingData = RequestingCommand
    End Sub

#End Region

#Region "Public Methods"

    Public Function PrintCommandFrame() As String
        ' This can be called before any reply has arrived, so callers get placeholder text instead
        ' of an exception.
        If ReplyCommand Is Nothing Then Return "No Command Frame"
        Return ReplyCommand.PrintHexBytes(True, True)
    End Function

#End Region

#Region "Properties"

    Public Property ReplyCommand() As CCommandFrame
        Get
            Return _ReplyCommand
        End Get
        Set(ByVal Value As CCommandFrame)
            _ReplyCommand = Value
            'Signal waitone to continue.
            _AutoResetEvent.Set()
        End Set
    End Property

    Public Property RequestingCommand() As CFrame
        Get
            Return _RequestingData
        End Get
        Set(ByVal Value As CFrame)
            _RequestingData = Value
        End Set
    End Property

    Public ReadOnly Property RequestingCommandByte() As CCommandFrame.CommandBytes
        Get
            ' With no request frame the command byte reads as 0. Otherwise it is the byte at index
            ' 1 of the request frame.
            If _RequestingData Is Nothing Then Return 0
            Return _RequestingData.GetByte(1)
        End Get
    End Property

#End Region

#Region "Synchronisation Properties"

    Public ReadOnly Property AutoResetEvent() As AutoResetEvent
        Get
            Return _AutoResetEvent
        End Get
    End Property

#End Region

End Class
