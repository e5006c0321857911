' The rules the jobs rest on: each block type as Timer1_Tick runs it, the block file reader,
' the sensors and the edge of the course. The form's timer is stopped, so every tick is the test's.
Public Class RuleTests
    Implements IDisposable

    Private ReadOnly home As String = TempFolder()
    Private ReadOnly program As simulation = StartProgram(home)

    Public Sub New()
        program.Timer1.Enabled = False
        SetField(program, "mode", 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        program.Close()
        IO.Directory.Delete(home, True)
    End Sub

    Private Sub Block(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, Optional ByVal yes As Integer = 0,
                      Optional ByVal no As Integer = 0, Optional ByVal data1 As Integer = 0, Optional ByVal data2 As Integer = 0)
        iType(x, y) = type : iYes(x, y) = yes : iNo(x, y) = no : iData1(x, y) = data1 : iData2(x, y) = data2
    End Sub

    ' Runs one tick with execution at (x, y) and tells where execution goes.
    Private Function TickAt(ByVal x As Integer, ByVal y As Integer) As Point
        SetField(program, "ix", x)
        SetField(program, "iy", y)
        Return Tick()
    End Function

    Private Function Tick() As Point
        CallPrivate(program, "Timer1_Tick", Nothing, EventArgs.Empty)
        Return New Point(CInt(GetField(program, "ix")), CInt(GetField(program, "iy")))
    End Function

    <Fact>
    Public Sub DirectionsMoveOneCellAndLeavingTheGridRestarts()
        Block(5, 5, 1)
        For Each move As Integer() In {({0, 11, 10}), ({1, 10, 11}), ({2, 9, 10}), ({3, 10, 9}), ({9, 10, 10})}
            Block(10, 10, 2, yes:=move(0))
            Assert.Equal(New Point(move(1), move(2)), TickAt(10, 10))
        Next
        Block(10, 10, 15, yes:=0, no:=2)
        Assert.Equal(New Point(9, 10), TickAt(10, 10))

        Block(19, 3, 2, yes:=0)
        Assert.Equal(New Point(5, 5), TickAt(19, 3))
        Block(3, 0, 2, yes:=3)
        Assert.Equal(New Point(5, 5), TickAt(3, 0))
        ' An empty cell goes back to the start block too.
        Assert.Equal(New Point(5, 5), TickAt(8, 8))
    End Sub

    <Fact>
    Public Sub JumpGoesToTheFirstLabelWithTheSameNumber()
        Block(2, 1, 3, data1:=8)
        Block(1, 2, 3, data1:=7)
        Block(5, 2, 3, data1:=7)
        Block(0, 0, 4, data1:=7)
        Assert.Equal(New Point(1, 2), TickAt(0, 0))

        Block(0, 0, 4, data1:=9)
        Assert.Equal(New Point(0, 0), TickAt(0, 0))
    End Sub

    <Fact>
    Public Sub SensorBlockIgnoresTheMaskedBits()
        ' mask 9, data 2: bit 2 on, bit 4 off, bits 1 and 8 ignored.
        Block(0, 0, 5, yes:=0, no:=1, data1:=9, data2:=2)
        For Each reading As Integer() In {({2, 1}), ({11, 1}), ({6, 0}), ({0, 0})}
            SetField(program, "sensor", reading(0))
            Assert.Equal(New Point(reading(1), 1 - reading(1)), TickAt(0, 0))
        Next
    End Sub

    <Fact>
    Public Sub MotorPowerIsAPercentOfTheSetPower()
        sRUN_PWM_L = "30" : sRUN_PWM_R = "40"
        Block(0, 0, 6, yes:=0, data1:=50, data2:=-100)

        Assert.Equal(New Point(1, 0), TickAt(0, 0))
        Assert.Equal(15.0, GetField(program, "next_motor_power_l"))
        Assert.Equal(-40.0, GetField(program, "next_motor_power_r"))
    End Sub

    <Fact>
    Public Sub TimerValuesCountOnesBelowAndTensFromHundredTimesThree()
        ' Trial mode multiplies by 3 whatever the setting says.
        sTimer_mul = "5"
        Block(0, 0, 7, yes:=1, data1:=50)
        Assert.Equal(New Point(0, 1), TickAt(0, 0))
        Assert.Equal(150, GetField(program, "timer_cnt2"))

        Block(0, 0, 7, yes:=1, data1:=120)
        TickAt(0, 0)
        Assert.Equal(900, GetField(program, "timer_cnt2"))
    End Sub

    <Fact>
    Public Sub TimerCheckComparesTheThresholdWithTheTicksLeft()
        ' threshold 50 is 150 ticks; the tick counts timer_cnt2 down once before the block runs.
        For Each check As Integer() In {({0, 151, 1}), ({0, 150, 0}), ({1, 149, 1}), ({1, 150, 0}),
                                        ({2, 150, 1}), ({2, 151, 0}), ({3, 151, 1}), ({3, 150, 0}), ({4, 151, 0})}
            Block(0, 0, 8, yes:=0, no:=1, data1:=50, data2:=check(0))
            SetField(program, "timer_cnt2", check(1) + 1)
            Assert.Equal(New Point(check(2), 1 - check(2)), TickAt(0, 0))
        Next
    End Sub

    <Fact>
    Public Sub SleepWaitsItsTicksThenMovesOn()
        ' 2 is 6 ticks: the first tick loads the count, six more count it down.
        Block(0, 0, 9, yes:=0, data1:=2)
        Dim ticks As Integer = 1
        Do While TickAt(0, 0) = New Point(0, 0)
            ticks += 1
            Assert.InRange(ticks, 1, 7)
        Loop
        Assert.Equal(7, ticks)
        Assert.Equal(0, GetField(program, "timer_flag"))
    End Sub

    <Fact>
    Public Sub BlockFileSkipsRecordsOutsideTheGridAndAMissingFile()
        sFilename = WriteBlocks(home, {20, 0, 6, 0, 0, 1, 1}, {0, 20, 6, 0, 0, 1, 1}, {-1, 3, 6, 0, 0, 1, 1}, {3, 4, 6, 0, 0, 1, 1})
        CallPrivate(program, "block_open")
        Assert.Equal(6, iType.Cast(Of Integer)().Sum())
        Assert.Equal(6, iType(3, 4))

        CallPrivate(program, "block_init")
        sFilename = IO.Path.Combine(home, "missing.blo")
        CallPrivate(program, "block_open")
        Assert.Equal(0, iType.Cast(Of Integer)().Sum())
    End Sub

    <Fact>
    Public Sub SensorsReadTheLineColourTheSettingNames()
        ' At (200, 200) facing right the middle sensors stand on the black line.
        sSENSOR_NOT = "1"
        program.PictureBox1.Refresh()
        Assert.Equal(6, GetField(program, "sensor"))

        sSENSOR_NOT = "0"
        program.PictureBox1.Refresh()
        Assert.Equal(9, GetField(program, "sensor"))
    End Sub

    <Fact>
    Public Sub OnlyARobotPointOffThePictureResetsTheRun()
        ' Sensors off the picture alone keep the run going.
        SetField(program, "ax", 600.0)
        program.PictureBox1.Refresh()
        Assert.Equal(1, GetField(program, "mode"))
        Assert.InRange(CDbl(GetField(program, "ax")), 599.0, 601.0)

        SetField(program, "ax", 700.0)
        program.PictureBox1.Refresh()
        Assert.Equal(0, GetField(program, "mode"))
        Assert.Equal(200.0, GetField(program, "ax"))
    End Sub

End Class
