Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Windows.Forms

Public Class CFormSettings
    Inherits CSettings

    '' Add event handler so that a class that implements CFormSettings can add something
    '' to persist
    Public Event SaveSettings()

    Public Location As Point
    Public Size As Size
    Public WindowState As FormWindowState

    Public Overridable Sub PersistMe(ByVal aForm As Form)
        ' need to make sure we do not save the settings of a minimized form, otherwise
        ' the form will minimize on loading which is kinda wierd !
        If aForm.WindowState <> FormWindowState.Minimized Then
            WindowState = aForm.WindowState
            Size = aForm.Size
            Location = aForm.Location
        Else
            Size = aForm.RestoreBounds.Size
            Location = aForm.RestoreBounds.Location
        End If
        ' Also make sure that the form is not smaller than allowed
        If Size.Height < aForm.MinimumSize.Height OrElse Size.Width < aForm.MinimumSize.Width Then
            Size = aForm.MinimumSize
        End If
        MyBase.Persist(Me, aForm.Name + ".XML")
    End Sub

    Public Overridable Function Load(ByVal aForm As Form) As Object
        Dim fSettings As CFormSettings = CType(MyBase.Load(Me.GetType, aForm.Name + ".XML"), CFormSettings)

        If Not fSettings Is Nothing Then
            Size = fSettings.Size
            Location = fSettings.Location
            WindowState = fSettings.WindowState
            ' need x plus a border value of 4 other wise the title bar cannot be built
            ' If it is ever set to less than the border height then windows crashes and burns.
            If Location.X > -50 AndAlso Location.Y > -50 Then
                aForm.Location = Location
            End If
            ' Size could be zero
            If Not aForm.MinimumSize.IsEmpty AndAlso (Size.Height < aForm.MinimumSize.Height OrElse Size.Width < aForm.MinimumSize.Width) Then
                aForm.Size = aForm.MinimumSize
            ElseIf Not aForm.MaximumSize.IsEmpty AndAlso (Size.Height > aForm.MaximumSize.Height OrElse Size.Width > aForm.MaximumSize.Width) Then
                aForm.Size = aForm.MaximumSize
            Else
                aForm.Size = Size
            End If
            aForm.WindowState = WindowState
        Else
            ' No file found so raise the event to allow overriding classes to
            ' populate the records.
            RaiseEvent SaveSettings()
        End If
        Load = fSettings
    End Function

End Class
