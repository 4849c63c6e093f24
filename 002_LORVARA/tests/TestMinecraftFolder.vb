Imports MeloongCore

Namespace LORVARA.Tests
''' <summary>
''' 测试用的 .minecraft：临时文件夹，设为 LaunchFolder；结束时恢复启动相关的设置并删除文件夹。
''' 用到它的测试类放在同一个 Collection 里，避免同时改这些设置。
''' </summary>
Friend NotInheritable Class TestMinecraftFolder
    Implements IDisposable

    ''' <summary>
    ''' The field initializer runs before the constructor body, so the folder already exists when it
    ''' becomes LaunchFolder.
    ''' </summary>
    Public ReadOnly Root As String = Directory.CreateTempSubdirectory("lorvara-mc-").FullName

    Public Sub New()
        Settings.Set("LaunchFolder", Root)
    End Sub

    ''' <summary>写入 versions/Name/Name.json。</summary>
    Public Sub WriteVersion(Name As String, Json As String)
        Directory.CreateDirectory(Path.Combine(Root, "versions", Name))
        File.WriteAllText(Path.Combine(Root, "versions", Name, Name & ".json"), Json)
    End Sub

    ''' <summary>写一个可执行的 sh 脚本，充当 java。</summary>
    Public Shared Function WriteScript(FilePath As String, Body As String) As String
        ' CRLF is turned into LF because sh would otherwise read the carriage returns as part of
        ' each command.
        File.WriteAllText(FilePath, "#!/bin/sh" & vbLf & Body.Replace(vbCrLf, vbLf) & vbLf)
        ' Only the owner gets read, write and execute; SetUnixFileMode is not supported on
        ' Windows.
        File.SetUnixFileMode(FilePath, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)
        Return FilePath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' These settings are cleared to empty strings rather than restored to earlier values, and
        ' LaunchFolder and LoginType go back to fixed defaults.
        For Each Key In {"LaunchInstance", "LaunchJavaPath", "LoginLegacyName"}
            Settings.Set(Key, "")
        Next
        Settings.Set("LaunchFolder", ".minecraft")
        Settings.Set("LoginType", McLoginType.Legacy)
        ' The recursive delete runs after the settings reset and removes everything the test wrote
        ' under Root.
        Directory.Delete(Root, True)
    End Sub

End Class
End Namespace
