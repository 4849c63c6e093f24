Namespace LORVARA.Tests
Public Class ModLauncherUpdateTests

    ' Job: 读出更新的版本号（可带 v 前缀与后缀，必须是 x.y.z）
    <Fact>
    Public Sub ParseLauncherVersion_AcceptsPrefixAndSuffix_RefusesTwoParts()
        ' The "v" prefix and "-beta.1" suffix are dropped; the result has four parts with revision
        ' 0.
        Assert.Equal(New Version(1, 2, 3, 0), ParseLauncherVersion("v1.2.3-beta.1"))
        ' Surrounding spaces are trimmed and "+build5" is ignored.
        Assert.Equal(New Version(10, 0, 7, 0), ParseLauncherVersion(" 10.0.7+build5 "))
        ' A two-part version gives Nothing rather than an exception.
        Assert.Null(ParseLauncherVersion("1.2"))
    End Sub

    ' Job: 用下载好的文件替换启动器主程序，旧文件留作 .bak
    <Fact>
    Public Sub ReplaceLauncherFile_ReplacesAndKeepsBackup_RefusesSamePathAndMissingFile()
        Dim Folder = Directory.CreateTempSubdirectory("lorvara-update-").FullName
        Try
            Dim OldFile = Path.Combine(Folder, "LORVARA.exe")
            Dim NewFile = Path.Combine(Folder, "LORVARA-new.exe")
            File.WriteAllText(OldFile, "old")
            File.WriteAllText(NewFile, "new")

            ' The old contents move to LORVARA.exe.bak and the downloaded file stays in place. No
            ' *.new file may be left in the folder afterwards.
            ReplaceLauncherFile(0, OldFile, NewFile)
            Assert.Equal("new", File.ReadAllText(OldFile))
            Assert.Equal("old", File.ReadAllText(OldFile & ".bak"))
            Assert.True(File.Exists(NewFile))
            Assert.Empty(Directory.GetFiles(Folder, "*.new"))

            ' Replacing a file with itself throws IOException, and a missing source throws
            ' FileNotFoundException.
            Assert.Throws(Of IOException)(Sub() ReplaceLauncherFile(0, OldFile, OldFile))
            Assert.Throws(Of FileNotFoundException)(Sub() ReplaceLauncherFile(0, OldFile, Path.Combine(Folder, "missing.exe")))
        Finally
            ' The recursive delete also removes the .bak file made above.
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
End Namespace
