''' <summary>
''' A status bar that hosts a progress bar child control and lays it over one chosen panel. Setting
''' ProgressBarPanel records the panel index and, when that panel already exists, makes it
''' owner-drawn so the bar raises DrawItem for it. The DrawItem handler then moves and sizes the
''' progress bar to that panel's bounds and shows it.
''' </summary>
Public Class CProgressStatus
    Inherits StatusBar
    ''' <summary>
    ''' A value of -1 means no panel hosts the progress bar, and the draw handler skips negative
    ''' indexes.
    ''' </summary>
    Private _progressBarPanelIndex As Integer = -1

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.Controls.Add(ProgressBar)
    End Sub
    Public Property ProgressBarPanel() As Integer
        Get
            Return _progressBarPanelIndex
        End Get
        Set(ByVal value As Integer)
            ' The index is stored even when no such panel exists yet, but the style is set only
            ' against an existing panel: with three panels, value 2 styles Panels(2); with two
            ' panels, it just stores 2.
            _progressBarPanelIndex = value
            If MyBase.Panels.Count >= 0 Then
                If MyBase.Panels.Count > _progressBarPanelIndex Then
                    If _progressBarPanelIndex >= 0 Then
                        MyBase.Panels(_progressBarPanelIndex).Style = StatusBarPanelStyle.OwnerDraw
                    End If
                End If
            End If
        End Set
    End Property
    Protected Overridable Sub MyBase_DrawItem(ByVal sender As Object, ByVal sbdevent As System.Windows.Forms.StatusBarDrawItemEventArgs) Handles MyBase.DrawItem
        Try
            Me.SuspendLayout()
            Select Case sbdevent.Index
                Case _progressBarPanelIndex
                    If _progressBarPanelIndex >= 0 Then
                        ' The bounds are reapplied on every draw, so the bar follows the panel
                        ' when the status bar is resized.
                        ProgressBar.Location = New Point(sbdevent.Bounds.X, sbdevent.Bounds.Y)
                        ProgressBar.Size = New Size(sbdevent.Bounds.Width, sbdevent.Bounds.Height)
                        ProgressBar.Show()
                    End If
            End Select
        Catch ex As Exception
        Finally
            ' This runs in Finally, so layout is resumed even if positioning throws.
            Me.ResumeLayout()
        End Try

    End Sub

End Class
