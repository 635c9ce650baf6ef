' Collects Windows Forms controls and passes six of each control's events (click, double click,
' mouse enter, mouse leave, mouse down, paint) on as events of this collection, with mouse down
' split by whether the right button is pressed. Every member that reads or changes the list first
' waits up to 3 seconds on one Mutex shared by all instances, and throws ApplicationException on
' timeout. RemoveByTag and Remove detach the handlers that Add attached, so a removed control
' stops raising this collection's events. Controls can be fetched by position or by a Tag value.
Imports System.Threading
Imports System.Windows.Forms

<Serializable()> _
Public Class CGeneralControlArray
    Inherits CollectionBase

    ''' <summary>
    ''' Shared, so separate arrays also wait on each other; a thread that owns a Mutex may acquire
    ''' it again, which GetItemByTag relies on.
    ''' </summary>
    Private Shared _mu As New Mutex

    Public Event MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
    Public Event MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Click(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event RightMouseButtonDown(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event MouseButtonDown(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event Paint(ByVal sender As Object, ByVal e As PaintEventArgs)

    Public Function Add(ByRef aControl As System.Windows.Forms.Control) As Integer

        If _mu.WaitOne(3000, False) Then
            Try
                AddHandler aControl.Click, AddressOf Me.subClickHandler
                AddHandler aControl.DoubleClick, AddressOf Me.subDoubleClick
                AddHandler aControl.MouseEnter, AddressOf Me.subMouseEnter
                AddHandler aControl.MouseLeave, AddressOf Me.subMouseLeave
                AddHandler aControl.MouseDown, AddressOf Me.subMouseDown
                AddHandler aControl.Paint, AddressOf Me.subPaint


                ' The Finally runs after the Return value is computed, so the lock is held through
                ' List.Add.
                Return MyBase.List.Add(aControl)
            Finally
                _mu.ReleaseMutex()
            End Try

        Else
            Throw New ApplicationException("CGeneralControlArray.Add _mu timeout occurred")
        End If

    End Function 'Add

    ReadOnly Property UpperBound() As Integer
        Get
            If _mu.WaitOne(3000, False) Then
                Try
                    ' Gives -1 for an empty collection.
                    Return Me.Count() - 1

                Finally
                    _mu.ReleaseMutex()
                End Try
            Else
                Throw New ApplicationException("CGeneralControlArray.UpperBound _mu timeout occurred")
            End If

        End Get

    End Property

    ReadOnly Property LowerBound() As Integer
        Get
            If _mu.WaitOne(3000, False) Then
                Try
                    Return 0

                Finally
                    _mu.ReleaseMutex()
                End Try
            Else
                Throw New ApplicationException("CGeneralControlArray.LowerBound _mu timeout occurred")
            End If

        End Get

    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads through List by position; the default property is GetItemByTag instead.
    ''' </summary>
    ReadOnly Property Item(ByVal Index As Integer) As System.Windows.Forms.Control
        Get
            If _mu.WaitOne(3000, False) Then
                Try
                    Return CType(List.Item(Index), System.Windows.Forms.Control)

                Finally
                    _mu.ReleaseMutex()
                End Try
            Else
                Throw New ApplicationException("CGeneralControlArray.Item _mu timeout occurred")
            End If
        End Get
    End Property ' Item(ByVal Index As Integer) As System.Windows.Forms.Control

    ''' <summary>
    ''' Default property, so arr(n) searches by Tag, not by position; returns the first non-empty
    ''' control whose Tag equals the number, or Nothing when none matches.
    ''' </summary>
    Default ReadOnly Property GetItemByTag(ByVal internalHeadNumber As Integer) As System.Windows.Forms.Control
        Get
            If _mu.WaitOne(3000, False) Then
                Try
                    Dim intLoopCont As Integer
                    For intLoopCont = 0 To Me.Count() - 1
                        If Not Me.Item(intLoopCont) Is Nothing Then

                            ' Me.Item waits on the same mutex while this thread already owns it;
                            ' Item's own Finally releases each nested wait, so the ownership count
                            ' stays balanced.
                            If Me.Item(intLoopCont).Tag = internalHeadNumber Then
                                Return Me.Item(intLoopCont)
                            End If
                        End If

                    Next
                Finally
                    _mu.ReleaseMutex()
                End Try
            Else
                Throw New ApplicationException("CGeneralControlArray.GetItemByTag _mu timeout occurred")
            End If
        End Get
    End Property
    Public Sub RemoveByTag(ByVal internalHeadNumber As Integer)
        If _mu.WaitOne(3000, False) Then
            Try
                Dim intLoopCont As Integer
                ' Only the first match is removed; Exit For leaves at once because the loop bound
                ' was fixed before the list shrank.
                For intLoopCont = 0 To Me.Count() - 1
                    If Me.Item(intLoopCont).Tag = internalHeadNumber Then
                        subDetachHandlers(Me.Item(intLoopCont))
                        Me.RemoveAt(intLoopCont)
                        Exit For
                    End If

                Next
            Finally
                _mu.ReleaseMutex()
            End Try
        Else
            Throw New ApplicationException("CGeneralControlArray.RemoveByTag _mu timeout occurred")
        End If

    End Sub

    Public Sub Remove()
        If _mu.WaitOne(3000, False) Then
            Try
                ' Removes the last control only; on an empty collection it does nothing.
                If (Me.Count() > 0) Then
                    subDetachHandlers(CType(MyBase.List.Item(Me.Count() - 1), System.Windows.Forms.Control))
                    MyBase.List.RemoveAt((Me.Count() - 1))
                End If
            Finally
                _mu.ReleaseMutex()
            End Try
        Else
            Throw New ApplicationException("CGeneralControlArray.Remove _mu timeout occurred")
        End If
    End Sub 'Remove

#Region "Event Handlers"
    'Handle the subsidiary events
    Private Sub subPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        RaiseEvent Paint(sender, e)
    End Sub
    Private Sub subClickHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Click(sender, e)
    End Sub
    Private Sub subDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent DoubleClick(sender, e)
    End Sub
    Private Sub subMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MouseEnter(sender, e)
    End Sub
    Private Sub subMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MouseLeave(sender, e)
    End Sub
    Private Sub subMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Tested as a bit flag, so any press that includes the right button, even with another
        ' button, goes to RightMouseButtonDown.
        If ((e.Button And MouseButtons.Right) = MouseButtons.Right) Then
            RaiseEvent RightMouseButtonDown(sender, e)
        Else
            RaiseEvent MouseButtonDown(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' Must mirror the six AddHandler calls in Add; removing a delegate that is not attached has no
    ''' effect.
    ''' </summary>
    Private Sub subDetachHandlers(ByVal aControl As System.Windows.Forms.Control)
        RemoveHandler aControl.Click, AddressOf Me.subClickHandler
        RemoveHandler aControl.DoubleClick, AddressOf Me.subDoubleClick
        RemoveHandler aControl.MouseEnter, AddressOf Me.subMouseEnter
        RemoveHandler aControl.MouseLeave, AddressOf Me.subMouseLeave
        RemoveHandler aControl.MouseDown, AddressOf Me.subMouseDown
        RemoveHandler aControl.Paint, AddressOf Me.subPaint
    End Sub
#End Region

End Class
