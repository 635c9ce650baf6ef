' Carries the hardware version as a major and a minor revision, either as an update sent to the
' device or as the device's reply. Both classes turn frame offsets 1 and 2 into payload items 0
' and 1, and push two items in that order when built from numbers. Version is a plain string on
' the update and a System.Version on the reply.
Imports Microsoft.VisualBasic

Namespace Commands

    <Serializable()> Public Class CComBootloaderUpdateHardwareVersion
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Major and minor take one frame byte each, as the sending constructor pushes them.
            ' ciMinorStart must stay equal to ciMajorStart plus the major width.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMajorStart, 1))
            ' Minor, the last field, is taken with length -1 rather than 1.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMinorStart, -1))
        End Sub

        Public Sub New(ByVal MajorRevision As Byte, ByVal MinorRevision As Byte)
            MyBase.New()
            ' Uses the Byte overload of PushPayLoad; the reply class pushes the same values as
            ' Long with an explicit width of 1.
            PushPayLoad(MajorRevision)
            PushPayLoad(MinorRevision)
        End Sub

#Region " Public Members"

        ''' <summary>
        ''' Major revision.  Example 0.1  : 0
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MajorRevision() As Byte
            Get
                ' Payload item 0 is the first item each constructor pushes.
                Return CType(_Payload(CommandInformation.ciMajorRevision).FrameValue, Byte)
            End Get
        End Property

        ''' <summary>
        ''' Minor Revision.  Example 0.1 : 1
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MinorRevision() As Byte
            Get
                Return CType(_Payload(CommandInformation.ciMinorRevision).FrameValue, Byte)
            End Get
        End Property

        Public ReadOnly Property VersionSortable() As String
            Get
                ' Major 2 and minor 5 give 002.005; three digits hold any byte value, so text
                ' order follows numeric order.
                Return MajorRevision.ToString.PadLeft(3, "0"c) & "." & MinorRevision.ToString.PadLeft(3, "0"c)
            End Get
        End Property

        Public ReadOnly Property Version() As String
            Get
                ' Concatenates the bytes as decimal text, so 2 and 5 give 2.5.
                Return MajorRevision & "." & MinorRevision
            End Get
        End Property

#End Region

#Region " Private members "

        ''' <summary>
        ''' Private, so callers must pass a frame or both revision numbers.
        ''' </summary>
        Private Sub New()
            'non exist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderUpdateHardwareVersion
            End Get
        End Property

        ''' <summary>
        ''' The *Revision values are payload indices. The *Start values are frame offsets.
        ''' </summary>
        Private Enum CommandInformation
            ciMajorRevision = 0
            ciMinorRevision = 1
            ciMajorStart = 1
            ciMinorStart = 2
        End Enum

#End Region

    End Class

    <Serializable()> Public Class CComBootloaderReplyHardwareVersion
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMajorStart, 1))
            ' Same offsets as the update: major comes from offset 1 and minor from offset 2
            ' onward.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMinorStart, -1))
        End Sub

        Public Sub New(ByVal MajorRevision As Byte, ByVal MinorRevision As Byte)
            MyBase.New()
            ' Each revision is widened to Long and pushed as a one-byte item, so item 0 is major
            ' and item 1 is minor.
            PushPayLoad(CLng(MajorRevision), 1)
            PushPayLoad(CLng(MinorRevision), 1)
        End Sub

#Region " Public Members"

        ''' <summary>
        ''' Major revision.  Example 0.1  : 0
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MajorRevision() As Byte
            Get
                Return CType(_Payload(CommandInformation.ciMajorRevision).FrameValue, Byte)
            End Get
        End Property

        ''' <summary>
        ''' Minor Revision.  Example 0.1 : 1
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MinorRevision() As Byte
            Get
                Return CType(_Payload(CommandInformation.ciMinorRevision).FrameValue, Byte)
            End Get
        End Property

        Public ReadOnly Property Version() As Version
            Get
                ' A two-part System.Version, so 2 and 5 give 2.5 with Build and Revision left at
                ' -1.
                Return New Version(MajorRevision, MinorRevision)
            End Get
        End Property

        Public ReadOnly Property VersionSortable() As String
            Get
                ' Same three-digit padding as the update command, so 10 and 3 give 010.003.
                Return MajorRevision.ToString.PadLeft(3, "0"c) & "." & MinorRevision.ToString.PadLeft(3, "0"c)
            End Get
        End Property

#End Region

#Region " Private members "

        ''' <summary>
        ''' Private constructor, not reachable from outside the class.
        ''' </summary>
        Private Sub New()
            'non exist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplyHardwareVersion
            End Get
        End Property

        ''' <summary>
        ''' Payload indices 0 and 1 sit beside frame offsets 1 and 2, as on the update class; keep
        ''' both enums in step if the layout changes.
        ''' </summary>
        Private Enum CommandInformation
            ciMajorRevision = 0
            ciMinorRevision = 1
            ciMajorStart = 1
            ciMinorStart = 2
        End Enum

#End Region

    End Class

End Namespace
