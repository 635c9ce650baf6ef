' A table of pending commands, keyed by a byte, where each entry is a CAckCommandType. The
' indexer, Remove and FakeAckedCommandForNonAckedCommands all take one lock that every instance
' shares. This lets senders fill the table while the receiving side updates entries from another
' thread.
Imports System.Collections.Generic

Public Class CAckCommands
    Inherits SortedList(Of Byte, CAckCommandType)
    Private Shared SyncObject As New Object
    ''' <summary>
    ''' Three reply command bytes are paired with a requesting byte. For example, a reply with
    ''' &amp;H86 is stored as ReplyCommand on every pending entry requested with &amp;H83. Any other
    ''' command byte changes nothing.
    ''' </summary>
    Public Sub FakeAckedCommandForNonAckedCommands(ByVal ReceivedCommand As Objects.CCommandFrame)
        SyncLock SyncObject
            Select Case ReceivedCommand.CommandByte
                Case CType(&H86, Objects.CCommandFrame.CommandBytes) 'Get Value As Byte belongs to Get Amplitude
                    For Each CommandType As CAckCommandType In Values
                        If CommandType.RequestingCommandByte = CType(&H83, Objects.CCommandFrame.CommandBytes) Then
                            CommandType.ReplyCommand = ReceivedCommand
                        End If
                    Next
                Case CType(&H85, Objects.CCommandFrame.CommandBytes) 'Get Amplitude belongs to GetNextFreq
                    For Each CommandType As CAckCommandType In Values
                        If CommandType.RequestingCommandByte = CType(&H82, Objects.CCommandFrame.CommandBytes) Then
                            CommandType.ReplyCommand = ReceivedCommand
                        End If
                    Next
                Case CType(&H8A, Objects.CCommandFrame.CommandBytes) 'FFT Param belongs to Get FFT
                    For Each CommandType As CAckCommandType In Values
                        If CommandType.RequestingCommandByte = CType(&H89, Objects.CCommandFrame.CommandBytes) Then
                            CommandType.ReplyCommand = ReceivedCommand
                        End If
                    Next
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Get returns Nothing for an unknown key instead of throwing. Set adds the key when it is
    ''' absent and replaces the entry otherwise.
    ''' </summary>
    Default Overloads Property Command(ByVal key As Byte) As CAckCommandType
        Get
            SyncLock SyncObject
                If MyBase.ContainsKey(key) Then
                    Return MyBase.Item(key)
                Else : Return Nothing
                End If
            End SyncLock
        End Get

        Set(ByVal value As CAckCommandType)

            SyncLock SyncObject
                If MyBase.ContainsKey(key) Then
                    MyBase.Item(key) = value
                Else : MyBase.Add(key, value)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Result is not used, and removing an absent key does nothing.
    ''' </summary>
    Public Overloads Sub Remove(ByVal key As Byte, ByVal Result As String)
        SyncLock SyncObject
            MyBase.Remove(key)
        End SyncLock
    End Sub

End Class
