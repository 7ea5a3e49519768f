' Updates an installed application from files placed beside this updater. On load, the form fills
' the target folder from a machine-wide installer registry value, or from a Program Files
' fallback. The Start handler checks that folder and the executable in it. It then copies the
' files from InstallFilesList.txt into it and reads the data folder from an INI file under the
' all-users profile. Next it copies the files from DownloadFilesList.txt into that data folder,
' and finally renames the files from DeleteFilesList.txt to .bak. Each step returns OK or an error
' code, and the first non-OK code stops the run.
Option Explicit On
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports System.Environment

Public Class Main
    '***共通関数部***
    Public Declare Function GetPrivateProfileInt Lib "Kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Int32, ByVal lpFileName As String) As Int32
    Public Declare Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Public Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

#Region "構造体宣言"
    ''' <summary>
    ''' One INI lookup; fncIniFileGet reads it according to intIniFlag and stores the result back
    ''' into strGetValue or intGetValue.
    ''' </summary>
    Private Structure INIFILE_TABLE                               'INIﾌｧｲﾙ取得用テ－ブル定義
        Dim strSection As String '取得するINIﾌｧｲﾙのセクション名
        Dim strKey As String     '取得するINIﾌｧｲﾙのキー名
        Dim strDefault As String '取得するINIﾌｧｲﾙのデフォルト値
        Dim intDefault As Integer
        Dim intIniFlag As Integer '文字列=0,数値=1
        Dim strGetValue As String
        Dim intGetValue As Integer
        Public Sub New(ByVal strWork1 As String, ByVal strWork2 As String, _
                       ByVal strWork3 As String, ByVal intWork1 As Integer, ByVal intWork2 As Integer)
            strSection = strWork1
            strKey = strWork2
            strDefault = strWork3
            intDefault = intWork1
            intIniFlag = intWork2
        End Sub
    End Structure
    Private Structure VERSION_TABLE                               'プログラムバージョン情報
        Dim iMajor As Integer
        Dim iMinor As Integer
        Dim iBuild As Integer
        Public Sub New(ByVal intWork1 As Integer, ByVal intWork2 As Integer, ByVal intWork3 As Integer)
            iMajor = intWork1
            iMinor = intWork2
            iBuild = intWork3
        End Sub
    End Structure
