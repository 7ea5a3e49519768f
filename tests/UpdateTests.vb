Imports System.Text

''' <summary>
''' Update (実行), through the real window: the update folder with its lists and UpdateFiles, the
''' install folder, and the settings INI under %allusersprofile%.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private Const Completed As String = "アップデートが完了しました。"
    ''' <summary>
    ''' Kept so Dispose can restore the working directory that the constructor changes.
    ''' </summary>
    Private ReadOnly startFolder As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own root under the
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly root As String = NewFolder()
    Private ReadOnly updates As String = Path.Combine(root, "update")
    Private ReadOnly data As String = Path.Combine(root, "data", "UserData")
    ''' <summary>
    ''' Not ReadOnly because the too-long case lengthens it before PrepareInstall creates it.
    ''' </summary>
    Private install As String = Path.Combine(root, "install")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(updates, "UpdateFiles"))
        Dim settings = Path.Combine(root, "common", "Application Data", "DigiUserSoftData")
        Directory.CreateDirectory(settings)
        File.WriteAllText(Path.Combine(settings, "C1DigiUserSoft.ini"),
                          "[PathName]" & vbLf & "DataFolder = %UPDATE_TEST_DATA%\UserData" & vbLf)
        ' With allusersprofile at root\common, the INI written above sits where the window is
        ' expected to read it, and its DataFolder is expected to expand to root\data\UserData, the
        ' data field.
        Environment.SetEnvironmentVariable("allusersprofile", Path.Combine(root, "common"))
        Environment.SetEnvironmentVariable("UPDATE_TEST_DATA", Path.Combine(root, "data"))
        ' The tests expect the window to find the lists and UpdateFiles in the working directory.
        Directory.SetCurrentDirectory(updates)
        WriteUpdate("prog.dll", "new")
        WriteUpdate("ヘルプ.txt", "help")
        WriteUpdate("data.csv", "csv")
        ' The download line puts UpdateFiles\data.csv at data\UserData\Ins_File\data.csv, as the
        ' first test checks.
        WriteList("DownloadFilesList.txt", "\Ins_File\data.csv,\data.csv")
        WriteList("DeleteFilesList.txt", "\obsolete.dll")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restored before the delete, so the process no longer works inside root when root is
        ' removed.
        Directory.SetCurrentDirectory(startFolder)
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub Update_ReplacesCopiesAndBacksUp()
        PrepareInstall()
        ' absent.dll has no file in UpdateFiles and must be skipped without error, and ヘルプ.txt
        ' checks a non-ASCII name read from a Shift_JIS list.
        WriteList("InstallFilesList.txt", "\prog.dll,\prog.dll", "\absent.dll,\absent.dll", "\ヘルプ.txt,\ヘルプ.txt")

        Dim closed As Boolean
        Assert.Equal({Completed}, RunUpdate(install, closed))

        Assert.Equal("new", Read(install, "prog.dll"))
        ' The replaced file's old content becomes the backup, overwriting the earlier backup that
        ' held older.
        Assert.Equal("old", Read(install, "prog.dll.bak"))
        Assert.Equal("help", Read(install, "ヘルプ.txt"))
        Assert.False(File.Exists(Path.Combine(install, "absent.dll")))
        Assert.Equal("csv", Read(Path.Combine(data, "Ins_File"), "data.csv"))
        Assert.False(File.Exists(Path.Combine(install, "obsolete.dll")))
        Assert.Equal("obsolete", Read(install, "obsolete.dll.bak"))
        Assert.True(closed)
    End Sub

    <Theory>
    <InlineData("empty", "アップデートに失敗しました。")>
    <InlineData("absent", "指定したフォルダが存在しません。" & vbCrLf & "利用者ソフトをインストールしたフォルダを指定して下さい。")>
    <InlineData("no exe", "指定したフォルダに利用者ソフトが存在しません。" & vbCrLf & "利用者ソフトをインストールしたフォルダを指定して下さい。")>
    <InlineData("too long", "指定したパス名が長すぎます。")>
    Public Sub Update_ChecksTheFolderBeforeAnyChange(ByVal folderCase As String, ByVal message As String)
        ' Set before PrepareInstall so the files are created inside the over-long folder.
        If folderCase = "too long" Then install = Path.Combine(install, New String("x"c, 200))
        PrepareInstall()
        WriteList("InstallFilesList.txt", "\prog.dll,\prog.dll")
        Dim folder = install
        Select Case folderCase
            Case "empty" : folder = ""
            Case "absent" : folder = Path.Combine(install, "absent")
            Case "no exe" : File.Delete(Path.Combine(install, "DNMagicDigiUserSoft.exe"))
        End Select

        Dim closed As Boolean
        Assert.Equal({message}, RunUpdate(folder, closed))

        ' Nothing changed: the program file and its backup keep their contents, the data folder
        ' was never created and the window stayed open.
        Assert.Equal("old", Read(install, "prog.dll"))
        Assert.Equal("older", Read(install, "prog.dll.bak"))
        Assert.False(Directory.Exists(data))
        Assert.False(closed)
    End Sub

    <Fact>
    Public Sub Update_StopsAtAListLineWithoutAComma()
        PrepareInstall()
        WriteList("InstallFilesList.txt", "\prog.dll,\prog.dll", "\broken.dll", "\ヘルプ.txt,\ヘルプ.txt")

        Dim closed As Boolean
        Assert.Equal({"ファイルのアップデートに失敗しました。"}, RunUpdate(install, closed))

        ' The line before the broken one is already applied and stays, while the later lines, the
        ' download and the delete never run.
        Assert.Equal("new", Read(install, "prog.dll"))
        Assert.False(File.Exists(Path.Combine(install, "ヘルプ.txt")))
        Assert.False(Directory.Exists(data))
        Assert.Equal("obsolete", Read(install, "obsolete.dll"))
        Assert.False(closed)
    End Sub

    ' The install folder: the user program, an old program file with an older backup, and an
    ' obsolete file.
    Private Sub PrepareInstall()
        Directory.CreateDirectory(install)
        File.WriteAllText(Path.Combine(install, "DNMagicDigiUserSoft.exe"), "exe")
        File.WriteAllText(Path.Combine(install, "prog.dll"), "old")
        File.WriteAllText(Path.Combine(install, "prog.dll.bak"), "older")
        File.WriteAllText(Path.Combine(install, "obsolete.dll"), "obsolete")
    End Sub

    Private Sub WriteUpdate(ByVal name As String, ByVal content As String)
        File.WriteAllText(Path.Combine(updates, "UpdateFiles", name), content)
    End Sub

    Private Sub WriteList(ByVal name As String, ByVal ParamArray lines() As String)
        ' Shift_JIS keeps the Japanese file names in the lists in the encoding the window is
        ' expected to read.
        File.WriteAllLines(Path.Combine(updates, name), lines, Encoding.GetEncoding("Shift_JIS"))
    End Sub

    Private Shared Function Read(ByVal folder As String, ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    ' Types the folder into the box, clicks 実行 and returns the messages shown.
    Private Shared Function RunUpdate(ByVal folder As String, ByRef closed As Boolean) As List(Of String)
        Using form As New Main
            form.Show()
            form.txtRefer.Text = folder
            ' Assigned to the function name rather than returned, so the next line still runs
            ' inside the Using.
            RunUpdate = Click(form.cmdStart)
            ' Read before End Using disposes the form, so it is true only when the click's own
            ' code closed the window.
            closed = form.IsDisposed
        End Using
    End Function

End Class
