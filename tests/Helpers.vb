Imports System.Reflection

' The forms share the program's module state and one display, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Ways in for the tests: the main form shown as the program shows it (trial mode, since this
' machine has no device), its private state read and set by reflection, the message loop run,
' dialogs answered, and files written into a temporary folder.
Friend Module Helpers

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Function TempFolder() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pblock-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Opens the main form with Mono's application data (the settings folder) in settingsHome.
    Function StartProgram(ByVal settingsHome As String) As simulation
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", settingsHome)
        Dim form As New simulation()
        form.Show()
        Pump(50)
        Return form
    End Function

    Function IniFile(ByVal settingsHome As String) As String
        Return IO.Path.Combine(settingsHome, "pblock", "pblock", "pblock.ini")
    End Function

    ' Runs the message loop (the 10 ms timer, repaints) for ms milliseconds or until done() holds.
    Sub Pump(ByVal ms As Integer, Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do While watch.ElapsedMilliseconds < ms
            Application.DoEvents()
            If done IsNot Nothing AndAlso done() Then Exit Do
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    Function GetField(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, Hidden).GetValue(target)
    End Function

    Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Hidden).SetValue(target, value)
    End Sub

    Sub CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args() As Object)
        target.GetType().GetMethod(name, Hidden).Invoke(target, args)
    End Sub

    ' Raises a protected OnXxx event method of a control, as the control does for real input.
    Sub Raise(ByVal control As Control, ByVal onMethod As String, ByVal e As EventArgs)
        control.GetType().GetMethod(onMethod, Hidden, Nothing, New Type() {e.GetType()}, Nothing).Invoke(control, New Object() {e})
    End Sub

    ' Once a modal form whose type name contains typeName is open, hands it to answer.
    Sub OnDialog(ByVal typeName As String, ByVal answer As Action(Of Form))
        Dim poll As New Timer With {.Interval = 50}
        AddHandler poll.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    If open.GetType().FullName.Contains(typeName) AndAlso open.Visible Then
                        poll.Stop()
                        answer(open)
                        Exit For
                    End If
                Next
            End Sub
        poll.Start()
    End Sub

    ' Makes the next file dialog choose path.
    Sub AnswerFileDialog(ByVal dialog As FileDialog, ByVal path As String)
        dialog.FileName = path
        OnDialog("DialogForm", Sub(open) open.AcceptButton.PerformClick())
    End Sub

    ' Writes a block file: size and version, then one x, y, type, yes, no, data1, data2 line a block.
    Function WriteBlocks(ByVal folder As String, ParamArray blocks()() As Integer) As String
        Dim path As String = IO.Path.Combine(folder, "test.blo")
        Dim lines As New List(Of String) From {"1,1"}
        For Each block As Integer() In blocks
            lines.Add(String.Join(",", block))
        Next
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

End Module
