Imports System.Diagnostics
Imports System.IO
Imports Xunit

Public Class StartTest

    <Fact>
    Public Sub Start_without_ini_warns_and_ends_writing_nothing()

        ' The copy has no ini, and the entry count taken here must be unchanged once the program
        ' ends.
        Dim strDir As String = Runner.Fnc_CopyProgram()
        Dim intFiles As Integer = Directory.GetFileSystemEntries(strDir).Length
        Dim prc As Process = Runner.Fnc_Start(strDir)
        Dim strText As String = ""

        Try
            ' 警告が出るまで Ctrl+C を送り、その文面をクリップボードから読む
            For intTry As Integer = 1 To 100
                ' Copied text containing OK is taken as the sign the warning is showing; up to 100
                ' tries, 200ms apart.
                Call Runner.Fnc_Exec("xdotool", "key ctrl+c")
                strText = Runner.Fnc_Exec("xclip", "-o -selection clipboard")
                If strText.Contains("OK") Then Exit For
                Threading.Thread.Sleep(200)
            Next
            ' The expected path joins strDir and the file name with a backslash, and CRs are
            ' dropped before comparing.
            Assert.Contains("iniファイルがありません。作成してください。" & vbLf & strDir & "\FolderSize.ini", strText.Replace(vbCr, ""))
            Assert.False(prc.HasExited)

            Call Runner.Fnc_Exec("xdotool", "key Return")
            Assert.True(prc.WaitForExit(30000))
            Assert.Equal(intFiles, Directory.GetFileSystemEntries(strDir).Length)
        Finally
            If Not prc.HasExited Then prc.Kill()
        End Try

    End Sub

End Class
