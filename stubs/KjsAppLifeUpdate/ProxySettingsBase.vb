' Stand-in for the update-check library Kjs.AppLife.Update: the base of a program's own kept proxy
' settings. The code that uses it calls none of its members, so it has none.
Namespace Controller
    Public MustInherit Class ProxySettingsBase
    End Class
End Namespace
