Imports System.Diagnostics
Imports System.IO

' 同じ X 画面にキーを送るので、テストは一つずつ
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built program as the README does, from a copy of its output folder.
''' </summary>
Public Module Runner

    ' src の出力フォルダ（tests\bin\<構成>\net48 と同じ構成）
    Public Function Fnc_ProgramDir() As String

        ' BaseDirectory is tests/bin/<config>/net48, so four parents up is the folder above tests,
        ' and the result mirrors the path, e.g. tests/bin/Debug/net48 gives src/bin/Debug/net48.
        Dim dirTest As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)

        Return Path.Combine(dirTest.Parent.Parent.Parent.Parent.FullName, "src", "bin", dirTest.Parent.Name, dirTest.Name)

    End Function

    ' 出力フォルダを ini 抜きで一時フォルダへコピー
    Public Function Fnc_CopyProgram() As String

        ' A fresh random folder per run keeps outputs apart; leaving out the ini lets each caller
        ' supply its own or none at all.
        Dim strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

        Directory.CreateDirectory(strDir)
        For Each strFile As String In Directory.GetFiles(Fnc_ProgramDir())
            If Path.GetFileName(strFile) <> "FolderSize.ini" Then
                File.Copy(strFile, Path.Combine(strDir, Path.GetFileName(strFile)))
            End If
        Next

        Return strDir

    End Function

    Public Function Fnc_Start(ByVal strDir As String) As Process

        Dim psi As New ProcessStartInfo("mono", "FolderSize.exe")

        psi.WorkingDirectory = strDir
        ' UseShellExecute must be False for the environment variables to be applied;
        ' MONO_IOMAP=all lets Mono map Windows-style paths.
        psi.UseShellExecute = False
        psi.EnvironmentVariables("LANG") = "ja_JP.UTF-8"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"

        Return Process.Start(psi)

    End Function

    ' ini を置いて実行し、終了を待つ
    Public Function Fnc_Run(ByVal strIni As String) As String

        Dim strDir As String = Fnc_CopyProgram()
        Dim prc As Process

        File.WriteAllText(Path.Combine(strDir, "FolderSize.ini"), strIni)
        prc = Fnc_Start(strDir)
        ' A run that has not ended after 60 seconds is killed and fails the test.
        If Not prc.WaitForExit(60000) Then
            prc.Kill()
            Throw New TimeoutException("FolderSize.exe did not end")
        End If

        ' The folder is returned so callers can read the ini the program rewrote.
        Return strDir

    End Function

    Public Function Fnc_Exec(ByVal strCmd As String, ByVal strArgs As String) As String

        Dim psi As New ProcessStartInfo(strCmd, strArgs)
        Dim prc As Process

        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        prc = Process.Start(psi)
        ' Output is read to the end before waiting, so a full pipe cannot keep the child from
        ' exiting.
        Fnc_Exec = prc.StandardOutput.ReadToEnd()
        prc.WaitForExit()

    End Function

End Module
