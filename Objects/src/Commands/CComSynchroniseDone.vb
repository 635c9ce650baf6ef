Option Strict On
Namespace Commands
''' <summary>
''' Send From PC to a Controller to signify that the synch process is done
''' </summary>
<Serializable()> Public Class CComSynchroniseDone
    Inherits CComGeneralSynchroniseCommand

#Region "Construction"
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Parsing pushes no payload here, so the command byte alone carries the meaning of this
    ''' message.
    ''' </summary>
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseDone
        End Get
    End Property
#End Region

End Class
End Namespace
