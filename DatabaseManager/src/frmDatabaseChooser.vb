' Dialog that lets the user pick a database type and, for Firebird, a database file. It splits the
' chosen path into a server and a location, which callers read through DatabaseServer and
' DatabaseLocation. btnNext_Click drives the choice and ParseFileName does the split. SettingsMan
' is set only in the Load handler, so saving depends on the form having loaded first. Closing with
' OK means a file was accepted; Abort means the file dialog was cancelled.
Option Strict On
Option Explicit On 

Public Class frmDatabaseChooser

    Private SettingsMan As Singletons.CSettingsManager
    Private _SaveSettings As Boolean = True

    Public Sub New(Optional ByVal SaveSettings As Boolean = True)
        MyBase.New()

        InitializeComponent()
        _SaveSettings = SaveSettings
    End Sub

    ''' <summary>
    ''' Next stays disabled until either type is chosen, and nothing here disables it again.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radFirebird.CheckedChanged, radMySQL.CheckedChanged

        If radMySQL.Checked Or radFirebird.Checked Then
            btnNext.Enabled = True
        End If

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        If radMySQL.Checked Then
            fbdOpenDatabase.ShowDialog()
        ElseIf radFirebird.Checked Then
            With ofdOpenDatabase
                .Title = "Select the Firebird database to use"
                .Filter = "Firebird Databases (*.FDB)|*.FDB|All Files (*.*)|*.*"
                .Multiselect = False
                ' Repeats the file dialog until DialogResult is set, which also closes the modal
                ' form. Picking the reserved file name leaves the result at None and asks again.
                Do
                    If .ShowDialog() = DialogResult.OK Then
                        ParseFileName(.FileName)

                        If System.IO.Path.GetFileName(_strLocation).ToLower = "HiddenFireBirdDatabase.fdb".ToLower Then
                            MessageBox.Show("It is not possible to select that file. Please select another database.", "Invalid selection!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Else
                            ' Registry writes happen only when the form was built with
                            ' SaveSettings true; the properties are filled either way.
                            If _SaveSettings Then
                                SettingsMan.SaveSetting(Singletons.CSettingsManager.SettingTypes.DatabaseServer, _strServer)
                                SettingsMan.SaveSetting(Singletons.CSettingsManager.SettingTypes.DatabaseLocation, _strLocation)
                            End If
                            Me.DialogResult = DialogResult.OK
                        End If
                    Else

                        Me.DialogResult = DialogResult.Abort
                    End If
                Loop Until Me.DialogResult <> DialogResult.None
            End With
        End If

    End Sub

    Private _strLocation As String
    ReadOnly Property DatabaseLocation() As String
        Get
            Return _strLocation
        End Get
    End Property
    Private _strServer As String
    ReadOnly Property DatabaseServer() As String
        Get
            Return _strServer
        End Get
    End Property

    ''' <summary>
    ''' A UNC path is split at its first backslash. For example, \\srv\share\dir\db.fdb gives server
    ''' srv; the share segment is then dropped, leaving location \dir\db.fdb. Any other path is
    ''' taken as a local file on localhost.
    ''' </summary>
    Private Sub ParseFileName(ByVal strFileName As String)

        If Strings.Left(strFileName, 2) = "\\" Then
            strFileName = strFileName.TrimStart(CChar("\"))
            _strServer = Mid(strFileName, 1, strFileName.IndexOf("\"))
            _strLocation = Mid(strFileName, strFileName.IndexOf("\") + 1)
            _strLocation = _strLocation.TrimStart(CChar("\"))
            _strLocation = Mid(_strLocation, _strLocation.IndexOf("\") + 1)

            MessageBox.Show("When connecting to databases on remote servers the location of the database needs to be set to the exact location of the database on the remote server (typically ""C:\Program Files\Example Systems\ExampleApp\ExampleApp.FDB""). Please check this is set correctly to continue.", "Check remote database location", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Dim DBLocationForm As New frmVerifyDatabaseLocation(_strServer, _strLocation)
            ' The verification form may replace both values. If it is not confirmed, the parsed
            ' values stay.
            If DBLocationForm.ShowDialog = DialogResult.OK Then

                _strLocation = DBLocationForm.DatabaseLocation
                _strServer = DBLocationForm.DatabaseServer
            End If
            DBLocationForm.Dispose()
            DBLocationForm = Nothing
        Else
            _strLocation = strFileName
            _strServer = "localhost"
        End If

    End Sub

    Private Sub frmDatabaseChooser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SettingsMan = Singletons.CSettingsManager.GetInstance

    End Sub
End Class
