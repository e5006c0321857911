' One test a job, through the main form, its menus and its dialogs as the program joins them.
' Full-version code (course loading, options) is reached only by the tests' own calls.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own settings folder and
    ''' never sees an ini file written by another test.
    ''' </summary>
    Private ReadOnly home As String = TempFolder()
    ''' <summary>
    ''' The form starts in the field initializer, so it exists before any test body runs.
    ''' StartProgram points the settings folder at home before the form is created.
    ''' </summary>
    Private ReadOnly program As simulation = StartProgram(home)

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Some tests close the form themselves, so it is closed here only if it is still open.
        ' Closing writes the ini, which must happen before the folder is deleted.
        If Not program.IsDisposed Then program.Close()
        IO.Directory.Delete(home, True)
    End Sub

    <Fact>
    Public Sub StartShowsTheCourseInTrialMode()
        ' In trial mode the start title has a space before the trial suffix. The course-loading
        ' and tool menus are hidden, while Open stays available.
        Assert.Equal("pblock Ver.1.00.00.00 （評価版）", program.Text)
        Assert.False(program.Open2ToolStripMenuItem.Available)
        Assert.False(program.ToolToolStripMenuItem.Available)
        Assert.True(program.OpenToolStripMenuItem.Available)
        ' The course picture is 640 by 480, the space that the robot position ax, ay lives in.
        Assert.Equal(New Size(640, 480), program.PictureBox1.Image.Size)
        ' Timer1 already runs at start, before any block file is opened.
        Assert.True(program.Timer1.Enabled)
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(open) TypeOf open Is wait)
    End Sub

    <Fact>
    Public Sub OpenBlocksFillsTheGridAndNamesTheFile()
        ' The answer must be armed before the click, because the menu shows the dialog modally and
        ' the poll timer answers it from inside that modal loop.
        AnswerFileDialog(program.OpenFileDialog1, WriteBlocks(home, {3, 4, 6, 0, 1, 50, 60}))
        program.OpenToolStripMenuItem.PerformClick()

        Assert.Equal("test.blo - pblock Ver.1.00.00.00（評価版）", program.Text)
        ' The record 3,4,6,0,1,50,60 lands in cell (3, 4) with type 6, yes 0, no 1, data1 50 and
        ' data2 60.
        Assert.Equal({6, 0, 1, 50, 60}, {iType(3, 4), iYes(3, 4), iNo(3, 4), iData1(3, 4), iData2(3, 4)})

        ' Fields that aren't numbers, in the header or a record, leave the file closed, so the
        ' next file still opens.
        Dim bad As String = WriteBlocks(home)
        ' The header field "x" and the record field "x" are both not numbers.
        IO.File.WriteAllText(bad, "x,1" & vbCrLf & "3,4,6,x,1,50,60" & vbCrLf)
        AnswerFileDialog(program.OpenFileDialog1, bad)
        program.OpenToolStripMenuItem.PerformClick()
        AnswerFileDialog(program.OpenFileDialog1, WriteBlocks(home, {5, 6, 7, 0, 0, 0, 0}))
        program.OpenToolStripMenuItem.PerformClick()
        ' The good file that follows still loads cell (5, 6), so the failed open left the dialog
        ' and the reader usable.
        Assert.Equal(7, iType(5, 6))
    End Sub

    <Fact>
    Public Sub StartRunsTheBlocksAndTheRobotMovesThenStops()
        ' start, both motors full, sleep 50 (150 ticks in trial mode), motors off, then a block
        ' whose direction code keeps it in place.
        AnswerFileDialog(program.OpenFileDialog1, WriteBlocks(home,
            {0, 0, 1, 0, 0, 0, 0}, {1, 0, 6, 0, 0, 100, 100}, {2, 0, 9, 0, 0, 50, 0}, {3, 0, 6, 0, 0, 0, 0}, {4, 0, 2, 9, 0, 0, 0}))
        program.OpenToolStripMenuItem.PerformClick()
        program.StartToolStripMenuItem.PerformClick()

        ' One second is short of the 150-tick sleep at 10 ms a tick. Execution still sits on the
        ' sleep block at x = 2, and the motors run at 100 % of the default 30, which is 30.0.
        Pump(1000)
        Assert.Equal(2, GetField(program, "ix"))
        Assert.Equal(30.0, GetField(program, "next_motor_power_l"))
        ' Waits up to ten seconds for execution to reach the direction-9 block at x = 4, which
        ' keeps it there on every later tick.
        Pump(10000, Function() CInt(GetField(program, "ix")) = 4)

        Assert.Equal(4, GetField(program, "ix"))
        Assert.Equal(0.0, GetField(program, "next_motor_power_l"))
        Assert.Equal(0.0, GetField(program, "next_motor_power_r"))
        ' Equal powers drive the robot straight along x from (200, 200). ax passes 230 but stays
        ' on the picture, and ay moves by under 5.
        Assert.InRange(CDbl(GetField(program, "ax")), 230.0, 640.0)
        Assert.InRange(CDbl(GetField(program, "ay")), 195.0, 205.0)
    End Sub

    <Fact>
    Public Sub ResetStopsTheRunAndPutsTheRobotBack()
        ' The direction-9 motor block keeps the robot driving at full power with no end, so only
        ' Reset stops it.
        AnswerFileDialog(program.OpenFileDialog1, WriteBlocks(home, {0, 0, 1, 0, 0, 0, 0}, {1, 0, 6, 9, 0, 100, 100}))
        program.OpenToolStripMenuItem.PerformClick()
        program.StartToolStripMenuItem.PerformClick()
        Pump(1500)
        Assert.True(CDbl(GetField(program, "ax")) > 210.0)

        program.ResetToolStripMenuItem.PerformClick()
        Pump(300)

        ' Reset puts mode back to 0, the same value the form returns to when the robot leaves the
        ' picture, and puts the robot back at (200, 200).
        Assert.Equal(0, GetField(program, "mode"))
        Assert.Equal(200.0, CDbl(GetField(program, "ax")), 3)
        Assert.Equal(200.0, CDbl(GetField(program, "ay")), 3)
    End Sub

    <Fact>
    Public Sub MouseClickMovesAndLeftDragTurnsTheRobot()
        ' A left click puts the robot exactly on the clicked point, (300, 250).
        Raise(program.PictureBox1, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 300, 250, 0))
        Assert.Equal(300.0, CDbl(GetField(program, "ax")), 3)
        Assert.Equal(250.0, CDbl(GetField(program, "ay")), 3)

        ' A cursor to the left turns the robot round; one to the lower right turns it down.
        Raise(program.PictureBox1, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 200, 250, 0))
        Assert.Equal(Math.PI, CDbl(GetField(program, "angle_sum")), 6)
        Raise(program.PictureBox1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 400, 350, 0))
        ' A move with no button held leaves the angle unchanged.
        Assert.Equal(Math.PI, CDbl(GetField(program, "angle_sum")), 6)
        Raise(program.PictureBox1, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 400, 350, 0))
        ' The cursor is 100 to the right of the robot and 100 below it, and this gives -π/4, so
        ' angle_sum measures angles with y pointing up.
        Assert.Equal(-Math.PI / 4, CDbl(GetField(program, "angle_sum")), 6)
    End Sub

    <Fact>
    Public Sub CourseLoadingMakesThePictureTheCourseAndResetsTheRobot()
        Dim path As String = IO.Path.Combine(home, "black.png")
        Using black As New Bitmap(640, 480), paint As Graphics = Graphics.FromImage(black)
            paint.Clear(Color.Black)
            black.Save(path, Imaging.ImageFormat.Png)
        End Using
        ' The robot is moved to (100, 100) first, so the return to (200, 200) after loading can be
        ' seen.
        Raise(program.PictureBox1, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 100, 100, 0))

        AnswerFileDialog(program.OpenFileDialog1, path)
        ' Course loading is hidden in trial mode, so its handler is called directly, with the
        ' dialog answer already armed.
        CallPrivate(program, "Open2ToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        Assert.Equal(200.0, GetField(program, "ax"))
        Assert.Equal(200.0, GetField(program, "ay"))

        ' All four sensors now stand on black.
        program.PictureBox1.Refresh()
        Assert.Same(GetField(program, "course"), program.PictureBox1.Image)
        ' With the default line-colour setting "1", a sensor over black sets its bit, so four
        ' sensors on black give 15.
        Assert.Equal(15, GetField(program, "sensor"))
    End Sub

    <Fact>
    Public Sub OptionsShowTheSettingsAndOkStoresWhileCancelDoesNot()
        sRUN_PWM_R = "70" : sRUN_PWM_L = "30" : sSENSOR_NOT = "1" : sTimer_mul = "3"
        Dim shown As Integer() = Nothing
        OnDialog("OptionsForm",
            Sub(open)
                Dim options As OptionsForm = DirectCast(open, OptionsForm)
                ' Captures the bar positions the dialog loaded before anything is changed.
                shown = {options.VScrollBar1.Value, options.VScrollBar2.Value, options.VScrollBar_TimerMul.Value}
                Raise(options.VScrollBar1, "OnScroll", New ScrollEventArgs(ScrollEventType.SmallDecrement, 20))
                Raise(options.VScrollBar_TimerMul, "OnScroll", New ScrollEventArgs(ScrollEventType.SmallDecrement, 6))
                options.RadioButton1.Checked = True
                options.CommandOk.PerformClick()
            End Sub)
        CallPrivate(program, "OptionToolStripMenuItem_Click", Nothing, EventArgs.Empty)

        ' Right 70 shows as 30 and left 30 shows as 70, so a bar shows 100 minus the percentage.
        ' Multiplier 3 shows as 8, which is 11 minus the value.
        Assert.Equal({30, 70, 8}, shown)
        ' OK stores the new values: the bar moved to 20 gives right 80, the bar moved to 6 gives
        ' multiplier 5, and RadioButton1 gives "0".
        Assert.Equal({"80", "30", "0", "5"}, {sRUN_PWM_R, sRUN_PWM_L, sSENSOR_NOT, sTimer_mul})

        OnDialog("OptionsForm",
            Sub(open)
                Dim options As OptionsForm = DirectCast(open, OptionsForm)
                Raise(options.VScrollBar2, "OnScroll", New ScrollEventArgs(ScrollEventType.SmallDecrement, 10))
                options.RadioButton2.Checked = True
                options.CommandCancel.PerformClick()
            End Sub)
        CallPrivate(program, "OptionToolStripMenuItem_Click", Nothing, EventArgs.Empty)

        ' Cancel discards the moved bar and the radio button, so the strings stay as OK left them.
        Assert.Equal({"80", "30", "0", "5"}, {sRUN_PWM_R, sRUN_PWM_L, sSENSOR_NOT, sTimer_mul})
    End Sub

    <Fact>
    Public Sub VersionDialogShowsTheNameAndVersion()
        Dim text As String = Nothing
        ' The match is on the full type name, so "pblock.version" picks out the version form.
        OnDialog("pblock.version",
            Sub(open)
                text = DirectCast(open, version).Label1.Text
                DirectCast(open, version).CommandOk.PerformClick()
            End Sub)
        program.VersionToolStripMenuItem.PerformClick()

        Assert.Equal("pblock Ver.1.00.00.00", text)
    End Sub

    <Fact>
    Public Sub SettingsSavedAtCloseAreReadAtTheNextStart()
        ' A new settings folder has no ini file, so these are the defaults.
        Assert.Equal({"30", "30", "1", "3"}, {sRUN_PWM_R, sRUN_PWM_L, sSENSOR_NOT, sTimer_mul})
        sRUN_PWM_R = "80" : sRUN_PWM_L = "60" : sSENSOR_NOT = "0" : sTimer_mul = "7"
        program.Close()
        ' The strings are blanked after Close, so the values seen after the restart can only come
        ' from the ini file.
        sRUN_PWM_R = "" : sRUN_PWM_L = "" : sSENSOR_NOT = "" : sTimer_mul = ""

        ' A second form started on the same folder reads the ini back into the module strings.
        StartProgram(home).Close()

        Assert.Equal({"80", "60", "0", "7"}, {sRUN_PWM_R, sRUN_PWM_L, sSENSOR_NOT, sTimer_mul})
    End Sub

    <Fact>
    Public Sub EndClosesTheProgramAndWritesTheSettings()
        program.EndToolStripMenuItem.PerformClick()

        Assert.True(program.IsDisposed)
        ' The ini holds one line: the four settings, each in double quotes and separated by
        ' commas, in the order right, left, line colour, multiplier.
        Assert.Equal("""30"",""30"",""1"",""3""", IO.File.ReadAllText(IniFile(home)).Trim())
    End Sub

    <Fact>
    Public Sub ResizingKeepsTheCoursePanelFillingTheWindow()
        program.ClientSize = New Size(800, 600)
        Pump(50)

        Assert.Equal(800, program.Panel1.Width)
        ' After the resize, Panel1 fills the client area below MenuStrip1.
        Assert.Equal(600 - program.MenuStrip1.Height, program.Panel1.Height)
    End Sub

End Class
