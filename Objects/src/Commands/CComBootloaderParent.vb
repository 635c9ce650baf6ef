Option Strict On
Namespace Commands
''' <summary>
''' Live is Hell; but the Bootloader adds another layer of Purgatory
''' </summary>
<Serializable()> Public MustInherit Class CComBootloaderParent
    Inherits CCommandFrame
#Region "Construction"
    ''' <summary>
    ''' Both constructors are protected, so only a bootloader subclass can build one of these
    ''' frames, either parsed from bytes or empty.
    ''' </summary>
    Protected Sub New(ByVal FrameBytes As CFrame, Optional ByVal WriteFrameToFile As Boolean = False)
        MyBase.New(FrameBytes, WriteFrameToFile)
    End Sub
    Protected Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
End Namespace
