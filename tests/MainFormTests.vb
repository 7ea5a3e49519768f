Imports Microsoft.Win32

''' <summary>Start, Browse and Cancel, through the real window.</summary>
Public Class MainFormTests

    ' The installed component's key that the window reads at start.
    Private Const ComponentKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Components\9BC1E46D3A47A7244B7670A3615AD4CB"

    ''' <summary>
    ''' The value's data is the program's path inside a fresh folder, and the box must show that
    ''' folder without the file name.
    ''' </summary>
    <Fact>
    Public Sub Start_FillsTheFolderFromTheRegistry()
        Dim install = NewFolder()
        Using key = Registry.LocalMachine.CreateSubKey(ComponentKey)
            key.SetValue("0A1B2C3D4E5F", install & "\DNMagicDigiUserSoft.exe")
        End Using
        Try
            Using form As New Main
                form.Show()
                Assert.Equal(install, form.txtRefer.Text)
                Assert.EndsWith(" Ver:" & form.ProductVersion, form.Text)
            End Using
        Finally
            ' The key tree is removed even when an assertion fails, since the fallback test needs
            ' the key to be absent.
            Registry.LocalMachine.DeleteSubKeyTree(ComponentKey)
        End Try
    End Sub

    <Fact>
    Public Sub Start_WithoutTheKey_ShowsTheProgramFilesFallback()
        Using form As New Main
            form.Show()
            ' Passes only on a machine where the component key does not exist.
            Assert.Equal(Environ("ProgramFiles") & "\DNMagicDigiUserSoft", form.txtRefer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Browse_PutsTheChosenFolderInTheBox()
        Dim chosen = NewFolder()
        Using form As New Main
            form.Show()
            ' The path is set before the click, and Click's timer accepts the folder dialog with
            ' its OK button, so the dialog returns this path and no message is expected.
            form.DialogInstallFolder.SelectedPath = chosen
            Assert.Empty(Click(form.cmdRefer))
            Assert.Equal(chosen, form.txtRefer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Browse_RefusesAPathOver190Characters()
        ' Temporary folder, random name, then 100 and 100 characters with separators: well over
        ' 190 characters.
        Dim chosen = Path.Combine(NewFolder(), New String("a"c, 100), New String("b"c, 100))
        Directory.CreateDirectory(chosen)
        Using form As New Main
            form.Show()
            Dim before = form.txtRefer.Text
            form.DialogInstallFolder.SelectedPath = chosen
            Assert.Equal({"指定したパス名が長すぎます。"}, Click(form.cmdRefer))
            ' The refused path must leave the box as it was.
            Assert.Equal(before, form.txtRefer.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheWindow()
        Using form As New Main
            form.Show()
            Click(form.cmdEnd)
            Assert.True(form.IsDisposed)
        End Using
    End Sub

End Class
