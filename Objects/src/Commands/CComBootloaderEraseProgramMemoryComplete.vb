' Represents the notice that program memory has been erased. It is built empty for sending, or
' parsed from a frame whose byte at offset 1 holds the completion flag.
Namespace Commands

    <Serializable()> Public Class CComBootloaderEraseProgramMemoryComplete
        Inherits CComBootloaderParent


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Only the single byte at offset 1 is taken.
            PushPayLoad(FrameBytes.GetByteArray(1, 1))
        End Sub

#Region " Public properties "

        Public ReadOnly Property EraseComplete() As Boolean
            Get
                ' Only a value of exactly 1 counts as complete; 0 or any other value gives False.
                If _Payload(CommandInformation.EraseComplete).FrameValue = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#Region " Private members "

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderEraseProgramMemoryComplete
            End Get
        End Property

        Private Enum CommandInformation
            EraseComplete = 0
        End Enum

#End Region

    End Class

End Namespace
