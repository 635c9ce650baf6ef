Option Explicit On
Option Strict On

Imports System.Windows.Forms

''' <summary>
''' Walks a control tree depth-first and collects its input controls into ArrayOfControls, in the
''' order they appear in each Controls collection. Containers with children are searched instead of
''' collected: TabPage, GroupBox and TabControl match only by exact full type name, while Panel,
''' SplitContainer and UserControl also match their subclasses. Leaf controls match by short type
''' name, so a derived control such as a custom TextBox class is skipped. The list is never cleared
''' between walks, so walking twice adds each control twice.
''' </summary>
Public Class CWalkThroughControls
    ''' <summary>
    ''' Holds the matched controls as Object; filled only by WalkThroughAllControlsInAContainer.
    ''' </summary>
    Public ArrayOfControls As New ArrayList

    Public Sub New()
    End Sub

    Public Sub New(ByVal myContainerControl As Control)
        WalkThroughAllControlsInAContainer(myContainerControl)
    End Sub

    ''' <summary>
    ''' Returns the text after the last dot of the type name, e.g. "System.Windows.Forms.TextBox"
    ''' gives "TextBox"; an index outside the list throws.
    ''' </summary>
    Public Function getControlType(ByVal i As Integer) As String
        getControlType = ArrayOfControls(i).GetType.ToString.Substring(ArrayOfControls(i).GetType.ToString.LastIndexOf(".") + 1)
    End Function

    Public Sub WalkThroughAllControlsInAContainer(ByVal myContainerControl As Control)
        Dim strControlType As String

        For j As Integer = 0 To myContainerControl.Controls.Count - 1
            ' get Type as string
            strControlType = myContainerControl.Controls(j).GetType.ToString.ToLower

            ' An empty container fails the child-count test and falls to the Else branch, where
            ' its name matches no case and nothing is added.
            If (strControlType = "system.windows.forms.tabpage" Or strControlType = "system.windows.forms.groupbox" Or strControlType = "system.windows.forms.tabcontrol" Or TypeOf myContainerControl.Controls(j) Is Panel Or TypeOf myContainerControl.Controls(j) Is SplitContainer Or TypeOf myContainerControl.Controls(j) Is UserControl) And myContainerControl.Controls(j).Controls.Count > 0 Then
                ' Recourse into itself if it is container
                WalkThroughAllControlsInAContainer(myContainerControl.Controls(j))
            Else
                Try
                    ' Extract Referenced Type
                    Select Case myContainerControl.Controls(j).GetType.ToString.Substring(myContainerControl.Controls(j).GetType.ToString.LastIndexOf(".") + 1).ToLower
                        Case "textbox", "checkbox", "combobox", "datetimepicker", "numericupdown", "listview"
                            ' Add
                            ArrayOfControls.Add(myContainerControl.Controls(j))
                        Case "label"
                    End Select
                Catch
                    ' Extract Referenced Type
                    Select Case myContainerControl.Controls(j).GetType.ToString.Substring(myContainerControl.Controls(j).GetType.ToString.LastIndexOf(".") + 1).ToLower
                        ' On an exception the list is emptied before this control is added, so
                        ' only it remains.
                        Case "textbox", "checkbox", "combobox", "datetimepicker", "numericupdown", "listview"
                            ' If Something Happens (which should not happen)
                            ArrayOfControls.Clear()

                            ' Add
                            ArrayOfControls.Add(myContainerControl.Controls(j))
                        Case "label"
                    End Select
                End Try
            End If
        Next
    End Sub

End Class