#End Region

    ''' <summary>
    ''' The three list file names are relative, so they resolve against the process working
    ''' directory, the same folder captured in strCurrentFolder.
    ''' </summary>
    Private Const strInstallFilesList As String = "InstallFilesList.txt"
    Private Const strDownloadFilesList As String = "DownloadFilesList.txt"
    Private Const strDeleteFilesList As String = "DeleteFilesList.txt"
    ''' <summary>
    ''' Appended to strCurrentFolder to form the source root that the second field of each install
    ''' or download list line is appended to.
    ''' </summary>
    Private Const strUpdateFilePath As String = "\UpdateFiles"
    ''' <summary>
    ''' Upper limit on the length of a selected or typed install path, and also the buffer size for
    ''' INI string reads; longer INI values come back truncated.
    ''' </summary>
    Private Const PathMaxSize As Integer = 190

    '****エラーコード****
    Private Const OK As Integer = 0
    ''' <summary>
    ''' Each helper presets its own code before working, so an exception inside it returns that code
    ''' instead of OK.
    ''' </summary>
    Private Const IniFIleGetErr As Integer = 11
    Private Const CopyFilesErr As Integer = 12
    Private Const DeleteFilesErr As Integer = 13

    Dim strCurrentFolder As String
    ''' <summary>
    ''' Only entry 0 (DataFolder) is used after reading, as the destination root for the download
    ''' list and the Ins_File folder.
    ''' </summary>
    Dim tbIniFile() As INIFILE_TABLE = { _
    New INIFILE_TABLE("PathName", "DataFolder", "C:\利用者ソフト", 0, 0), _
    New INIFILE_TABLE("PathName", "FilePath", "C:\利用者ソフト", 0, 0) _
    }

    Private Sub FormLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim regKey As RegistryKey
        Dim valList() As String
        Try

            '開いているお目的のフォルダの絶対パスを取得
            strCurrentFolder = Directory.GetCurrentDirectory
            'レジストリキーを開く
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Components\9BC1E46D3A47A7244B7670A3615AD4CB")
            '値の名前をすべて取得する
            valList = regKey.GetValueNames()
            ' Takes the first value under the key, which holds the executable's full path; the
            ' next line strips the file name to leave its folder.
            txtRefer.Text = regKey.GetValue(valList(0))

            txtRefer.Text = Replace(txtRefer.Text, "\DNMagicDigiUserSoft.exe", "")
            '開いたレジストリキーを閉じる
            regKey.Close()

            Me.Text = Me.Text & " Ver:" & Me.ProductVersion

        Catch ex As NullReferenceException
            ' OpenSubKey returns Nothing when the key is absent, so GetValueNames throws
            ' NullReferenceException and the Program Files default is used. Any other exception is
            ' swallowed, leaving the text box and title as they were.
            txtRefer.Text = Environ("ProgramFiles") & "\DNMagicDigiUserSoft"
        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdRefer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefer.Click

        If DialogInstallFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Over-long selections are rejected here so that cmdStart_Click's own length check is
            ' not the only guard.
            If (DialogInstallFolder.SelectedPath.Length > PathMaxSize) Then
                MsgBox("指定したパス名が長すぎます。", MsgBoxStyle.Critical)
            Else
                Me.txtRefer.Text = DialogInstallFolder.SelectedPath

            End If

        End If

    End Sub

    Private Sub cmdEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEnd.Click

        Me.Close()

    End Sub

    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click

        Try
            Dim ret As Integer
            Dim strDirPath As String
            Dim strInstPath As String
            Dim strFileName As String
            ' Checked again because the text box can also be typed into directly.
            If (Me.txtRefer.TextLength > PathMaxSize) Then
                MsgBox("指定したパス名が長すぎます。", MsgBoxStyle.Critical)
                Exit Sub
            End If
            strDirPath = Me.txtRefer.Text
            ' Drops one trailing backslash, e.g. "C:\App\" becomes "C:\App", because list entries
            ' are appended directly to this folder.
            If InStrRev(strDirPath, "\") = Len(strDirPath) Then
                strDirPath = strDirPath.Remove(strDirPath.Length - 1, 1)
            End If

            If Not (Directory.Exists(strDirPath)) Then
                MsgBox("指定したフォルダが存在しません。" & vbCrLf _
                       & "利用者ソフトをインストールしたフォルダを指定して下さい。", MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' The folder must contain the executable itself, not just exist, before any file is
            ' replaced.
            strInstPath = strDirPath & "\DNMagicDigiUserSoft.exe"

            If Not (File.Exists(strInstPath)) Then
                MsgBox("指定したフォルダに利用者ソフトが存在しません。" & vbCrLf _
                       & "利用者ソフトをインストールしたフォルダを指定して下さい。", MsgBoxStyle.Critical)
                Exit Sub
            End If

            Dim VersionTable As VERSION_TABLE

            VersionTable.iMajor = FileVersionInfo.GetVersionInfo(strInstPath).ProductMajorPart
            VersionTable.iMinor = FileVersionInfo.GetVersionInfo(strInstPath).ProductMinorPart
            VersionTable.iBuild = FileVersionInfo.GetVersionInfo(strInstPath).ProductBuildPart

            ' Order matters: program files are updated first, then the INI is read for the data
            ' folder, then data files are copied, then obsolete files are renamed. A helper that
            ' fails has already shown its own message, so the handler just exits.
            ret = fncCopyFiles(strDirPath, strInstallFilesList)
            If (ret <> OK) Then
                Exit Sub
            End If

            ret = fncIniFileGet()
            If (ret <> OK) Then
                Exit Sub
            End If

            ' Ensures the Ins_File subfolder exists under the data folder before data files are
            ' copied there.
            strFileName = tbIniFile(0).strGetValue & "\Ins_File"
            If Not (Directory.Exists(strFileName)) Then
                'ファルダの作成
                Directory.CreateDirectory(strFileName)
            End If

            ret = fncCopyFiles(tbIniFile(0).strGetValue, strDownloadFilesList)
            If (ret <> OK) Then
                Exit Sub
            End If

            ret = fncDeleteFiles(strDirPath)
            If (ret <> OK) Then
                Exit Sub
            End If

            '***正常処理終了***
            MsgBox("アップデートが完了しました。", MsgBoxStyle.Information)
            ' Closes only after every step returned OK; exceptions outside the helpers land in the
            ' generic failure message below.
            Me.Close()
        Catch ex As Exception
            '***異常処理終了***
            MsgBox("アップデートに失敗しました。", MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Copies each listed file from the UpdateFiles folder into strProgFolderPath, backing up any
    ''' existing target as .bak. Each list line is "target,source", and both parts are appended
    ''' without a separator. For example, folder C:\App with line "\x.dll,\x.dll" copies
    ''' &lt;current&gt;\UpdateFiles\x.dll to C:\App\x.dll.
    ''' </summary>
    Private Function fncCopyFiles(ByVal strProgFolderPath As String, ByVal strInstallFilesText As String) As Integer
        Dim ret As Integer
        Dim i As Integer
        Dim strCommaSplit() As String
        Dim UpdateFilesList() As String
        Dim strFullPath As String
        Dim strInstPath As String

        Try

            ret = CopyFilesErr

            ' List files are read as Shift_JIS so Japanese file names decode correctly.
            UpdateFilesList = System.IO.File.ReadAllLines(strInstallFilesText, Encoding.GetEncoding("Shift_JIS"))
            For i = 0 To UpdateFilesList.Length - 1
                strCommaSplit = Strings.Split(UpdateFilesList(i), ",")
                strInstPath = strProgFolderPath & strCommaSplit(0)
                strFullPath = strCurrentFolder & strUpdateFilePath & strCommaSplit(1)

                '元ファイルがない場合は、次の行へ
                If (File.Exists(strFullPath) = False) Then
                    ' A missing source file is skipped silently, so lists may name files that a
                    ' given update package does not ship.
                    Continue For
                Else
                    '元ファイルがあるなら、コピー先にファイルがあるか
                    If (File.Exists(strInstPath) = True) Then
                        '以前の「プログラムバックアップファイル(*.bak)」があるか確認して、あれば、元の(.bak)ファイルを削除する
                        If (File.Exists(strInstPath & ".bak") = True) Then
                            ' File.Move throws if the destination exists, so an older .bak must be
                            ' removed before the current file is renamed.
                            File.Delete(strInstPath & ".bak")
                        End If
                        'アプリケーションフォルド配下の古いファイルをバックアップする
                        File.Move(strInstPath, strInstPath & ".bak")
                    End If
                    'アプリケーションファイルのコピー処理
                    File.Copy(strFullPath, strInstPath)
                End If
            Next
            ' Reached only when every line was processed; a failure partway leaves earlier files
            ' already replaced and their .bak copies in place.
            ret = OK
            fncCopyFiles = ret

        Catch ex As Exception
            MsgBox("ファイルのアップデートに失敗しました。", MsgBoxStyle.Critical)
            fncCopyFiles = ret
        End Try
    End Function

    ''' <summary>
    ''' Handles files that the update retires. Rather than deleting them, it renames each listed
    ''' file under the program folder to .bak, replacing any earlier .bak. Only the first comma
    ''' field of each line is used.
    ''' </summary>
    Private Function fncDeleteFiles(ByVal strProgFolderPath As String) As Integer
        Dim ret As Integer
        Dim i As Integer
        Dim strCommaSplit() As String
        Dim DeleteFilesList() As String
        Dim strInstPath As String

        Try
            ret = DeleteFilesErr

            DeleteFilesList = System.IO.File.ReadAllLines(strDeleteFilesList, Encoding.GetEncoding("Shift_JIS"))
            For i = 0 To DeleteFilesList.Length - 1
                strCommaSplit = Strings.Split(DeleteFilesList(i), ",")

                '現在の実行モードが管理者権限でないなら、
                If Not (IsUserAnAdmin) Then
                    Continue For
                Else
                    strInstPath = strProgFolderPath & strCommaSplit(0)
                End If

                ' Listed files that are already absent are ignored.
                If (File.Exists(strInstPath) = False) Then
                    Continue For
                Else
                    '以前の「プログラムバックアップファイル(*.bak)」があるか確認して、あれば、元の(.bak)ファイルを削除する
                    If (File.Exists(strInstPath & ".bak") = True) Then
                        File.Delete(strInstPath & ".bak")
                    End If
                    'アプリケーションフォルド配下の古いファイルをバックアップする
                    File.Move(strInstPath, strInstPath & ".bak")
                End If
            Next
            ret = OK
            fncDeleteFiles = ret

        Catch ex As Exception
            MsgBox("ファイルの削除に失敗しました。", MsgBoxStyle.Critical)
            fncDeleteFiles = ret
        End Try
    End Function

    Public Declare Function IsUserAnAdmin Lib "shell32.dll" () As Boolean

    ''' <summary>
    ''' Reads every tbIniFile entry from the shared INI file into the table. For string entries it
    ''' then expands the first %VAR% pair found in the value. It returns OK, or IniFIleGetErr after
    ''' showing a message.
    ''' </summary>
    Private Function fncIniFileGet() As Integer
        Dim ret As Integer
        Dim i, FromIntPos, ToIntPos As Integer
        Dim NewStrValue As String
        Dim OldStrValue As String
        Dim strBuff As New StringBuilder(PathMaxSize)
        Dim strIniFolder As String
        Dim strPath As String

        '共通フォルダ内絶対パスを取得
        strIniFolder = ExpandEnvironmentVariables("%allusersprofile%") & "\Application Data\DigiUserSoftData"

        ' Missing keys or a missing file fall back to each entry's default value through the API
        ' itself, not through an exception.
        strPath = strIniFolder & "\C1DigiUserSoft.ini"

        ret = IniFIleGetErr
        Try
            For i = 0 To tbIniFile.Length - 1
                If (tbIniFile(i).intIniFlag = 0) Then
                    'INIファイルから文字列情報を取得する
                    GetPrivateProfileString(tbIniFile(i).strSection, tbIniFile(i).strKey, tbIniFile(i).strDefault, strBuff, PathMaxSize, strPath)
                    tbIniFile(i).strGetValue = strBuff.ToString

                    ' InStr is 1-based. For "%APPDATA%\Data", FromIntPos is 1 and ToIntPos is 9,
                    ' so Substring(0, 9) yields "%APPDATA%", which is expanded and replaced. Any
                    ' later %...% pairs stay as written.
                    FromIntPos = InStr(tbIniFile(i).strGetValue, "%")
                    If (0 < FromIntPos) Then
                        ToIntPos = InStr(FromIntPos + 1, tbIniFile(i).strGetValue, "%")
                        If (0 < ToIntPos) Then
                            OldStrValue = tbIniFile(i).strGetValue.Substring(FromIntPos - 1, ToIntPos - FromIntPos + 1)
                            NewStrValue = ExpandEnvironmentVariables(OldStrValue)
                            tbIniFile(i).strGetValue = tbIniFile(i).strGetValue.Replace(OldStrValue, NewStrValue)
                        End If
                    End If

                ElseIf (tbIniFile(i).intIniFlag = 1) Then
                    'INIファイルから数値情報を取得する
                    tbIniFile(i).intGetValue = GetPrivateProfileInt(tbIniFile(i).strSection, tbIniFile(i).strKey, tbIniFile(i).intDefault, strPath)
                End If
            Next
            ' The table entries are modified in place, so callers read the values from tbIniFile
            ' after this returns OK.
            ret = OK
            fncIniFileGet = ret
        Catch ex As Exception
            MsgBox("設定ファイルの情報が正常に取得できません。" & vbCrLf & _
                   "手動でアップデートを行って下さい。", MsgBoxStyle.Critical)
            fncIniFileGet = ret
            Exit Function
        End Try

    End Function

End Class
