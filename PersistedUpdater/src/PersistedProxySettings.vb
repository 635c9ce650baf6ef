' Stores proxy configuration in the application's user settings, with each property passing
' through to the My.Settings value of the same name. Every setter writes its value and then calls
' My.Settings.Save, so a change is persisted immediately. Supplying any explicit proxy detail
' switches autodetection off, so the last assignment decides AutodetectProxy.
Imports Kjs.AppLife.Update.Controller

Public Class PersistedProxySettings
    Inherits Kjs.AppLife.Update.Controller.ProxySettingsBase


    Property BypassProxyOnLocal As Boolean
        Get
            Return My.Settings.BypassProxyOnLocal
        End Get
        Set(ByVal value As Boolean)
            My.Settings.BypassProxyOnLocal = value
            My.Settings.Save()
        End Set
    End Property

    Property ProxyAddress As Uri
        Get
            Return My.Settings.ProxyAddress
        End Get
        Set(ByVal value As Uri)
            My.Settings.ProxyAddress = value
            ' A Nothing address leaves AutodetectProxy unchanged, so clearing the address does not
            ' turn detection back on.
            If Not value Is Nothing Then
                My.Settings.AutodetectProxy = False
            End If
            My.Settings.Save()
        End Set
    End Property

    Property ProxyDomain As String
        Get
            Return My.Settings.ProxyDomain
        End Get
        Set(ByVal value As String)
            My.Settings.ProxyDomain = value
            ' An empty string is treated like Nothing here, as in the user name and password
            ' setters.
            If Not String.IsNullOrEmpty(value) Then
                My.Settings.AutodetectProxy = False
            End If
            My.Settings.Save()
        End Set
    End Property

    Property ProxyPassword As String
        Get
            Return My.Settings.ProxyPassword
        End Get
        Set(ByVal value As String)
            My.Settings.ProxyPassword = value
            If Not String.IsNullOrEmpty(value) Then
                My.Settings.AutodetectProxy = False
            End If
            My.Settings.Save()
        End Set
    End Property


    Property ProxyUserName As String
        Get
            Return My.Settings.ProxyUserName
        End Get
        Set(ByVal value As String)
            My.Settings.ProxyUserName = value
            If Not String.IsNullOrEmpty(value) Then
                My.Settings.AutodetectProxy = False
            End If
            My.Settings.Save()
        End Set
    End Property


    Property AutodetectProxy As Boolean
        Get
            Return My.Settings.AutodetectProxy
        End Get
        Set(ByVal value As Boolean)
            ' Setting True keeps any stored address and credentials; setting a user name and then
            ' AutodetectProxy = True ends with detection True, while the reverse order ends with
            ' it False.
            My.Settings.AutodetectProxy = value
            My.Settings.Save()
        End Set
    End Property

    Property ProxyUseDefaultCredentials As Boolean
        Get
            Return My.Settings.ProxyUseDefaultCredentials
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ProxyUseDefaultCredentials = value
            ' Only True disables autodetection; False leaves it as it was.
            If value Then
                My.Settings.AutodetectProxy = False
            End If
            My.Settings.Save()
        End Set
    End Property

End Class
