''' <summary>
''' Shows the assembly name and its four-part version in Label1 when the form loads. Enter and
''' Escape both press CommandOk, which only closes the form.
''' </summary>
Public Class version

    Private Sub version_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'フォームにEnterキーとEscキーのボタンを登録する
        Me.AcceptButton = Me.CommandOk
        Me.CancelButton = Me.CommandOk

        '名前とバージョンの表示
        Label1.Text = My.Application.Info.AssemblyName & " Ver." & My.Application.Info.Version.Major.ToString("##") & "." & My.Application.Info.Version.Minor.ToString("00") & _
            "." & My.Application.Info.Version.Build.ToString("00") & "." & My.Application.Info.Version.Revision.ToString("00")
    End Sub

    Private Sub CommandOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandOk.Click
        Close()
    End Sub

End Class
