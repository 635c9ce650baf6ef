' Stand-in for the update-check library Kjs.AppLife.Update: the result of
' UpdateController.CheckForUpdateAsync.
Imports System.ComponentModel

Namespace Controller
    Public Class CheckForUpdateCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private ReadOnly _Result As Boolean

        Public Sub New(ByVal result As Boolean, ByVal [error] As Exception)
            MyBase.New([error], False, Nothing)
            _Result = result
        End Sub

        ''' <summary>True when the location holds a newer version than the running program's.</summary>
        Public ReadOnly Property Result As Boolean
            Get
                RaiseExceptionIfNecessary()
                Return _Result
            End Get
        End Property
    End Class
End Namespace
