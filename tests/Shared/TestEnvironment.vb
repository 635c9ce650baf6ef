Imports System.IO

' Windows Forms under Mono is not safe on several threads at once: each assembly runs its tests one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: gives each test run its own registry folder, settings folder and log folder, and
''' closes the message boxes and dialogs that the code under test opens, keeping their texts.
''' </summary>
Public Module TestEnvironment
    Private _Folder As String

    ''' <summary>The run's own folder; MONO_REGISTRY_PATH, XDG_CONFIG_HOME and XDG_DATA_HOME (user.config) point inside it.</summary>
    Public Function Prepare() As String
        If _Folder Is Nothing Then
            _Folder = Path.Combine(Path.GetTempPath(), "tests-" & Process.GetCurrentProcess.Id.ToString)
            Directory.CreateDirectory(_Folder)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(_Folder, "registry"))
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_Folder, "config"))
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_Folder, "data"))
        End If
        Return _Folder
    End Function

    ''' <summary>A new empty folder inside the run's folder.</summary>
    Public Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(Prepare(), name & "-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs the action on this thread; every modal form it opens is closed with the given result
    ''' once shown. Returns the caption and texts of each form closed.
    ''' </summary>
    Public Function CloseDialogs(ByVal action As Action, Optional ByVal result As DialogResult = DialogResult.OK) As List(Of String)
        Return HandleDialogs(action, Function(f) False, result)
    End Function

    ''' <summary>
    ''' Like CloseDialogs, but each modal form is first handed to the handler, which may fill it in
    ''' and close it itself (returning True); otherwise it is closed with the result.
    ''' </summary>
    Public Function HandleDialogs(ByVal action As Action, ByVal handler As Func(Of Form, Boolean), Optional ByVal result As DialogResult = DialogResult.OK) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In New ArrayList(Application.OpenForms)
                                       If f.Modal AndAlso f.Visible AndAlso handled.Add(f) Then
                                           seen.Add(f.Text & ": " & MessageOf(f) & TextsOf(f))
                                           ' Handled outside the timer's tick, so a handler may open another dialog.
                                           f.BeginInvoke(Sub()
                                                             If Not handler(f) Then
                                                                 f.DialogResult = result
                                                                 f.Close()
                                                             End If
                                                         End Sub)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>The first control of the given type (and text, when given) inside c.</summary>
    Public Function FindControl(Of T As Control)(ByVal c As Control, Optional ByVal text As String = Nothing) As T
        For Each child As Control In c.Controls
            If TypeOf child Is T AndAlso (text Is Nothing OrElse child.Text = text) Then Return CType(child, T)
            Dim inner As T = FindControl(Of T)(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Mono's message box draws its text itself; it keeps it in a private field.</summary>
    Private Function MessageOf(ByVal f As Form) As String
        Dim field = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If field Is Nothing Then Return ""
        Return CStr(field.GetValue(f)) & " | "
    End Function

    Private Function TextsOf(ByVal c As Control) As String
        Dim texts As New List(Of String)
        For Each child As Control In c.Controls
            If child.Text <> "" Then texts.Add(child.Text)
            Dim inner As String = TextsOf(child)
            If inner <> "" Then texts.Add(inner)
        Next
        Return String.Join(" | ", texts)
    End Function

    ''' <summary>Waits until the condition holds or the time runs out; pumps the message loop.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000) As Boolean
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        While Not condition()
            If Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function
End Module
