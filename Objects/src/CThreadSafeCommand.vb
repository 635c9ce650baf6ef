' Guards one CCommandFrame value with the ReaderWriterLock inherited from CThreadSafeMember:
' writers take the exclusive lock, replace the value and raise the change event for the given
' source, and readers take the shared lock to copy the reference. Both paths create the lock if it
' is missing and wait with no timeout.
Imports System.Threading
Imports Singletons

Public Class CThreadSafeCommand
    Inherits CThreadSafeMember

    Private _myCommand As CCommandFrame

    Public Function SetValue(ByVal NewValue As CCommandFrame, ByVal ChangeSource As ChangeSourceEnum) As Boolean
        Try
            If _RWLock Is Nothing Then
                _RWLock = New ReaderWriterLock
            End If

            _RWLock.AcquireWriterLock(-1)
            _myCommand = NewValue
            ' The event is raised while the writer lock is held, so other threads stay blocked
            ' until the handlers return.
            RaiseCorrectEvent(ChangeSource)

            ' On error the exception is logged and the function returns False.
            SetValue = True

        Catch ex As Exception
            CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\ServiceErrors.txt")
        Finally
            If _RWLock.IsWriterLockHeld Then
                _RWLock.ReleaseWriterLock()
            End If
        End Try

    End Function

    Public ReadOnly Property GetValue() As CCommandFrame
        Get
            Dim tmpvalue As CCommandFrame

            Try
                If _RWLock Is Nothing Then
                    _RWLock = New ReaderWriterLock
                End If

                _RWLock.AcquireReaderLock(-1)
                tmpvalue = _myCommand
            Catch ex As Exception
                CErrorManager.WriteToFile(ex.Message & vbNewLine & ex.StackTrace, "c:\ServiceErrors.txt")
            Finally
                If _RWLock.IsReaderLockHeld Then
                    _RWLock.ReleaseReaderLock()
                End If
            End Try

            ' On error the exception is logged and Nothing is returned.
            GetValue = tmpvalue

        End Get
    End Property

End Class
