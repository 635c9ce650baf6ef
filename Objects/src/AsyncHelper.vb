''' <summary>
''' Runs a delegate on a pool thread without waiting for it. An exception it throws is logged.
''' </summary>
Public Class AsyncHelper
    Public Shared Sub FireAndForget(ByVal d As [Delegate], ByVal ParamArray args() As Object)
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Try
                                                       d.DynamicInvoke(args)
                                                   Catch ex As Exception
                                                       Singletons.CErrorManager.WriteToFile(If(ex.InnerException, ex))
                                                   End Try
                                               End Sub)
    End Sub
End Class
