' Abstract base for synchronise commands. Both constructors are protected, and the frame
' constructor passes WriteFrameToFile, which defaults to False, on to CCommandFrame.
Namespace Commands
    <System.Serializable()> Public MustInherit Class CComGeneralSynchroniseCommand
        Inherits CCommandFrame

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal FrameBytes As CFrame, Optional ByVal WriteFrameToFile As Boolean = False)
            MyBase.New(FrameBytes, WriteFrameToFile)
        End Sub
    End Class
End Namespace
