' Extends the AppLife update controller so that it checks for updates on a fixed schedule and
' keeps its update location, proxy options and check interval in My.Settings. A
' System.Threading.Timer runs CheckForUpdateAsync once every UpdateIntervalInDays. The result
' comes back through the CheckForUpdateCompleted handler, which asks the user before calling
' UpdateInteractive. LoadSettings copies the stored values into the controller. Save copies them
' back and writes them to disk, and Reset restores the defaults and then reloads them.
Option Strict On
Imports System
Imports Kjs.AppLife.Update
Imports Kjs.AppLife.Update.Controller
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design

Public Class CPersistedUpdateController
    Inherits UpdateController

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Created in the parameterless constructor, and restarted by the UpdateIntervalInDays setter
    ''' each time the interval changes.
    ''' </summary>
    Private tmrUpdate As System.Threading.Timer

    Private Const DefaultUpdateIntervalInDays As Double = 7.0

    ''' <summary>
    ''' Field initializers run before the constructor body, so the timer created in New always
    ''' starts with the 7-day default.
    ''' </summary>
    Private _UpdateInterval As Double = DefaultUpdateIntervalInDays

    <DebuggerNonUserCode()> _
    Public Sub New(ByVal container As IContainer)
       ' Chaining to the parameterless constructor creates the timer before the component is added
       ' to the container.
       Me.New()

        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    'Component overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The timer is disposed first so that no further update checks are started while the
            ' component is being torn down.
            If disposing AndAlso tmrUpdate IsNot Nothing Then
                tmrUpdate.Dispose()
            End If
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    <DebuggerNonUserCode()> _
    Public Sub New()
        ' This call is required by the Component Designer.
        InitializeComponent()
        ' Due time and period are both the interval, so the first check happens one full interval
        ' after construction and not at startup. For example, 7 days gives 604,800,000 ms.
        tmrUpdate = New System.Threading.Timer(New Threading.TimerCallback(AddressOf tmrUpdate_Tick), Nothing, UpdateIntervalTimespan, UpdateIntervalTimespan)
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Overridable Property DefaultUpdateLocation() As String

    Private Property MyUpdateLocation() As String
        Get
            ' A null or empty saved location falls back to DefaultUpdateLocation.
            If String.IsNullOrEmpty(My.Settings.UpdateLocation) Then
                Return Me.DefaultUpdateLocation
            Else
                Return My.Settings.UpdateLocation
            End If
        End Get
        Set(ByVal value As String)
            My.Settings.UpdateLocation = value
        End Set
    End Property

    Public Sub LoadSettings()
        ' Load in the settings
        Me.UpdateLocation = Me.MyUpdateLocation

        ' Read the other values from the My.Settings class.
        Me.BypassProxyOnLocal = My.Settings.BypassProxyOnLocal
        Me.ProxyAddress = My.Settings.ProxyAddress
        Me.ProxyDomain = My.Settings.ProxyDomain
        Me.ProxyPassword = My.Settings.ProxyPassword
        Me.ProxyUserName = My.Settings.ProxyUsername
        Me.AutoDetectProxy = My.Settings.AutodetectProxy
        Me.ProxyUseDefaultCredentials = My.Settings.ProxyUseDefaultCredentials
        ' This is assigned last, and its setter restarts the timer countdown from now.
        Me.UpdateIntervalInDays = My.Settings.UpdateInterval
    End Sub

    Protected Sub UpdateSettings()
        ' Save the update location
        Me.MyUpdateLocation = Me.UpdateLocation
        ' Save the My.Settings.
        My.Settings.BypassProxyOnLocal = Me.BypassProxyOnLocal
        My.Settings.ProxyAddress = Me.ProxyAddress
        My.Settings.ProxyDomain = Me.ProxyDomain
        My.Settings.ProxyPassword = Me.ProxyPassword
        My.Settings.ProxyUsername = Me.ProxyUserName
        My.Settings.AutodetectProxy = Me.AutoDetectProxy
        My.Settings.ProxyUseDefaultCredentials = Me.ProxyUseDefaultCredentials
        My.Settings.UpdateInterval = Me.UpdateIntervalInDays
    End Sub

    Public Sub Save()
        ' Values are copied into My.Settings first, because My.Settings.Save only persists what is
        ' already held there.
        UpdateSettings()
        My.Settings.Save()
    End Sub

    Public Sub Reset()
        ' Reset changes only the My.Settings values, so LoadSettings is needed to push the
        ' defaults into the controller and the timer.
        My.Settings.Reset()
        LoadSettings()
    End Sub

    Protected Sub CPersistedUpdateController_CheckForUpdateCompleted( _
                                                    ByVal sender As Object, _
                                                    ByVal e As CheckForUpdateCompletedEventArgs _
                                                    ) Handles MyBase.CheckForUpdateCompleted
        Try

            ' Result is True when an update was found. The prompt defaults to No.
            If e.Error Is Nothing Then
                If e.Result Then
                    If MessageBox.Show("An update was found for this version. " & _
                                       "Would you like to update your version?", _
                                       "Update Found", MessageBoxButtons.YesNo, _
                                       MessageBoxIcon.Question, _
                                       MessageBoxDefaultButton.Button2 _
                                       ) = Windows.Forms.DialogResult.Yes _
                                       Then
                            UpdateInteractive()
                    End If
                End If
            ElseIf (TypeOf e.Error Is Controller.DownloadException) AndAlso (My.Computer.Network.IsAvailable) Then
                MessageBox.Show(e.Error.Message, "Update Controller", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Reflection.TargetInvocationException
            MessageBox.Show("The Update Controller was not able to locate the Update directory. Please check that it is searching in the correct location.", "Update Controller", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Update Controller", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Initialized the Update Interval in Days
    ''' </summary>
    ''' <value>The number of days between update checks</value>
    ''' <returns>The number of days between update checks. The default is 7.0 (a week)</returns>
    <DefaultValue(DefaultUpdateIntervalInDays)> _
    <Description("The days between checks for updates")> _
    Public Property UpdateIntervalInDays() As Double
        Get
            Return _UpdateInterval
        End Get
        Set(ByVal value As Double)
            _UpdateInterval = value
            ' Change restarts the countdown with the new interval. A value of 0 days fires one
            ' check at once, because a zero period turns off repetition. Negative values, or
            ' values beyond the timer's limit, throw.
            tmrUpdate.Change(UpdateIntervalTimespan, UpdateIntervalTimespan)
        End Set
    End Property

    Protected ReadOnly Property UpdateIntervalTimespan() As TimeSpan
        Get
            Return TimeSpan.FromDays(Me.UpdateIntervalInDays)
        End Get
    End Property

    Private Sub tmrUpdate_Tick(ByVal state As Object)
        ' This runs on a thread-pool thread, and the outcome arrives through the
        ' CheckForUpdateCompleted handler above.
        Me.CheckForUpdateAsync()
    End Sub

End Class
