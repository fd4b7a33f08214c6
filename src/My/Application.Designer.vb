Namespace My

    Partial Friend Class MyApplication

        ' 起動フォーム
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.FolderSize.Form1
        End Sub

    End Class

End Namespace
