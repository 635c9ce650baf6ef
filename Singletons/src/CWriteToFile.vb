' Appends one numbered, timestamped line to a text file for each object, writing on a background
' thread so the caller does not wait. The constructor takes a process-wide sequence number and the
' call time. WriteData then holds one shared mutex while it takes a per-file lock from a table
' keyed by the upper-case name, opens or creates the file, writes the line and closes it.
Imports System.IO
Imports System.IO.File
Imports System.Collections
Imports System.Threading

Public Class CWriteToFile
    ''' <summary>
    ''' Shared by all instances, and each constructor takes the next value, starting at 1.
    ''' </summary>
    Private Shared _Counter As Long 'put it into the shared section to make the counter distinct VM wide
    Private _thread As Thread
    Private _sr As StreamWriter
    Private _strToWrite As String
    Private _FileName As String = "DebuggingOutput.txt"
    Private _TimeCalledString As String
    Private _TimeCalled As Date
    Private _CounterValue As Long
    ''' <summary>
    ''' One ReaderWriterLock per file name; upper-casing makes "Log.txt" and "LOG.TXT" share one
    ''' lock.
    ''' </summary>
    Private Shared htMutex As Hashtable = New Hashtable
    Private Shared muHashTable As Mutex = New Mutex

    Private Shared Sub IncrementCounter()
        Call Interlocked.Increment(_Counter)
    End Sub
    Private Sub New()
        _thread = New Thread(AddressOf WriteData)
        Try
            muHashTable.WaitOne()
            Call IncrementCounter()
            ' Copied while muHashTable is held, so no two objects get the same number, though
            ' threads may still reach the file in a different order.
            Call System.Threading.Interlocked.Exchange(_CounterValue, _Counter)

        Finally
            muHashTable.ReleaseMutex()
        End Try
        ' A background thread does not keep the process running.
        _thread.IsBackground = True
        _TimeCalled = Now
        ' Milliseconds are padded to three digits, so 7 ms shows as "007" after the seconds.
        _TimeCalledString = _TimeCalled.ToString("yyyy/MM/dd HH:mm:ss") & ":" & _TimeCalled.Millisecond.ToString.PadLeft(3, "0"c)
    End Sub
    Public Sub New(ByVal strToWrite As String)
        Me.New()
        _strToWrite = strToWrite
        ' The fields are set before Start, so the thread never sees them unassigned.
        _thread.Start()
    End Sub
    Public Sub New(ByVal strToWrite As String, ByVal FileName As String)
        Me.New()
        _strToWrite = strToWrite
        _FileName = FileName
        _thread.Start()
    End Sub

    Private Sub WriteData()
        Try
            ' If the mutex is not obtained within 500 ms, the text is not written and nothing is
            ' logged.
            If muHashTable.WaitOne(500, False) Then
                If htMutex.Item(_FileName.ToUpper) Is Nothing Then
                    htMutex.Add(_FileName.ToUpper, New ReaderWriterLock)
                End If

                Try
                    ' A timeout here throws, the Catch below swallows it, and the entry is
                    ' dropped.
                    CType(htMutex.Item(_FileName.ToUpper), ReaderWriterLock).AcquireWriterLock(250)
                    If File.Exists(_FileName) Then
                        _sr = File.AppendText(_FileName)
                    Else
                        _sr = File.CreateText(_FileName)
                    End If 'file is now open and positioned at the end
                    _sr.WriteLine(_CounterValue & " » " & _TimeCalledString & " » " & _strToWrite)

                Catch ex As Exception

                    'not much to be done here...
                Finally
                    If _sr IsNot Nothing Then
                        _sr.Close()
                    End If
                    _sr = Nothing
                    Try
                        ' Checked first because the lock is held only if the acquire above
                        ' succeeded.
                        If CType(htMutex.Item(_FileName.ToUpper), ReaderWriterLock).IsWriterLockHeld Then
                            CType(htMutex.Item(_FileName.ToUpper), ReaderWriterLock).ReleaseWriterLock()
                        End If
                    Catch ex As System.Exception
                        Singletons.CErrorManager.WriteToFile(ex, "ServiceErrors.txt")
                    End Try
                End Try
                muHashTable.ReleaseMutex()
                Exit Sub
            End If
        Catch ex As System.Exception
            Singletons.CErrorManager.WriteToFile(ex, "ServiceErrors.txt")
        End Try
    End Sub
End Class
