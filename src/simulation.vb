''' <summary>
''' Runs a line-following robot simulation on a Windows form, driving it with a 20×20 grid of
''' program blocks loaded from a file. Timer1 ticks every 10 ms: each tick counts down both timers
''' and, while mode is 1, executes the block at (ix, iy), which may set motor targets, branch on the
''' sensor mask, or move to a neighbouring cell. Every fifth tick forces a repaint, and the Paint
''' handler advances the physics. It eases the motor powers toward their targets, moves the body
''' along a circular arc, draws it, and samples the course bitmap to rebuild the sensor bits that
''' the blocks read. Settings are read from an ini file on load and written back on close, and every
''' reset path puts the robot back at (200, 200) with zero power.
''' </summary>
Public Class simulation

    '600.ブロックシミュレーション

    'シミュレーション用座標
    Private next_motor_power_l As Double
    Private next_motor_power_r As Double
    ''' <summary>
    ''' The now_* powers move a fixed fraction (acc_*) of the way toward the next_* targets on each
    ''' repaint, so speed changes are smoothed rather than immediate.
    ''' </summary>
    Private now_motor_power_l As Double
    Private now_motor_power_r As Double
    Private acc_motor_power_l As Double
    Private acc_motor_power_r As Double
    Private radius As Double
    Private angle As Double
    Private angle_sum As Double
    Private angle_div As Double
    ''' <summary>
    ''' ax and ay are the robot's reference point in picture-box pixels; bx and by hold the centre
    ''' of the turning circle for the current step; angle_sum is the accumulated heading in radians.
    ''' </summary>
    Private ax As Double
    Private ay As Double
    Private bx As Double
    Private by As Double

    ''' <summary>
    ''' The sensor value is a bit mask with bits 1, 2, 4 and 8, one per sensor spot. Paint rewrites
    ''' it and block_sim_sensor reads it.
    ''' </summary>
    Private sensor As Integer
    ''' <summary>
    ''' When mode is 1, the block program runs on each tick; any other value leaves the program idle
    ''' while the robot is still drawn.
    ''' </summary>
    Private mode As Integer

    ''' <summary>
    ''' ix and iy are the current cell in the iType/iYes/iNo/iData1/iData2 grids and must stay
    ''' within 0..19.
    ''' </summary>
    Private ix As Integer
    Private iy As Integer

    ''' <summary>
    ''' timer_cnt1 backs the sleep block and timer_cnt2 backs the set/check timer blocks;
    ''' Timer1_Tick decrements both toward zero. timer_flag is 1 while a sleep is waiting.
    ''' </summary>
    Private timer_cnt1 As Integer
    Private timer_cnt2 As Integer
    Private timer_mul As Integer
    Private timer_flag As Integer

    'シミュレーション用ロボット自身
    Private body(2) As Bitmap

    ''' <summary>
    ''' The same bitmap is shown in PictureBox1 and sampled pixel by pixel for the sensors, so its
    ''' colours decide what counts as line.
    ''' </summary>
    Private course As Bitmap

    '-------------------------------------------------------------------------------
    '　フォームロード
    '-------------------------------------------------------------------------------
    Private Sub simulation_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Drv As Object

        Dim cnt As Integer

        ' The evaluation flag is cleared only if a device named "USB Serial Converter" is found
        ' through WMI; it later hides menus and forces timer_mul to 3.
        evaluation = 1
        wait.StartPosition = FormStartPosition.CenterScreen
        wait.Show()

        ' A query that throws sets cnt to 1 and is retried once. A second failure leaves cnt at 2,
        ' and any success resets cnt to 0; either way the loop stops after at most two attempts.
        cnt = 0
        Do
            Try
                For Each Drv In GetObject("winmgmts:").InstancesOf("CIM_LogicalDevice")
                    ' DoEvents keeps the wait form responsive while the device enumeration runs.
                    System.Windows.Forms.Application.DoEvents()
                    If Drv.name = "USB Serial Converter" Then
                        evaluation = 0
                        Exit For
                    End If
                Next
                cnt = 0
            Catch
                cnt += 1
            End Try
        Loop While (0 < cnt) And (cnt < 2)

        wait.Close()

        If evaluation = 1 Then
            evaluationstring = "（評価版）"
            Open2ToolStripMenuItem.Visible = False
            ToolToolStripMenuItem.Visible = False
        Else
            evaluationstring = ""
            Open2ToolStripMenuItem.Visible = True
            ToolToolStripMenuItem.Visible = True
        End If

        ' With an acceleration fraction of 0.05, a power step from 0 to 1 reaches 0.05 after one
        ' repaint and 0.0975 after two.
        acc_motor_power_l = 0.05
        acc_motor_power_r = 0.05
        timer_mul = 3   '1s分
        angle_div = 15   '減衰定数

        mode = 0
        sensor = 0
        timer_cnt1 = 0
        timer_cnt2 = 0
        timer_flag = 0

        next_motor_power_l = 0.0
        next_motor_power_r = 0.0
        now_motor_power_l = 0.0
        now_motor_power_r = 0.0
        angle_sum = 0.0
        ' (200, 200) is the start pose used by every reset path in this class.
        ay = 200
        ax = 200

        'シミュレーション用機体初期化
        body(0) = New Bitmap(My.Application.Info.DirectoryPath + "/picture/body1.png")
        body(1) = New Bitmap(My.Application.Info.DirectoryPath + "/picture/body2.png")

        'シミュレーション用コース初期化
        course = New Bitmap(My.Application.Info.DirectoryPath + "/picture/course.png")

        '描画先とするImageオブジェクトを作成する
        '最初に描画先となるImageオブジェクトを作成しておく
        PictureBox1.Image = course

        'ini関連オープン
        ini_open()

        'ブロッキング初期化
        block_init()

        Text = My.Application.Info.AssemblyName & " Ver." & My.Application.Info.Version.Major.ToString("##") & "." & My.Application.Info.Version.Minor.ToString("00") & _
            "." & My.Application.Info.Version.Build.ToString("00") & "." & My.Application.Info.Version.Revision.ToString("00") & " " & evaluationstring

        'タイマースタート　2011.12.20
        Timer1.Interval = 10    '0.01sec単位
        ' Ticks only drive the program; physics runs in Paint, which Timer1_Tick triggers every
        ' fifth tick, roughly every 50 ms.
        Timer1.Enabled = True

    End Sub

    Private Sub simulation_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        'ini関連セーブ
        ini_save()
    End Sub

    '-------------------------------------------------------------------------------
    'タイマー
    '-------------------------------------------------------------------------------
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' This counter is static, so it persists across ticks and counts up to 5 before
        ' PictureBox1.Refresh is called.
        Static cnt As Integer = 0

        ' Both counters stop at zero rather than going negative, which the timer check and sleep
        ' blocks rely on.
        If timer_cnt2 <> 0 Then
            timer_cnt2 -= 1
        End If

        If timer_cnt1 <> 0 Then
            timer_cnt1 -= 1
        End If

        If mode = 1 Then
            'シミュレーション
            Select Case iType(ix, iy)
                ' An empty cell (type 0) sends execution back to the first type-1 start block.
                Case 0
                    block_sim_jump_start()
                Case 1
                    block_sim_jump_next(iYes(ix, iy))
                Case 2
                    block_sim_jump_next(iYes(ix, iy))
                Case 3
                    block_sim_jump_next(iYes(ix, iy))
                ' A type-4 block jumps to the type-3 cell whose iData1 matches; type 3 itself just
                ' moves on via iYes.
                Case 4
                    block_sim_jump_label()
                Case 5
                    block_sim_sensor()
                Case 6
                    block_sim_motor()
                Case 7
                    block_sim_timer_set()
                Case 8
                    block_sim_timer_check()
                Case 9
                    block_sim_timer_sleep()
                Case 10
                    block_sim_jump_next(iYes(ix, iy))
                Case 11
                    block_sim_jump_next(iYes(ix, iy))
                Case 12
                    block_sim_jump_next(iYes(ix, iy))
                Case 13
                    block_sim_jump_next(iYes(ix, iy))
                Case 14
                    block_sim_jump_next(iYes(ix, iy))
                ' Type 15 is the only type that always follows iNo instead of iYes.
                Case 15
                    block_sim_jump_next(iNo(ix, iy))

                Case Else
            End Select
            ' Traces the cell that will run on the next tick.
            Debug.Print("ix=" & ix & " iy=" & iy)
        End If


        cnt += 1
        If cnt = 5 Then PictureBox1.Refresh() : cnt = 0  'コース描画
    End Sub

    '-------------------------------------------------------------------------------
    'コース描写
    '-------------------------------------------------------------------------------
    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim pt, rv As Double
        Dim tempx, tempy As Double
        Dim tempX2, tempY2 As Double
        Dim tempX3, tempy3 As Double
        Dim cpt(2) As PointF
        Dim line_level As Double
        Static cnt As Integer = 0

        '//左右モータパワーを加速度で求める///////////////////////////////////////////////////////////////////
        pt = (next_motor_power_l - now_motor_power_l) * acc_motor_power_l
        ' The power moves by (target − current) × 0.05 each paint, e.g. 0 → 0.05 → 0.0975 for a
        ' target of 1.
        now_motor_power_l += pt

        rv = (next_motor_power_r - now_motor_power_r) * acc_motor_power_r
        now_motor_power_r += rv
        '//////////////////////////////////////////////////////////////////////////////////////////////////////

        If now_motor_power_l < -1.0 Or 1.0 < now_motor_power_l Or now_motor_power_r < -1.0 Or 1.0 < now_motor_power_r Then
            ' While any power lies outside −1..1, the body image alternates between body(0) and
            ' body(1) on each paint.
            If cnt = 0 Then
                cnt = 1
            Else
                cnt = 0
            End If

        End If

        ' When the absolute powers are within 0.0001 of each other, the right power is nudged so
        ' the radius denominator below is never zero. For example, l = r = 0.5 gives r = 0.5001
        ' and a radius of about 500050, which is almost straight.
        If (-0.0001 < Math.Abs(now_motor_power_l) - Math.Abs(now_motor_power_r)) And (Math.Abs(now_motor_power_l) - Math.Abs(now_motor_power_r)) < 0.0001 Then

            now_motor_power_r += 0.0001
        End If

        '//半径（cm)と通過角度を求める////////////////////////////////////////////////////////////////////////
        radius = ((now_motor_power_l + now_motor_power_r) / 2) / ((now_motor_power_l - now_motor_power_r) / -100)
        ' For l = 0.5 and r = 0.3, radius = 0.4 / (0.2 / −100) = −200, and angle = atan(0.4 /
        ' −200) ≈ −0.002 rad, which becomes ≈ −0.000133 rad after dividing by angle_div (15).
        angle = Math.Atan(((now_motor_power_l + now_motor_power_r) / 2) / radius)
        angle /= angle_div
        '//////////////////////////////////////////////////////////////////////////////////////////////////////

        '//現在位置から0度、-15度で円を描きの中心位置から円周上の位置を求める／／
        rv = (radius * Math.Cos(angle_sum))
        ' Subtracting the radius vector at the old heading from the position gives the centre of
        ' the turning circle.
        pt = (radius * Math.Sin(angle_sum))
        by = ay - rv
        bx = ax - pt

        ' Advancing the heading and adding the radius vector back rotates the position about that
        ' centre by one step's angle.
        angle_sum += angle

        rv = (radius * Math.Cos(angle_sum))
        pt = (radius * Math.Sin(angle_sum))
        ay = by + rv
        ax = bx + pt
        '//////////////////////////////////////////////////////////////////////////////////////////////////////

        Dim theta As Double

        'http://msdn.microsoft.com/ja-jp/library/system.drawing.pointf.aspx
        '３点Pointは車体の左上、右上、左下　の順で

        theta = -angle_sum

        ' The three PointF values are the image's upper-left, upper-right and lower-left corners.
        ' They are rotated by theta, with the upper-left corner offset 65 and 25 px from (ax, ay),
        ' so DrawImage renders a rotated body.
        pt = ax + 65 * Math.Sin(theta) - 25 * Math.Cos(theta)
        rv = ay - 65 * Math.Cos(theta) - 25 * Math.Sin(theta)
        cpt(0) = New PointF(pt, rv)
        tempx = pt + body(0).Width * Math.Cos(theta)
        tempy = rv + body(0).Width * Math.Sin(theta)
        cpt(1) = New PointF(tempx, tempy)
        tempX2 = pt - body(0).Height * Math.Sin(theta)
        tempY2 = rv + body(0).Height * Math.Cos(theta)
        cpt(2) = New PointF(tempX2, tempY2)

        e.Graphics.DrawImage(body(cnt), cpt)

        'センサー表示

        '左上１
        pt = ax + (-20 * Math.Sin(theta)) + (165 * Math.Cos(theta))
        rv = ay - (-20 * Math.Cos(theta)) + (165 * Math.Sin(theta))
        '左上２
        tempx = ax + (-5 * Math.Sin(theta)) + (165 * Math.Cos(theta))
        tempy = ay - (-5 * Math.Cos(theta)) + (165 * Math.Sin(theta))
        '右上１
        tempX2 = ax + (5 * Math.Sin(theta)) - (-165 * Math.Cos(theta))
        tempY2 = ay - (5 * Math.Cos(theta)) - (-165 * Math.Sin(theta))
        '右上２
        tempX3 = ax + (20 * Math.Sin(theta)) - (-165 * Math.Cos(theta))
        tempy3 = ay - (20 * Math.Cos(theta)) - (-165 * Math.Sin(theta))

        ' The four sensor spots lie 165 px along the heading, at lateral offsets of −20, −5, 5 and
        ' 20 px. They map to bits 1, 2, 4 and 8 respectively.
        Try
            ' A spot counts as on the line only if the pixel exactly matches opaque white when
            ' sSENSOR_NOT is "0", or opaque black otherwise.
            If sSENSOR_NOT = "0" Then
                line_level = 255
            Else
                line_level = 0
            End If

            ' Each spot is drawn red and its bit set when on the line, or drawn black and its bit
            ' cleared otherwise.
            If course.GetPixel(pt, rv) = Color.FromArgb(255, line_level, line_level, line_level) Then
                e.Graphics.FillEllipse(Brushes.Red, CSng(pt - 3), CSng(rv - 3), 6, 6)
                sensor = sensor Or 1
            Else
                e.Graphics.FillEllipse(Brushes.Black, CSng(pt - 3), CSng(rv - 3), 6, 6)
                sensor = sensor And (Not 1)
            End If

            If course.GetPixel(tempx, tempy) = Color.FromArgb(255, line_level, line_level, line_level) Then
                e.Graphics.FillEllipse(Brushes.Red, CSng(tempx - 3), CSng(tempy - 3), 6, 6)
                sensor = sensor Or 2
            Else
                e.Graphics.FillEllipse(Brushes.Black, CSng(tempx - 3), CSng(tempy - 3), 6, 6)
                sensor = sensor And (Not 2)
            End If

            If course.GetPixel(tempX2, tempY2) = Color.FromArgb(255, line_level, line_level, line_level) Then
                e.Graphics.FillEllipse(Brushes.Red, CSng(tempX2 - 3), CSng(tempY2 - 3), 6, 6)
                sensor = sensor Or 4
            Else
                e.Graphics.FillEllipse(Brushes.Black, CSng(tempX2 - 3), CSng(tempY2 - 3), 6, 6)
                sensor = sensor And (Not 4)
            End If

            If course.GetPixel(tempX3, tempy3) = Color.FromArgb(255, line_level, line_level, line_level) Then
                e.Graphics.FillEllipse(Brushes.Red, CSng(tempX3 - 3), CSng(tempy3 - 3), 6, 6)
                sensor = sensor Or 8
            Else
                e.Graphics.FillEllipse(Brushes.Black, CSng(tempX3 - 3), CSng(tempy3 - 3), 6, 6)
                sensor = sensor And (Not 8)
            End If


        Catch

            ' GetPixel throws when a spot falls outside the course bitmap, and the remaining spots
            ' are then skipped with their bits unchanged. A full reset happens only when the
            ' robot's own point has left the picture box.
            If ax < 0.0 Or ay < 0 Or PictureBox1.Width < ax Or PictureBox1.Height < ay Then
                mode = 0
                sensor = 0
                timer_cnt1 = 0
                timer_cnt2 = 0
                timer_flag = 0

                next_motor_power_l = 0.0
                next_motor_power_r = 0.0
                now_motor_power_l = 0.0
                now_motor_power_r = 0.0
                angle_sum = 0.0
                ay = 200
                ax = 200
            End If

        End Try
        '//////////////////////////////////////////////////////////////////////////////////////////////////////

    End Sub
    '-------------------------------------------------------------------------------
    'コース書き換え
    '-------------------------------------------------------------------------------
    Private Sub PictureBox1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        ' Clicking places the robot at the cursor; the next paint continues physics from there.
        ax = e.X
        ay = e.Y

        PictureBox1.Refresh()
    End Sub

    Private Sub PictureBox1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then


            ' Atan only covers −π/2..π/2, so π is added when the cursor is left of the robot. This
            ' turns the heading toward the cursor.
            If ax <= e.X Then
                angle_sum = -Math.Atan((e.Y - ay) / (e.X - ax))
            Else
                angle_sum = -Math.Atan((e.Y - ay) / (e.X - ax)) + Math.PI
            End If

        End If
    End Sub

    Private Sub OpenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        ' Any failing statement is skipped and execution carries on with the next one.
        On Error Resume Next

        'ブロック用ファイルオープン
        OpenFileDialog1.Filter = "block file (*.blo)|*.blo"

        'ダイアログ表示
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The grid and sFilename are cleared before loading, so cells absent from the file
            ' stay at type 0.
            block_init()
            sFilename = OpenFileDialog1.FileName
            block_open()
        Else
            Exit Sub
        End If

        'タイトル更新
        If sFilename = "" Then
            ' The title shows the file name only when one is set; both forms end with the
            ' evaluation suffix.
            Me.Text = My.Application.Info.AssemblyName & " Ver." & My.Application.Info.Version.Major.ToString("##") & "." & My.Application.Info.Version.Minor.ToString("00") & _
                "." & My.Application.Info.Version.Build.ToString("00") & "." & My.Application.Info.Version.Revision.ToString("00") & evaluationstring
        Else
            Me.Text = System.IO.Path.GetFileName(sFilename) & " - " & My.Application.Info.AssemblyName & " Ver." & My.Application.Info.Version.Major.ToString("##") & "." & My.Application.Info.Version.Minor.ToString("00") & _
                "." & My.Application.Info.Version.Build.ToString("00") & "." & My.Application.Info.Version.Revision.ToString("00") & evaluationstring
        End If

    End Sub

    Private Sub Open2ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Open2ToolStripMenuItem.Click
        ' If the new Bitmap fails to load, the statement is skipped, the old course stays, and the
        ' state is still reset.
        On Error Resume Next

        'コースファイルオープン
        OpenFileDialog1.Filter = "course file (*.png)|*.png"

        'ダイアログ表示
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            '読み込みと画像の挿入
            course = New Bitmap(OpenFileDialog1.FileName)
            '描画先とするImageオブジェクトを作成する
            PictureBox1.Image = course
        Else
            Exit Sub
        End If

        ' The state is reset so the robot restarts at (200, 200) on the new course.
        mode = 0
        sensor = 0
        timer_cnt1 = 0
        timer_cnt2 = 0
        timer_flag = 0

        next_motor_power_l = 0.0
        next_motor_power_r = 0.0
        now_motor_power_l = 0.0
        now_motor_power_r = 0.0
        angle_sum = 0.0
        ay = 200
        ax = 200

    End Sub

    Private Sub EndToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub StartToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartToolStripMenuItem.Click
        'シミュレーション開始
        block_sim_jump_start()
        ' The start cell is located before mode becomes 1, so the first tick runs from the start
        ' block.
        mode = 1
    End Sub

    Private Sub ResetToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetToolStripMenuItem.Click
        'シミュレーションリセット
        mode = 0
        ' Clears motion, timers and sensors but keeps the loaded grid, unlike block_init.
        sensor = 0
        timer_cnt1 = 0
        timer_cnt2 = 0
        timer_flag = 0

        next_motor_power_l = 0.0
        next_motor_power_r = 0.0
        now_motor_power_l = 0.0
        now_motor_power_r = 0.0
        angle_sum = 0.0
        ay = 200
        ax = 200
    End Sub

    Private Sub OptionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionToolStripMenuItem.Click
        OptionsForm.ShowDialog()
    End Sub

    Private Sub VersionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VersionToolStripMenuItem.Click
        version.ShowDialog()
    End Sub

    ''' <summary>
    ''' Resets all simulation state, clears sFilename, and zeroes every cell of the five 20×20
    ''' grids.
    ''' </summary>
    Private Sub block_init()
        Dim x As Integer
        Dim y As Integer

        mode = 0
        sensor = 0
        timer_cnt1 = 0
        timer_cnt2 = 0
        timer_flag = 0
        'シミュレーション用座標
        next_motor_power_l = 0.0
        next_motor_power_r = 0.0
        now_motor_power_l = 0.0
        now_motor_power_r = 0.0
        angle_sum = 0.0
        ay = 200
        ax = 200

        'ブロックのリセット
        sFilename = ""

        For y = 0 To 19
            For x = 0 To 19
                iType(x, y) = 0
                iYes(x, y) = 0
                iNo(x, y) = 0
                iData1(x, y) = 0
                iData2(x, y) = 0
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads a block file: a size and a version, followed by records of seven integers (x, y, type,
    ''' yes, no, data1, data2). It uses file number 1, which the ini routines also use after closing
    ''' it.
    ''' </summary>
    Private Sub block_open()
        Dim size As Integer
        Dim ver As Integer
        Dim x As Integer
        Dim y As Integer
        Dim type As Integer
        Dim yes As Integer
        Dim no As Integer
        Dim data1 As Integer
        Dim data2 As Integer

        Try
            'ブロック用ファイル存在チェック
            FileOpen(1, sFilename, OpenMode.Input)
        Catch ex As System.IO.IOException
            ' A file that cannot be opened leaves the grid as block_init cleared it.
            Exit Sub
        End Try

        ' A bad header falls back to size 1 and version 0, and reading continues.
        Try
            'サイズ、バージョン取得
            Input(1, size)
            Input(1, ver)
        Catch ex As Exception
            'ファイルフォーマットエラー処理
            size = 1
            ver = 0
        End Try

        ' A record that fails to parse gets −1 in every field, so the bounds check below drops it.
        Do Until EOF(1) 'ファイルの終わりまでループ
            Try
                Input(1, x) : Input(1, y)
                Input(1, type)
                Input(1, yes) : Input(1, no)
                Input(1, data1) : Input(1, data2)
            Catch ex As Exception
                'ファイルフォーマットエラー処理
                x = -1
                y = -1
                type = -1
                yes = -1
                no = -1
                data1 = -1
                data2 = -1
            End Try

            'フォーマットエラーじゃなければ
            If 0 <= x And x < 20 And 0 <= y And y < 20 Then
                ' Only records whose coordinates fall within 0..19 are stored; later records
                ' overwrite earlier ones for the same cell.
                iType(x, y) = type
                iYes(x, y) = yes
                iNo(x, y) = no
                iData1(x, y) = data1
                iData2(x, y) = data2
            End If
        Loop

        FileClose(1)
    End Sub

    ''' <summary>
    ''' Scans row by row, y outer and x inner, and stops at the first type-1 cell. If there is none,
    ''' ix and iy stay as they were.
    ''' </summary>
    Private Sub block_sim_jump_start()
        Dim x As Integer
        Dim y As Integer

        For y = 0 To 19
            For x = 0 To 19
                If iType(x, y) = 1 Then
                    ix = x
                    iy = y
                    Exit Sub
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Finds the first type-3 cell whose iData1 equals the current cell's iData1. With no match,
    ''' the position is unchanged, so the same block runs again next tick.
    ''' </summary>
    Private Sub block_sim_jump_label()
        Dim x As Integer
        Dim y As Integer

        For y = 0 To 19
            For x = 0 To 19
                If iType(x, y) = 3 And iData1(x, y) = iData1(ix, iy) Then
                    ix = x
                    iy = y
                    Exit Sub
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Direction codes are 0 = right (+x), 1 = down (+y), 2 = left and 3 = up. Any other value
    ''' leaves the position unchanged.
    ''' </summary>
    Private Sub block_sim_jump_next(ByVal yesno As Integer)
        Select Case (yesno)
            Case 3
                iy -= 1
            Case 0
                ix += 1
            Case 1
                iy += 1
            Case 2
                ix -= 1
        End Select

        ' Stepping off the grid restarts at the start block instead of indexing outside the
        ' arrays.
        If ix < 0 Or 20 <= ix Then
            block_sim_jump_start()
        End If

        If iy < 0 Or 20 <= iy Then
            block_sim_jump_start()
        End If

    End Sub

    ''' <summary>
    ''' Bits set in iData1 are ignored, and the remaining bits must equal iData2. For example, with
    ''' iData1 = 3 and iData2 = 4, a sensor value of 6 gives 7 = 7 (yes), but 12 gives 15 ≠ 7 (no).
    ''' </summary>
    Private Sub block_sim_sensor()
        If (sensor Or iData1(ix, iy)) = (iData2(ix, iy) Or iData1(ix, iy)) Then
            block_sim_jump_next(iYes(ix, iy))
        Else
            block_sim_jump_next(iNo(ix, iy))
        End If
    End Sub

    ''' <summary>
    ''' The target power is the block value times the PWM setting divided by 100. For example,
    ''' iData1 = 50 with sRUN_PWM_L = "30" gives 15.
    ''' </summary>
    Private Sub block_sim_motor()
        next_motor_power_l = (iData1(ix, iy) * CInt(sRUN_PWM_L)) / 100
        next_motor_power_r = (iData2(ix, iy) * CInt(sRUN_PWM_R)) / 100

        block_sim_jump_next(iYes(ix, iy))
    End Sub

    ''' <summary>
    ''' Loads timer_cnt2 with a tick count; it then counts down each tick for timer-check blocks to
    ''' compare against.
    ''' </summary>
    Private Sub block_sim_timer_set()
        If evaluation = 1 Then
            timer_mul = 3
        Else
            timer_mul = sTimer_mul
        End If

        ' Values below 100 scale by 1 and larger values by 10 beyond 100. With timer_mul = 3, a
        ' value of 50 gives 150 ticks, and 120 gives (100 + 200) × 3 = 900 ticks.
        If iData1(ix, iy) < 100 Then
            timer_cnt2 = iData1(ix, iy) * 1 * timer_mul
        Else
            timer_cnt2 = (100 + (iData1(ix, iy) - 100) * 10) * timer_mul
        End If

        block_sim_jump_next(iYes(ix, iy))
    End Sub

    ''' <summary>
    ''' Converts iData1 to a tick threshold the same way as the timer-set block, then compares it
    ''' with the remaining timer_cnt2.
    ''' </summary>
    Private Sub block_sim_timer_check()
        Dim threshold As Integer
        Dim take_yes As Integer

        If evaluation = 1 Then
            timer_mul = 3
        Else
            timer_mul = sTimer_mul
        End If

        If iData1(ix, iy) < 100 Then
            threshold = iData1(ix, iy) * 1 * timer_mul
        Else
            threshold = (100 + (iData1(ix, iy) - 100) * 10) * timer_mul
        End If

        take_yes = 0
        ' iData2 selects the comparison: 0 gives yes when the threshold is below the remaining
        ' count, 1 when above, 2 when equal, and 3 when different. Any other value always takes
        ' no.
        Select Case (iData2(ix, iy))
            Case 0 '未満
                If threshold < timer_cnt2 Then
                    take_yes = 1
                End If
            Case 1 '超過
                If threshold > timer_cnt2 Then
                    take_yes = 1
                End If
            Case 2 'ちょうど
                If threshold = timer_cnt2 Then
                    take_yes = 1
                End If
            Case 3 '以外
                If threshold <> timer_cnt2 Then
                    take_yes = 1
                End If
        End Select

        If take_yes = 1 Then
            block_sim_jump_next(iYes(ix, iy))
        Else
            block_sim_jump_next(iNo(ix, iy))
        End If

    End Sub

    ''' <summary>
    ''' Works in two phases across ticks: the first visit loads timer_cnt1 and stays on this cell,
    ''' and later visits wait until it reaches zero.
    ''' </summary>
    Private Sub block_sim_timer_sleep()
        If evaluation = 1 Then
            timer_mul = 3
        Else
            timer_mul = sTimer_mul
        End If

        If timer_flag = 0 Then
            'スリープ時間をセット
            If iData1(ix, iy) < 100 Then
                timer_cnt1 = iData1(ix, iy) * 1 * timer_mul
            Else
                timer_cnt1 = (100 + (iData1(ix, iy) - 100) * 10) * timer_mul
            End If
            timer_flag = 1
        Else
            ' timer_flag is cleared only after moving on, so the next sleep block starts a new
            ' countdown.
            If timer_cnt1 = 0 Then
                block_sim_jump_next(iYes(ix, iy))
                timer_flag = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Keeps Panel1 filling the client area below the menu.
    ''' </summary>
    Private Sub simulation_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Panel1.Width = Me.ClientRectangle.Width
        Panel1.Height = Me.ClientRectangle.Height - MenuStrip1.Height

    End Sub

    ''' <summary>
    ''' Defaults are set first, so a missing or short ini file leaves the remaining values at their
    ''' defaults.
    ''' </summary>
    Private Sub ini_open()
        'ini関連
        sRUN_PWM_R = "30"
        sRUN_PWM_L = "30"
        sSENSOR_NOT = "1"
        sTimer_mul = "3"

        ' A failure to create the settings folder is only traced; the open below then fails and
        ' the defaults stay.
        Try
            Debug.Print("Path=" + GetSettingPath())
            System.IO.Directory.CreateDirectory(GetSettingPath())
        Catch
            Debug.Print("フォルダを作れませんでした Path=" + GetSettingPath())
        End Try


        'INIファイルオープン読込
        Try
            FileOpen(1, GetSettingPath() & "\" + My.Application.Info.AssemblyName + ".ini", OpenMode.Input)
        Catch
            Exit Sub
        End Try

        ' The read order R, L, SENSOR_NOT, mul must match the order written by ini_save.
        Try
            Input(1, sRUN_PWM_R)
            Input(1, sRUN_PWM_L)
            Input(1, sSENSOR_NOT)
            Input(1, sTimer_mul)
        Catch

        End Try


        FileClose(1)

    End Sub

    ''' <summary>
    ''' Runs on form close and overwrites the ini file with the current four settings.
    ''' </summary>
    Private Sub ini_save()

        'INIファイルオープン書込
        Try
            FileOpen(1, GetSettingPath() & "\" + My.Application.Info.AssemblyName + ".ini", OpenMode.Output)
        Catch
            Exit Sub
        End Try

        Try
            ' WriteLine writes the values as comma-separated quoted strings, which Input reads
            ' back one by one.
            WriteLine(1, sRUN_PWM_R, sRUN_PWM_L, sSENSOR_NOT, sTimer_mul)
            FileClose(1)
        Catch
            MsgBox("iniファイルが保存できません。", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the ApplicationData folder path followed by CompanyName\AssemblyName; ini_open
    ''' creates it and both ini routines use it.
    ''' </summary>
    Public Shared Function GetSettingPath() As String
        Return System.IO.Path.Combine( _
           System.Environment.GetFolderPath( _
           System.Environment.SpecialFolder.ApplicationData), _
           System.Windows.Forms.Application.CompanyName + "\" + My.Application.Info.AssemblyName)
    End Function

End Class
