' Carries one settings byte from the PC to a controller: bit 0 says whether the controller
' connects to the PC and bit 1 whether timed tags fail to open. The Boolean constructor packs
' these into a one-byte CBitVector. The frame constructor takes one byte from index 1. Both
' getters mask payload item 0 to read them back.
Namespace Commands
''' <summary>
''' Sent From PC To A controller on synchronisation to various system settings
''' </summary>
<Serializable()> Public Class CComSynchroniseSystemSettings
    Inherits CComGeneralSynchroniseCommand


#Region "Construction"
    Public Sub New(ByVal FrameBytes As CFrame)
        MyBase.New(FrameBytes)
        PushPayload(FrameBytes.GetByteArray(1, 1))
    End Sub

    ''' <summary>
    ''' Creates a new command object 
    ''' </summary>
    Public Sub New(ByVal ControllerConnectsToPCValue As Boolean, ByVal TimedTagsFailToOpen As Boolean)
        MyBase.New()
        ' CBitVector(1) holds one byte. Indexes 0 and 1 take the two flags and index 7 is written
        ' False.
        Dim ByteValue As CBitVector = New CBitVector(1)
        ByteValue(0) = ControllerConnectsToPCValue
        ByteValue(1) = TimedTagsFailToOpen
        ByteValue(7) = False
        PushPayload(ByteValue.ByteArray)
    End Sub
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property CommandByte() As CCommandFrame.CommandBytes
        Get
            Return CCommandFrame.CommandBytes.cbSynchroniseSystemSettings
        End Get
    End Property
    Public ReadOnly Property ControllerAttachesToPC() As Boolean
        Get
            ' Example: a settings byte of 3 gives True here and True for TimedTagsFailToOpen,
            ' while a byte of 2 gives False here and True there.
            If (PayLoad(CommandInformation.SettingsByte).FrameValue And 1) > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property TimedTagsFailToOpen() As Boolean
        Get
            ' Reads bit 1, the same bit the constructor sets from TimedTagsFailToOpen.
            If (PayLoad(CommandInformation.SettingsByte).FrameValue And 2) > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

#End Region
#Region "Command Information"
    Private Enum CommandInformation
        SettingsByte = 0
    End Enum
#End Region
End Class
End Namespace
