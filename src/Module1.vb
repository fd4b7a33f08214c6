' Holds the ini section names, the fixed limits, the Windows ini API declarations and all state
' shared with Form1. Form1 fills this state from the ini, from the folder scan and from drive
' queries, then reads it back to build and save the report. GetDirectorySize adds up file lengths
' by recursing through subfolders.
Imports System.Text
Imports System.IO

Module Module1

    Public Const C_INI As String = "FolderSize.ini"   ' iniファイル名
    Public Const C_PRGNAME As String = "フォルダサイズ取得"
    Public Const C_VER As String = "2.0"   ' バージョン

    Public Const C_CMN As String = "common"   ' セクション
    Public Const C_DRV As String = "drive"
    Public Const C_FLD As String = "folder"
    Public Const C_RLT As String = "result"
    Public Const MAX_DRV As Long = 5
    Public Const MAX_FLD As Long = 20

    ' Windows API定義
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Auto chooses the ANSI or Unicode entry point to match the string marshalling. The value is
    ''' returned through the StringBuilder passed in.
    ''' </summary>
    Declare Auto Function GetPrivateProfileString Lib "KERNEL32.DLL" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Declare Auto Function GetPrivateProfileInt Lib "KERNEL32.DLL" Alias "GetPrivateProfileInt" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' One buffer is reused by every read in Sub_GetIni, so each value is copied out with ToString
    ''' before the next call overwrites it.
    ''' </summary>
    Public strBuffer As System.Text.StringBuilder = New StringBuilder

    ' 変数定義
    Public pstrIniFull As String
    Public pstrOutFile As String
    ''' <summary>
    ''' Index 0 is not used; loops run from 1 to MAX_DRV or MAX_FLD.
    ''' </summary>
    Public pstrDrive(MAX_DRV) As String
    ''' <summary>
    ''' The previous values stay as text because they go straight to and from the ini. Val and CDbl
    ''' turn them into numbers where they are compared.
    ''' </summary>
    Public pstrSizeDriveOld(MAX_DRV) As String
    Public pstrName(MAX_FLD) As String
    Public pstrFolder(MAX_FLD) As String
    Public pstrSizeOld(MAX_FLD) As String
    Public pstrPC As String
    Public plngDriveBarMax As Long
    Public pdblBarSize1GB As Double
    Public pstrOldDate As String
    Public pstrNewDate As String

    ''' <summary>
    ''' A folder entry holds its byte count, -1 for a folder that does not exist, or -2 for a slot
    ''' left unconfigured.
    ''' </summary>
    Public plngSize(100) As Long
    Public plngSizeDrive(100) As Long
    ''' <summary>
    ''' Filled by Sub_GetDriveSize for the drive being processed, and overwritten for each drive.
    ''' </summary>
    Public plngSizeDriveBuf As Long
    Public plngSizeDriveFree As Long

    ''' <summary>
    ''' HTML lines gathered by Sub_WriteBuf. plngWriteIdx is the next free slot.
    ''' </summary>
    Public pstrWriteBuf(10000) As String
    Public plngWriteIdx As Long

    ' 前回情報ファイル
    Public pshtPast As Short
    Public pstrOldFile As String

    Public sw As New System.Diagnostics.Stopwatch()


    ''' <summary>
    ''' Returns -1 if the folder does not exist. Otherwise it returns the total of all file lengths
    ''' under the folder, found by recursing into each subfolder.
    ''' </summary>
    Public Function GetDirectorySize(ByVal FolderName As String) As Long

        Dim lngLen As Long
        Dim dirTarget As System.IO.DirectoryInfo
        Dim fileInfos As System.IO.FileInfo
        Dim dirInfos As System.IO.DirectoryInfo


        dirTarget = New System.IO.DirectoryInfo(FolderName)

        Try
            If (dirTarget.Exists = False) Then
                Return -1
            End If

            For Each fileInfos In dirTarget.GetFiles
                lngLen += fileInfos.Length
            Next

            For Each dirInfos In dirTarget.GetDirectories
                lngLen += GetDirectorySize(dirInfos.FullName)
            Next
        Catch ex As UnauthorizedAccessException
            'ここではエラーを無視する
        End Try

        GetDirectorySize = lngLen

    End Function

    '起動中のＥＸＥファイルが存在するディレクトリを返す
    Public Function GetAppPath() As String

        ' The ini file is looked for in this directory, next to the executable.
        Return System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location)

    End Function

End Module
