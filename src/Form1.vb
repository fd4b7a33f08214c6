' Scans a fixed list of drives and folders named in an ini file and writes their sizes as one HTML
' report in Shift_JIS. The form only shows progress. Load reads the ini and starts a timer, and
' the single timer tick does all of the work in order: measure the folders, archive the previous
' report, build the HTML lines in a shared buffer, write the file, and save this run's values back
' to the ini. Sizes saved as "old" values in one run become the baseline for the change column in
' the next run. After that the process ends.
Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The stopwatch is stopped in Sub_Write, so the time printed in the report includes
        ' reading the ini, scanning the folders and building the HTML.
        sw.Start()
        lblMsg.Text = "初期処理中..."


        Call Sub_GetIni()


        lblMsg.Text = "処理中..."
        ' The 24 steps are one for each folder slot (MAX_FLD is 20) plus the four increments in
        ' Timer1_Tick. Slots with no name do not increment, so the bar can finish short of the
        ' end.
        prbProc.Maximum = 24
        prbProc.Value = 0
        Timer1.Interval = 100


        ' The work runs from the timer rather than from Load, so Load returns and the form can
        ' show itself before the long, blocking scan begins.
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim datDate As Date


        ' The timer is switched off first so that the whole job runs only once.
        Timer1.Enabled = False


        ' This must come before Sub_Write, which reads the sizes stored in plngSize.
        Call Sub_GetSize()


        ' 前回情報ファイルリネーム
        If pshtPast <> 0 And File.Exists(pstrOutFile) Then
            ' Without olddate (as in a new ini), the previous report's write time stands for it.
            If pstrOldDate = "" Then datDate = File.GetLastWriteTime(pstrOutFile) Else datDate = CDate(pstrOldDate)
            ' The archive goes in the report's own folder, with the timestamp in yyMMddHHmm form
            ' inserted before the extension. Sub_Write later links to this name as the previous
            ' report.
            pstrOldFile = Path.GetDirectoryName(pstrOutFile) & "\" & Path.GetFileNameWithoutExtension(pstrOutFile) & datDate.ToString("yyMMddHHmm") & Path.GetExtension(pstrOutFile)
            ' File.Move throws if the target already exists, so an archive with the same minute
            ' stamp is removed first.
            If File.Exists(pstrOldFile) Then
                File.Delete(pstrOldFile)
            End If
            File.Move(pstrOutFile, pstrOldFile)
        End If


        prbProc.Increment(1)
        lblMsg.Text = "結果を出力中..."
        lblMsg.Update()
        Me.Refresh()


        ' The order matters: Sub_Write fills the buffer and sets pstrNewDate and the drive "old"
        ' values, Sub_WriteFile saves the buffer, and Sub_PutIni stores the values for the next
        ' run.
        Call Sub_Write()
        prbProc.Increment(1)


        Call Sub_WriteFile()
        prbProc.Increment(1)
        Call Sub_PutIni()
        prbProc.Increment(1)

        ' The program makes one pass and then ends the process.
        Me.Close()
        End

    End Sub


    Sub Sub_GetSize()

        Dim l As Long


        For l = 1 To MAX_FLD
            If Trim(pstrName(l)) <> "" Then

                lblMsg.Text = pstrName(l) & "を集計中..."
                ' DoEvents lets the label repaint, because the scan blocks the UI thread.
                Application.DoEvents()
                Me.Refresh()

                lblMsg.Update()


                ' GetDirectorySize returns -1 when the folder does not exist.
                plngSize(l) = GetDirectorySize(pstrFolder(l))

                prbProc.Increment(1)
            Else
                ' -2 marks a slot with no name. Sub_Write leaves it out of the table, and
                ' Sub_PutIni stores it as 0.
                plngSize(l) = -2
            End If
        Next l

    End Sub

    ''' <summary>
    ''' The results go into the shared fields plngSizeDriveBuf and plngSizeDriveFree instead of
    ''' being returned, so the caller reads them straight after the call. A drive that is not ready
    ''' gives 0 for both.
    ''' </summary>
    Sub Sub_GetDriveSize(ByVal strDrive As String)

        Dim dinfo As New System.IO.DriveInfo(strDrive)

        If dinfo.IsReady = True Then
            plngSizeDriveBuf = dinfo.TotalSize
            plngSizeDriveFree = dinfo.AvailableFreeSpace
        Else
            plngSizeDriveBuf = 0
            plngSizeDriveFree = 0
        End If

    End Sub

    Sub Sub_GetIni()

        Dim lngPtr As Long, intSize As Integer
        Dim strSec As String, strKey As String, strMsg As String


        ' The write index is reset so that the HTML buffer fills from slot 0.
        plngWriteIdx = 0
        ' This capacity is passed as nSize on every read, so any ini value longer than the buffer
        ' comes back cut short.
        strBuffer.Capacity = 1024


        pstrIniFull = GetAppPath() & "\" & C_INI


        ' If there is no ini there is nothing to scan, so the program warns and exits.
        If File.Exists(pstrIniFull) = False Then
            strMsg = "iniファイルがありません。作成してください。" & vbCrLf & pstrIniFull
            MessageBox.Show(strMsg, C_PRGNAME, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End
        End If


        ' 全般
        strSec = C_CMN

        intSize = GetPrivateProfileString(strSec, "pc", "", strBuffer, strBuffer.Capacity, pstrIniFull)
        pstrPC = strBuffer.ToString
        plngDriveBarMax = GetPrivateProfileInt(C_CMN, "drivebarmax", 0, pstrIniFull)
        intSize = GetPrivateProfileString(C_CMN, "barSize1gb", "", strBuffer, strBuffer.Capacity, pstrIniFull)
        ' barSize1gb is the bar width in pixels per 1024000000 bytes. A value of 0 makes Sub_Write
        ' scale the bars against the largest folder instead.
        pdblBarSize1GB = CDbl(strBuffer.ToString)
        intSize = GetPrivateProfileString(C_CMN, "olddate", "", strBuffer, strBuffer.Capacity, pstrIniFull)
        ' olddate holds the text Sub_PutIni saved last time, in yy/MM/dd HH:mm form. It is used
        ' for the archive name and for the link text.
        pstrOldDate = strBuffer.ToString


        ' ドライブ
        strSec = C_DRV
        For lngPtr = 1 To MAX_DRV

            ' The keys are name01 to name05, because the counter is formatted with "00".
            strKey = "name" & lngPtr.ToString("00")
            intSize = GetPrivateProfileString(strSec, strKey, "", strBuffer, strBuffer.Capacity, pstrIniFull)
            pstrDrive(lngPtr) = strBuffer.ToString

            strKey = "old" & lngPtr.ToString("00")
            intSize = GetPrivateProfileString(C_DRV, strKey, "", strBuffer, strBuffer.Capacity, pstrIniFull)
            ' "old" holds the drive's free bytes from the previous run, stored as text.
            pstrSizeDriveOld(lngPtr) = strBuffer.ToString

        Next lngPtr


        ' フォルダ
        strSec = C_FLD
        For lngPtr = 1 To MAX_FLD

            strKey = "name" & lngPtr.ToString("00")
            intSize = GetPrivateProfileString(strSec, strKey, "", strBuffer, strBuffer.Capacity, pstrIniFull)
            pstrName(lngPtr) = strBuffer.ToString

            strKey = "folder" & lngPtr.ToString("00")
            intSize = GetPrivateProfileString(strSec, strKey, "", strBuffer, strBuffer.Capacity, pstrIniFull)
            pstrFolder(lngPtr) = strBuffer.ToString


            strKey = "old" & lngPtr.ToString("00")
            intSize = GetPrivateProfileString(C_FLD, strKey, "", strBuffer, strBuffer.Capacity, pstrIniFull)
            ' "old" holds the folder's size in bytes from the previous run.
            pstrSizeOld(lngPtr) = strBuffer.ToString

        Next lngPtr


        ' 結果ファイル
        strSec = C_RLT
        intSize = GetPrivateProfileString(strSec, "file", "", strBuffer, strBuffer.Capacity, pstrIniFull)
        pstrOutFile = strBuffer.ToString

        ' Any value of past other than zero turns on archiving of the previous report in
        ' Timer1_Tick.
        pshtPast = CShort(GetPrivateProfileInt(strSec, "past", 0, pstrIniFull))

    End Sub


    Public Sub Sub_PutIni()

        Dim lngPtr As Long
        Dim strKey As String, strSec As String
        Dim shtRtn As Short


        ' Each current size, including the -1 and -2 markers, is copied into the string array that
        ' gets written back.
        For lngPtr = 0 To MAX_FLD
            pstrSizeOld(lngPtr) = plngSize(lngPtr)
        Next lngPtr

        strSec = C_DRV
        For lngPtr = 1 To MAX_DRV
            strKey = "old" & lngPtr.ToString("00")
            ' These values were replaced with the current free space in Sub_Write, so this must
            ' run after it.
            shtRtn = WritePrivateProfileString(strSec, strKey, pstrSizeDriveOld(lngPtr), pstrIniFull)
        Next lngPtr

        strSec = C_FLD
        For lngPtr = 1 To MAX_FLD
            strKey = "old" & lngPtr.ToString("00")
            ' -1 (missing folder) and -2 (unused slot) are saved as 0, so the next run compares
            ' against 0.
            If CDbl(pstrSizeOld(lngPtr)) < 0 Then pstrSizeOld(lngPtr) = 0
            shtRtn = WritePrivateProfileString(strSec, strKey, pstrSizeOld(lngPtr), pstrIniFull)
        Next lngPtr

        strSec = C_CMN
        ' pstrNewDate is set in Sub_Write. Saving it here makes this run's time the "previous"
        ' date for the next run.
        shtRtn = WritePrivateProfileString(strSec, "olddate", pstrNewDate, pstrIniFull)

    End Sub

    ''' <summary>
    ''' Builds the whole report as lines in pstrWriteBuf: the header, a block per configured drive
    ''' with a usage bar, the folder table, the timing line and the footer. It reads the sizes from
    ''' Sub_GetSize and the previous values loaded by Sub_GetIni, and it overwrites the drive "old"
    ''' values and pstrNewDate for Sub_PutIni.
    ''' </summary>
    Public Sub Sub_Write()

        Dim strColor As String
        Dim l As Long, lngSizeMax As Long
        Dim lngBar As Long, lngCnt As Long
        Dim strFSize As String, strRate As String, strBar As String
        Dim strTime As String


        ' 最大サイズを求める
        If pdblBarSize1GB = 0 Then
            ' From 1, so that folders that are all empty get 0px rather than a division by zero.
            lngSizeMax = 1
            For l = 1 To MAX_FLD
                If plngSize(l) > lngSizeMax Then lngSizeMax = plngSize(l)
            Next l
        End If


        ' HTMLヘッダ書込み
        Call Sub_WriteHeader()


        ' BODY書込み
        Call Sub_WriteBuf("<table border=""0"" cellpadding=""3""><tbody><tr><td>")
        Call Sub_WriteBuf("<table border=""0"" cellpadding=""5"" bgcolor=""ffd79f""><tbody><tr><td><B>&nbsp;フォルダサイズ - " & pstrPC & "&nbsp;</B></td></tr></tbody></table></td></tr>")

        ' This format is the one CDate parses back from olddate on the next run.
        pstrNewDate = Now().ToString("yy/MM/dd HH:mm")
        ' Both links use file names only, so they work when the archive sits beside the report,
        ' which the rename in Timer1_Tick ensures.
        Call Sub_WriteBuf("<tr><td>集計日時：<B>" & pstrNewDate & "</B>&emsp;（<a href=""" & Path.GetFileName(pstrOutFile) & """>最新</a>、<a href=""" & Path.GetFileName(pstrOldFile) & """>前回：" & pstrOldDate & "</a>）</td></tr>")

        For l = 1 To MAX_DRV
            If Trim(pstrDrive(l)) <> "" Then

                Call Sub_GetDriveSize(pstrDrive(l))

                plngSizeDrive(l) = plngSizeDriveBuf

                ' The difference is current free bytes minus the free bytes recorded last run.
                lngCnt = plngSizeDriveFree - CLng(Val(pstrSizeDriveOld(l)))

                ' The sign is reversed so the column shows the change in used space. For example,
                ' 5,000 more free bytes shows as "-5,000", and 5,000 fewer shows as "+5,000".
                If lngCnt > 0 Then
                    strRate = "-" & lngCnt.ToString("#,0")
                Else
                    strRate = lngCnt.ToString("#,0")
                    strRate = strRate.Replace("-", "+")
                End If

                ' The colour comes from the free fraction. With 1000GB total and 80GB free the
                ' fraction is 0.08, which is orange. At 0.1 or more it is lightblue, and below
                ' 0.05 it is red.
                If plngSizeDriveFree / plngSizeDrive(l) >= 0.1 Then
                    strColor = "lightblue"
                ElseIf plngSizeDriveFree / plngSizeDrive(l) >= 0.05 Then
                    strColor = "orange"
                Else
                    strColor = "red"
                End If


                Call Sub_WriteBuf("<tr><td>" & pstrDrive(l) & "ドライブ<BR>")

                ' The used fraction times drivebarmax; 1000GB total with 250GB free and
                ' drivebarmax 400 gives 300px. A drive that is not ready (total 0) gets no bar.
                lngBar = 0
                If plngSizeDrive(l) > 0 Then lngBar = CLng(((plngSizeDrive(l) - plngSizeDriveFree) / plngSizeDrive(l)) * plngDriveBarMax)

                ' The outer div is drivebarmax pixels wide as the full scale, and the inner div
                ' fills lngBar pixels of it.
                Call Sub_WriteBuf("<div style=""border-style: solid ; border-width: 1px; background-color: #eee; width: " & plngDriveBarMax & "px; font-size: 12px;""><div style=""background-color: " & strColor & "; width: " & lngBar & "px; font-size: 12px;"">&nbsp;</div></div>")

                Call Sub_WriteBuf("空き容量 " & Fnc_ChangeByte(plngSizeDriveFree) & " / " & Fnc_ChangeByte(plngSizeDrive(l)) & " （前回比 " & strRate & "）</td></tr>")

                ' The current free space becomes the new "old" value that Sub_PutIni writes.
                pstrSizeDriveOld(l) = plngSizeDriveFree

            End If
        Next l

        Call Sub_WriteBuf("</tbody></table><BR>")

        Call Sub_WriteBuf("<table class=""type01""><tbody>")
        Call Sub_WriteBuf("<tr><th>フォルダ名</th><th>サイズ</th><th>グラフ</th><th>前回比</th></tr>")
        For l = 1 To MAX_FLD
            If plngSize(l) >= 0 Then
                If pdblBarSize1GB = 0 Then
                    ' The largest folder gets 300px. If the largest is 600MB, a 150MB folder gets
                    ' 75px.
                    lngBar = CLng(plngSize(l) / lngSizeMax * 300)
                Else
                    ' With barSize1gb set to 50, a folder of 2048000000 bytes gets 100px.
                    lngBar = CLng(plngSize(l) / 1024000000 * pdblBarSize1GB)
                End If
                strFSize = Fnc_ChangeByte(plngSize(l))
                strBar = plngSize(l).ToString("#,0")
                ' Growth gets an explicit "+", while shrinkage keeps the "-" from formatting. No
                ' change shows as "0".
                lngCnt = plngSize(l) - CLng(Val(pstrSizeOld(l)))
                If lngCnt > 0 Then
                    strRate = "+" & lngCnt.ToString("#,0")
                Else
                    strRate = lngCnt.ToString("#,0")
                End If
            ElseIf plngSize(l) = -1 Then
                ' A missing folder still gets a row, with no bar.
                strFSize = "フォルダ無し"
                lngBar = 0
                strBar = 0
                strRate = 0
            End If

            ' Unused slots (-2) produce no row.
            If plngSize(l) <> -2 Then
                Call Sub_WriteBuf("<tr><td>" & pstrName(l) & "</td><td align=""right"">" & strFSize & "</td><td><div style=""background-color: lightblue; width: " & lngBar & "px; font-size: 12px;"">" & strBar & "</div></td><td align=""right"">" & strRate & "</td></tr>")
            End If
        Next l
        Call Sub_WriteBuf("</tbody></table>")

        sw.Stop()
        ' The elapsed time is shown as hh:mm:ss.fff.
        strTime = "処理時間：" & sw.Elapsed.Hours.ToString("00") & ":" & sw.Elapsed.Minutes.ToString("00") & ":" & sw.Elapsed.Seconds.ToString("00") & "." & sw.Elapsed.Milliseconds.ToString("000")
        Call Sub_WriteBuf("<BR><BR>" & strTime)
        Call Sub_WriteBuf("<BR><BR><font size=""1"">" & C_PRGNAME & " Ver. " & C_VER & "</font>")

        ' HTMLフッタ書込み
        Call Sub_WriteFooter()

    End Sub


    Public Sub Sub_WriteHeader()

        Call Sub_WriteBuf("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"" > ")
        Call Sub_WriteBuf("<HTML><HEAD>")
        Call Sub_WriteBuf("<META http-equiv=""Content-Type"" content=""text/html; charset=shift-jis"">")
        Call Sub_WriteBuf("<META name=""GENERATOR"" content=""HTML Generator"">")
        Call Sub_WriteBuf("<META http-equiv=""Content-Style-Type"" content=""text/css"">")

        Call Sub_WriteBuf("<title>フォルダサイズ - " & pstrPC & "</title>")
        Call Sub_WriteBuf("<style>")
        Call Sub_WriteBuf("body,tr,td,th { font-size:12px; font-family: ""メイリオ"", ""ＭＳ Ｐゴシック""; }")
        Call Sub_WriteBuf("table.type01 {")
        Call Sub_WriteBuf("  border-collapse: separate;")
        Call Sub_WriteBuf("  border-spacing: 1px;")
        Call Sub_WriteBuf("  line-height: 1.5;")
        Call Sub_WriteBuf("}")
        Call Sub_WriteBuf("table.type01 th {")
        Call Sub_WriteBuf("  padding: 5px;")
        Call Sub_WriteBuf("  font-weight: bold;")
        Call Sub_WriteBuf("  vertical-align: top;")
        Call Sub_WriteBuf("  color: #fff;")
        Call Sub_WriteBuf("  background: #036;")
        Call Sub_WriteBuf("}")
        Call Sub_WriteBuf("table.type01 td {")
        Call Sub_WriteBuf("  padding: 5px;")
        Call Sub_WriteBuf("  vertical-align: top;")
        Call Sub_WriteBuf("  border-bottom: 1px solid #ccc;")
        Call Sub_WriteBuf("  background: #eee;")
        Call Sub_WriteBuf("}")
        Call Sub_WriteBuf("</style>")
        Call Sub_WriteBuf("</HEAD><BODY>")

    End Sub

    Public Sub Sub_WriteFooter()

        Call Sub_WriteBuf("</BODY></HTML>")

    End Sub

    ''' <summary>
    ''' Appends one line at the shared index. The buffer has slots 0 to 10000, and Sub_WriteFile
    ''' reads them back in order.
    ''' </summary>
    Sub Sub_WriteBuf(ByVal strBuf As String)

        pstrWriteBuf(plngWriteIdx) = strBuf
        plngWriteIdx += 1

    End Sub

    ''' <summary>
    ''' Scales by decimal multiples of 1024 and bolds the result. For example, 1536000 becomes
    ''' "&lt;B&gt;1.50MB&lt;/B&gt;" and 512 becomes "&lt;B&gt;512B&lt;/B&gt;".
    ''' </summary>
    Public Function Fnc_ChangeByte(ByVal lngSize As Long) As String

        Dim decTmp As Decimal
        Dim strByte As String

        strByte = ""

        If lngSize >= 1024000000000 Then
            decTmp = CDec(lngSize / 1024000000000)
            strByte = decTmp.ToString("0.00") & "TB"
        ElseIf lngSize >= 1024000000 Then
            decTmp = CDec(lngSize / 1024000000)
            strByte = decTmp.ToString("0.00") & "GB"
        ElseIf lngSize >= 1024000 Then
            decTmp = CDec(lngSize / 1024000)
            strByte = decTmp.ToString("0.00") & "MB"
        ElseIf lngSize >= 1024 Then
            decTmp = CDec(lngSize / 1024)
            strByte = decTmp.ToString("0.00") & "KB"
        Else
            strByte = lngSize.ToString("0") & "B"
        End If

        strByte = "<B>" & strByte & "</B>"

        Return strByte

    End Function

    Sub Sub_WriteFile()

        Dim strw As StreamWriter
        Dim idx As Long


        ' The file is overwritten rather than appended to, and it is encoded in Shift_JIS to match
        ' the charset meta tag. The previous report has already been moved away by this point when
        ' archiving is on.
        strw = New System.IO.StreamWriter(pstrOutFile, False, System.Text.Encoding.GetEncoding("shift_jis"))

        For idx = 0 To plngWriteIdx
            strw.WriteLine(pstrWriteBuf(idx))
        Next

        strw.Close()

    End Sub

End Class
