''' <summary>
''' Lets the user confirm or edit a database server and file location, read back through read-only
''' properties; OK is disabled while either box is empty.
''' </summary>
Public Class frmVerifyDatabaseLocation

    Private Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    Public Sub New(ByVal Server As String, ByVal Location As String)
        ' Runs InitializeComponent first so the text boxes exist; assigning their text raises
        ' TextChanged, which sets OK's state.
        Me.New()
        txtLocation.Text = Location
        txtServer.Text = Server
    End Sub

    Public ReadOnly Property DatabaseLocation() As String
        Get
            Return txtLocation.Text
        End Get
    End Property
    Public ReadOnly Property DatabaseServer() As String
        Get
            Return txtServer.Text
        End Get
    End Property
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLocation.TextChanged, txtServer.TextChanged
        If txtLocation.Text = String.Empty Or txtServer.Text = String.Empty Then
            btnOK.Enabled = False
        Else
            btnOK.Enabled = True
        End If
    End Sub

    Private Sub btnSetToTypical_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetToTypical.Click
        ' Only the location changes; TextChanged re-checks OK.
        txtLocation.Text = "C:\Program Files\Contoso Labs\RaldaTix\RaldaTix.FDB"
    End Sub
End Class
