Imports PersistedUpdater

''' <summary>
''' Example for 005 PersistedUpdater: makes the update controller, loads its kept settings, points
''' it at the location on the command line, checks after two seconds and prints what the check
''' found, then opens the settings form and prints the settings kept.
''' Usage: UpdaterExample location [Yes|No]
''' The location is an http URL or a folder holding update.txt (Version=..., Package=...). With Yes
''' or No, each message box is answered with it and the form is closed with OK, so it runs unattended.
''' </summary>
Module Program
    Private _Answer As DialogResult = DialogResult.None

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: UpdaterExample location [Yes|No]")
            Return 1
        End If
        If args.Length > 1 Then _Answer = CType([Enum].Parse(GetType(DialogResult), args(1), True), DialogResult)
        Using controller As New CPersistedUpdateController
            controller.LoadSettings()
            controller.UpdateLocation = args(0)
            Dim keptInterval As Double = controller.UpdateIntervalInDays
            Dim done As Boolean
            AddHandler controller.CheckForUpdateCompleted,
                Sub(sender, e)
                    controller.UpdateIntervalInDays = keptInterval
                    If e.Error IsNot Nothing Then
                        Console.WriteLine("Check failed: " & e.Error.Message)
                    Else
                        Console.WriteLine(If(e.Result, "A newer version was found.", "No newer version."))
                    End If
                    done = True
                End Sub
            Console.WriteLine("Checking " & controller.UpdateLocation & " in two seconds")
            controller.UpdateIntervalInDays = 2 / 86400
            Answering(Sub()
                          While Not done
                              Application.DoEvents()
                              Threading.Thread.Sleep(20)
                          End While
                      End Sub)
            Using form As New frmUpdateControllerSettings(controller)
                Answering(Sub() form.ShowDialog())
            End Using
            Console.WriteLine("Kept: location {0}, every {1} days", controller.UpdateLocation, controller.UpdateIntervalInDays)
        End Using
        Return 0
    End Function

    ''' <summary>Runs the action; with an answer given, closes the boxes it opens and prints what they said.</summary>
    Private Sub Answering(ByVal action As Action)
        Dim timer As New Timer With {.Interval = 1000}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In New ArrayList(Application.OpenForms)
                    If Not (f.Modal AndAlso f.Visible) Then Continue For
                    If TypeOf f Is frmUpdateControllerSettings Then
                        Console.WriteLine("Settings form: OK")
                        f.AcceptButton.PerformClick()
                    Else
                        ' Mono's message box keeps its text in a private field.
                        Dim text = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Console.WriteLine("{0}: {1} -> {2}", f.Text, If(text Is Nothing, "", text.GetValue(f)), _Answer)
                        f.DialogResult = _Answer
                        f.Close()
                    End If
                Next
            End Sub
        If _Answer <> DialogResult.None Then timer.Start()
        action()
        timer.Dispose()
    End Sub
End Module
