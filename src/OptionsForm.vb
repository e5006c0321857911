''' <summary>
''' Lets the user edit shared settings held as strings: two PWM values, a timer multiplier and a
''' sensor flag. On Shown it copies them into text boxes, inverted vertical scroll bars and two
''' radio buttons. Dragging a scroll bar rewrites its text box. OK writes the text boxes and the
''' radio choice back into the shared strings and closes. Cancel closes without writing, so changes
''' are committed only through OK.
''' </summary>
Public Class OptionsForm
    Private Sub OptionsForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.Text = My.Application.Info.AssemblyName + evaluationstring
    End Sub

    ''' <summary>
    ''' 設定画面をロードした時に１度のみ呼ばれる
    ''' フォームを表示する前のみに起こるイベント
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OptionsForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'フォームにEnterキーのボタンを登録する
        Me.AcceptButton = Me.CommandOk
        'フォームにEscキーのボタンを登録する
        Me.CancelButton = Me.CommandCancel
    End Sub

    ''' <summary>
    ''' フォームを表示した時に呼ばれる
    ''' フォームを表示した時のみ起こるイベント
    ''' shown「目に見える」と覚えよう
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OptionsForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        TextBox4.Text = CStr(CInt(sRUN_PWM_R))
        ' The bar is inverted so the top gives the largest value: a PWM of 30 sets Value to 70,
        ' and VScrollBar1_Scroll maps it back as 100 - 70 = 30.
        VScrollBar1.Value = 100 - CInt(sRUN_PWM_R)
        TextBox5.Text = CStr(CInt(sRUN_PWM_L))
        VScrollBar2.Value = 100 - CInt(sRUN_PWM_L)
        TextBox_TimerMul.Text = CStr(CInt(sTimer_mul))
        ' Same inversion around 11: a multiplier of 3 sets Value to 8, and the Scroll handler
        ' restores 11 - 8 = 3.
        VScrollBar_TimerMul.Value = 11 - CInt(sTimer_mul)
        If sSENSOR_NOT = "0" Then
            RadioButton1.Checked = True
        Else
            RadioButton2.Checked = True
        End If
    End Sub

    Private Sub CommandOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandOk.Click
        sRUN_PWM_R = TextBox4.Text
        sRUN_PWM_L = TextBox5.Text
        sTimer_mul = TextBox_TimerMul.Text
        ' Radio button 1 stores "0" and any other choice stores "1", the reverse of the mapping in
        ' Shown.
        If RadioButton1.Checked Then
            sSENSOR_NOT = "0"
        Else
            sSENSOR_NOT = "1"
        End If

        Close()

    End Sub

    Private Sub CommandCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandCancel.Click
        Close()
    End Sub

    Private Sub VScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll
        TextBox4.Text = CStr(100 - e.NewValue)
    End Sub

    Private Sub VScrollBar2_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar2.Scroll
        TextBox5.Text = CStr(100 - e.NewValue)
    End Sub

    Private Sub VScrollBar_TimerMul_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar_TimerMul.Scroll
        TextBox_TimerMul.Text = CStr(11 - e.NewValue)
    End Sub
End Class
