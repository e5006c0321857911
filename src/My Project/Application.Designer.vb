Namespace My

    Partial Friend Class MyApplication

        'アプリケーション起動時にメインフォームを作成します。
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.pblock.simulation
        End Sub

    End Class

End Namespace
