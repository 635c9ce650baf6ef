<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CProgressbarWithLabel
    Inherits System.Windows.Forms.ProgressBar

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PercentComplete = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'PercentComplete
        '
        Me.PercentComplete.AutoSize = True
        Me.PercentComplete.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PercentComplete.Location = New System.Drawing.Point(0, 0)
        Me.PercentComplete.Name = "PercentComplete"
        Me.PercentComplete.Size = New System.Drawing.Size(100, 23)
        Me.PercentComplete.TabIndex = 0
        Me.PercentComplete.Visible = False
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PercentComplete As System.Windows.Forms.Label

End Class
