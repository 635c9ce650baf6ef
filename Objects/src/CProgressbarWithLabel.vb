''' <summary>
''' A progress bar with a centred label that shows the percent complete. Value, PerformStep and size
''' changes each call formatLabel. When ShowPercentComplete is on, formatLabel recomputes the
''' label's text and horizontal position and hides the label at 0%. Value is shadowed so that input
''' is clamped into Minimum..Maximum first.
''' </summary>
Public Class CProgressbarWithLabel
    Inherits ProgressBar
    Dim _ShowPercentComplete As Boolean
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.Controls.Add(PercentComplete)
        formatLabel()
    End Sub
    Public Property ShowPercentComplete() As Boolean
        Get
            Return _ShowPercentComplete
        End Get
        Set(ByVal value As Boolean)
            _ShowPercentComplete = value
            PercentComplete.Visible = _ShowPercentComplete
            formatLabel()
        End Set
    End Property
    Private Sub formatLabel()
        If ShowPercentComplete Then
            ' Only Value and Maximum are used. Value 37 of 150 gives 24.67, which CInt rounds to
            ' 25%. Value 1 of 200 gives 0.5, which CInt rounds to even as 0%, so the label is
            ' hidden.
            PercentComplete.Text = CInt(Me.Value / Me.Maximum * 100) & "%"
            ' This centres the label horizontally: with Width 200 and a 40-wide label, Left is 80.
            Me.PercentComplete.Left = CInt((Me.Width - PercentComplete.Width) / 2)
            If PercentComplete.Text = "0%" Then
                PercentComplete.Visible = False
            Else
                PercentComplete.Visible = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Because the property is Shadows, code holding a plain ProgressBar reference sets the base
    ''' Value and skips both the clamp and the label update.
    ''' </summary>
    Public Shadows Property Value() As Integer
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range input is clamped rather than rejected, so -5 becomes Minimum and
            ' anything above Maximum becomes Maximum.
            If value <= Minimum Then
                MyBase.Value = Minimum
            ElseIf value > Maximum Then
                MyBase.Value = Maximum
            Else
                MyBase.Value = value
            End If
            formatLabel()
        End Set
    End Property
    Public Shadows Sub PerformStep()
        MyBase.PerformStep()
        formatLabel()
    End Sub

    Private Sub CProgressbarWithLabel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        formatLabel()
    End Sub
End Class
