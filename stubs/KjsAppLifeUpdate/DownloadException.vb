' Stand-in for the update-check library Kjs.AppLife.Update: the error given when the update
' description or package can't be fetched from the update location.
Namespace Controller
    Public Class DownloadException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
