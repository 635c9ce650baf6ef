' Carries the firmware version as major, minor and build revisions, either as an update sent to
' the device or as the device's reply. Both classes share one layout: frame offsets 1, 2 and 3
' become payload items 0, 1 and 2, and the same three one-byte items are pushed when building from
' numbers. The revision properties read those items back, and the version strings are built from
' them. Version returns a string on the update and a System.Version on the reply.
Namespace Commands

    <Serializable()> Public Class CComBootloaderUpdateFirmwareVersion
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Push order sets the payload indices: major becomes item 0, minor item 1 and build
            ' item 2. Reordering these lines would shift every revision property.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMajorStart, 1))
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMinorStart, 1))
            ' Build is read with length -1, unlike major and minor, which use 1.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciBuildStart, -1))
        End Sub

        Public Sub New(ByVal MajorRevision As Byte, ByVal MinorRevision As Byte, ByVal BuildRevision As Byte)
            MyBase.New()
            ' Each revision widens to Long and is pushed as a one-byte item, matching the one-byte
            ' fields a parsed frame yields.
            PushPayLoad(CLng(MajorRevision), 1)
            PushPayLoad(CLng(MinorRevision), 1)
            PushPayLoad(CLng(BuildRevision), 1)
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

        Public ReadOnly Property BuildRevision() As Byte
            Get
                Return CType(_Payload(CommandInformation.ciBuildRevision).FrameValue, Byte)
            End Get
        End Property

        Public ReadOnly Property VersionSortable() As String
            Get
                ' Each part is zero-padded to three digits so that text order matches numeric
                ' order. For example, 1, 12, 3 gives 001.012.003, which sorts before 001.100.000.
                ' A byte never exceeds 255, so three digits suffice.
                Return MajorRevision.ToString.PadLeft(3, "0"c) & "." & MinorRevision.ToString.PadLeft(3, "0"c) & "." & BuildRevision.ToString.PadLeft(3, "0"c)
            End Get
        End Property

        Public ReadOnly Property Version() As String
            Get
                ' Unpadded, so 1, 12, 3 gives 1.12.3. This form does not sort numerically: as
                ' text, 1.9.0 comes after 1.12.0.
                Return MajorRevision & "." & MinorRevision & "." & BuildRevision
            End Get
        End Property

#End Region

#Region " Private members "

        ''' <summary>
        ''' Private, so callers must pass a frame or three revision numbers.
        ''' </summary>
        Private Sub New()
            'non exist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderUpdateFirmwareVersion
            End Get
        End Property

        ''' <summary>
        ''' The *Revision names are payload indices (0 to 2) and the *Start names are frame offsets
        ''' (1 to 3). Each offset is one above its index because frame offset 0 is not copied into
        ''' the payload.
        ''' </summary>
        Private Enum CommandInformation
            ciMajorRevision = 0
            ciMinorRevision = 1
            ciBuildRevision = 2
            ciMajorStart = 1
            ciMinorStart = 2
            ciBuildStart = 3
        End Enum

#End Region

    End Class

    <Serializable()> Public Class CComBootloaderReplyFirmwareVersion
        Inherits CComBootloaderParent

        Public Sub New(ByVal FrameBytes As CFrame)
            MyBase.New(FrameBytes, False)
            ' Same offsets and push order as the update command, so the revision properties line
            ' up with items 0, 1 and 2.
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMajorStart, 1))
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciMinorStart, 1))
            PushPayLoad(FrameBytes.GetByteArray(CommandInformation.ciBuildStart, -1))
        End Sub

        Public Sub New(ByVal MajorRevision As Byte, ByVal MinorRevision As Byte, ByVal BuildRevision As Byte)
            MyBase.New()
            PushPayLoad(CLng(MajorRevision), 1)
            PushPayLoad(CLng(MinorRevision), 1)
            PushPayLoad(CLng(BuildRevision), 1)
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

        Public ReadOnly Property BuildRevision() As Byte
            Get
                Return CType(_Payload(CommandInformation.ciBuildRevision).FrameValue, Byte)
            End Get
        End Property

        Public ReadOnly Property VersionSortable() As String
            Get
                Return MajorRevision.ToString.PadLeft(3, "0"c) & "." & MinorRevision.ToString.PadLeft(3, "0"c) & "." & BuildRevision.ToString.PadLeft(3, "0"c)
            End Get
        End Property

        Public ReadOnly Property Version() As Version
            Get
                ' The three bytes widen to Integer for System.Version, so 1, 12, 3 gives 1.12.3
                ' with Revision left at -1.
                Return New Version(MajorRevision, MinorRevision, BuildRevision)
            End Get
        End Property

#End Region

#Region " Private members "

        ''' <summary>
        ''' Private, so a reply is built either from a received frame or from three revision
        ''' numbers.
        ''' </summary>
        Private Sub New()
            'non exist
        End Sub

        Public Overrides ReadOnly Property CommandByte() As Objects.CCommandFrame.CommandBytes
            Get
                Return CCommandFrame.CommandBytes.cbBootloaderReplyFirmwareVersion
            End Get
        End Property

        Private Enum CommandInformation
            ciMajorRevision = 0
            ciMinorRevision = 1
            ciBuildRevision = 2
            ciMajorStart = 1
            ciMinorStart = 2
            ciBuildStart = 3
        End Enum

#End Region

    End Class

End Namespace
