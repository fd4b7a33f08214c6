Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each test runs the program on an ini built by Fnc_Ini and checks the report.html it writes into
''' strData; xUnit makes a new instance per test, so each test gets a freshly filled data folder.
''' </summary>
Public Class ReportTest

    Private strData As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' a: 1500 バイトとサブフォルダの 548 バイト、b: 500 バイト、03 は未設定、04 は無いフォルダ
    Public Sub New()

        ' Creating a/sub also creates a; folder a then holds 1500 + 548 = 2048 bytes, which the
        ' report shows as 2,048 and 2.00KB.
        Directory.CreateDirectory(Path.Combine(strData, "a", "sub"))
        Directory.CreateDirectory(Path.Combine(strData, "b"))
        ' New Byte(1499) {} has upper bound 1499, so it writes 1500 zero bytes.
        File.WriteAllBytes(Path.Combine(strData, "a", "a.dat"), New Byte(1499) {})
        File.WriteAllBytes(Path.Combine(strData, "a", "sub", "s.dat"), New Byte(547) {})
        File.WriteAllBytes(Path.Combine(strData, "b", "b.dat"), New Byte(499) {})

    End Sub

    Private Function Fnc_Ini() As String

        ' [folder] has no entry 03, and entry 04 points at a folder that does not exist;
        ' drivebarmax=400 is the drive bar width the drive test expects, and barSize1gb=0 gives
        ' bars relative to the largest folder.
        Return "[common]" & vbLf & "pc=test" & vbLf & "drivebarmax=400" & vbLf & "barSize1gb=0" & vbLf & "olddate=26/12/01 09:30" & vbLf &
            "[drive]" & vbLf & "name01=/" & vbLf & "old01=0" & vbLf &
            "[folder]" & vbLf & "name01=A" & vbLf & "folder01=" & strData & "/a" & vbLf & "old01=0" & vbLf &
            "name02=B" & vbLf & "folder02=" & strData & "/b" & vbLf & "old02=0" & vbLf &
            "name04=N" & vbLf & "folder04=" & strData & "/none" & vbLf & "old04=0" & vbLf &
            "[result]" & vbLf & "file=" & strData & "/report.html" & vbLf & "past=1" & vbLf

    End Function

    Private Function Fnc_Report() As String

        ' The report is decoded as Shift_JIS so its Japanese text matches the literals in the
        ' asserts.
        Return File.ReadAllText(Path.Combine(strData, "report.html"), Text.Encoding.GetEncoding("shift_jis"))

    End Function

    ' ini の [drive] の old01（今回の空き容量）
    Private Function Fnc_DriveFree(ByVal strDir As String) As Long

        ' [^\[]* stops at the next section header, so this reads the old01 under [drive], which
        ' holds the free space the program measured and wrote back, not the folder entry.
        Return CLng(Regex.Match(File.ReadAllText(Path.Combine(strDir, "FolderSize.ini")), "\[drive\][^\[]*old01=(\d+)").Groups(1).Value)

    End Function

    <Fact>
    Public Sub Folder_table_sizes_units_missing_and_relative_bars()

        Dim strReport As String

        ' 初回：ドライブとフォルダ A の old01 が無い ini
        Call Runner.Fnc_Run(Fnc_Ini().Replace("old01=0" & vbLf, ""))
        strReport = Fnc_Report()

        ' The Replace removes both old01 lines, drive and folder A, so A shows +2,048; the largest
        ' folder gets 300px and the others scale, so B is 500 / 2048 × 300 = 73.2, shown as 73px.
        Assert.Contains("<tr><td>A</td><td align=""right""><B>2.00KB</B></td><td><div style=""background-color: lightblue; width: 300px; font-size: 12px;"">2,048</div></td><td align=""right"">+2,048</td></tr>", strReport)
        Assert.Contains("<tr><td>B</td><td align=""right""><B>500B</B></td><td><div style=""background-color: lightblue; width: 73px; font-size: 12px;"">500</div></td>", strReport)
        ' A folder that does not exist shows フォルダ無し with 0 for both bar and difference.
        Assert.Contains("<tr><td>N</td><td align=""right"">フォルダ無し</td><td><div style=""background-color: lightblue; width: 0px; font-size: 12px;"">0</div></td><td align=""right"">0</td></tr>", strReport)
        ' Only folder rows match this pattern, because the drive row has <BR> after its name, so
        ' three rows means entry 03 produced none.
        Assert.Equal(3, Regex.Matches(strReport, "<tr><td>[^<]*</td><td align=""right"">").Count)

    End Sub

    <Fact>
    Public Sub Relative_bars_of_empty_folders()

        Directory.CreateDirectory(Path.Combine(strData, "e"))
        ' Both folders point at the same empty folder, so the largest size is 0 and the bar width
        ' is still expected to be 0px.
        Call Runner.Fnc_Run(Fnc_Ini().Replace(strData & "/a", strData & "/e").Replace(strData & "/b", strData & "/e"))

        Assert.Contains("<td align=""right""><B>0B</B></td><td><div style=""background-color: lightblue; width: 0px; font-size: 12px;"">0</div>", Fnc_Report())

    End Sub

    <Fact>
    Public Sub Folder_bars_per_GB()

        Dim strReport As String

        ' Widths here are bytes × barSize1gb / (1024 × 1000 × 1000), so 2048 × 0.5 = 1024px and
        ' 500 × 0.5 = 250px.
        Call Runner.Fnc_Run(Fnc_Ini().Replace("barSize1gb=0", "barSize1gb=512000000"))
        strReport = Fnc_Report()

        Assert.Contains("width: 1024px; font-size: 12px;"">2,048</div>", strReport)
        Assert.Contains("width: 250px; font-size: 12px;"">500</div>", strReport)

    End Sub

    ' 「1.50MB」などを、その単位の桁で丸めた誤差ごとバイトへ戻す
    Private Sub Sub_AssertBytes(ByVal lngExpected As Long, ByVal strValue As String, ByVal strUnit As String)

        ' The factor is 1024 × 1000 to the power of the unit's position, so KB is 1024 and MB is
        ' 1,024,000; an unlisted unit gives position -1 and a factor of 1.024.
        Dim dblUnit As Double = 1024 * 1000 ^ (Array.IndexOf({"KB", "MB", "GB", "TB"}, strUnit))

        ' Values carry two decimals, so they may be off by half a hundredth of a unit; 0.0051
        ' allows that plus a margin, e.g. 1.50MB accepts 1,536,000 ± 5,222 bytes.
        Assert.InRange(CDbl(strValue) * dblUnit, lngExpected - dblUnit * 0.0051, lngExpected + dblUnit * 0.0051)

    End Sub

    <Fact>
    Public Sub Drive_free_and_total_space_bar_and_colour()

        Dim strDir As String = Runner.Fnc_Run(Fnc_Ini())
        ' Free space comes from the written-back ini because it can change between the program's
        ' run and this check.
        Dim lngFree As Long = Fnc_DriveFree(strDir)
        Dim lngTotal As Long = New DriveInfo("/").TotalSize
        Dim mtc As Match = Regex.Match(Fnc_Report(), "<tr><td>/ドライブ<BR>\s*<div [^>]*width: 400px;[^>]*><div style=""background-color: (\w+); width: (\d+)px;[^>]*>&nbsp;</div></div>\s*空き容量 <B>([\d.]+)(\wB)</B> / <B>([\d.]+)(\wB)</B> （前回比 ([^）]*)）")

        Assert.True(mtc.Success)
        ' Colour follows the free share: at least 10% gives lightblue, at least 5% gives orange,
        ' anything lower gives red.
        Assert.Equal(If(lngFree / lngTotal >= 0.1, "lightblue", If(lngFree / lngTotal >= 0.05, "orange", "red")), mtc.Groups(1).Value)
        ' The inner bar shows the used share of the 400px drive bar, e.g. 75% used gives 300px.
        Assert.Equal(CLng((lngTotal - lngFree) / CDbl(lngTotal) * 400).ToString(), mtc.Groups(2).Value)
        Call Sub_AssertBytes(lngFree, mtc.Groups(3).Value, mtc.Groups(4).Value)
        Call Sub_AssertBytes(lngTotal, mtc.Groups(5).Value, mtc.Groups(6).Value)
        ' 前回 0 からは空きが増えたので「-」
        Assert.Equal("-" & lngFree.ToString("#,0"), mtc.Groups(7).Value)

    End Sub

    <Fact>
    Public Sub Comparison_with_old_values_and_figures_written_back()

        Dim strIni As String = Fnc_Ini().Replace("name01=/" & vbLf & "old01=0", "name01=/" & vbLf & "old01=1000000000000000")
        ' The drive's old01 was changed first, so this "old01=0" replace only reaches folder A.
        Dim strDir As String = Runner.Fnc_Run(strIni.Replace("old01=0", "old01=1000").Replace("old02=0", "old02=1000").Replace("old04=0", "old04=5"))
        Dim strReport As String = Fnc_Report()
        Dim strNewIni As String = File.ReadAllText(Path.Combine(strDir, "FolderSize.ini"))
        Dim lngFree As Long = Fnc_DriveFree(strDir)

        ' Differences are new minus old, so A is 2048 − 1000 = +1,048 and B is 500 − 1000 = -500.
        Assert.Contains(">2,048</div></td><td align=""right"">+1,048</td>", strReport)
        Assert.Contains(">500</div></td><td align=""right"">-500</td>", strReport)
        ' 空きが減ったので「+」
        Assert.Contains("（前回比 +" & (1000000000000000 - lngFree).ToString("#,0") & "）", strReport)
        ' New sizes are written back, with 0 for the missing folder; the \s after each value stops
        ' a longer number from matching.
        Assert.Matches("\[folder\][^\[]*old01=2048\s[^\[]*old02=500\s[^\[]*old04=0\s", strNewIni)
        ' olddate is written back in the same form as the report's 集計日時 stamp.
        Assert.Contains("olddate=" & Regex.Match(strReport, "集計日時：<B>(\d\d/\d\d/\d\d \d\d:\d\d)</B>").Groups(1).Value & vbLf, strNewIni)

    End Sub

    <Fact>
    Public Sub Previous_report_kept_under_olddate_stamp_and_linked()

        File.WriteAllText(Path.Combine(strData, "report.html"), "old")
        Call Runner.Fnc_Run(Fnc_Ini())

        ' With past=1 the previous report is renamed with olddate as yyMMddHHmm, so 26/12/01 09:30
        ' becomes 2612010930, and the new report links to it.
        Assert.Equal("old", File.ReadAllText(Path.Combine(strData, "report2612010930.html")))
        Assert.Contains("<a href=""report2612010930.html"">前回：26/12/01 09:30</a>", Fnc_Report())

        ' olddate の無い ini では、前回のレポートの更新日時で
        Dim strStamp As String = File.GetLastWriteTime(Path.Combine(strData, "report.html")).ToString("yyMMddHHmm")
        ' The stamp was read before this run, because the run replaces report.html.
        Call Runner.Fnc_Run(Fnc_Ini().Replace("olddate=26/12/01 09:30", "olddate="))

        Assert.True(File.Exists(Path.Combine(strData, "report" & strStamp & ".html")))

    End Sub

    <Fact>
    Public Sub Previous_report_overwritten_with_past_0()

        File.WriteAllText(Path.Combine(strData, "report.html"), "old")
        Call Runner.Fnc_Run(Fnc_Ini().Replace("past=1", "past=0"))

        Assert.Contains("フォルダサイズ - test", Fnc_Report())
        ' With past=0 the old report is overwritten; GetFiles ignores the a and b subfolders, so
        ' exactly one file means no stamped copy was kept.
        Assert.Single(Directory.GetFiles(strData))

    End Sub

End Class
