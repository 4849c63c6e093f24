Namespace LORVARA.Tests
''' <summary>
''' Tests in the "Shared state" collection run one at a time, so this test's change to
''' XDG_CONFIG_HOME does not reach them.
''' </summary>
<Collection("Shared state")>
Public Class ModRemotePlayTests

    ' Job: 开启 cpolar 隧道，从它的输出读出公网地址；区域名不能拼入额外参数；不输出地址时按时失败；找不到 cpolar 时说明
    ' 替身是一个 sh 脚本，放在 ApplicationData（Linux 上即 XDG_CONFIG_HOME）下的 cpolar\cpolar.exe，只在 Linux 上运行
    <Fact>
    Public Sub StartCpolarTunnel_ReadsAddressFromOutput_ReportsMissingCpolar()
        ' The test returns early on Windows because the script needs sh and SetUnixFileMode.
        If OperatingSystem.IsWindows() Then Return
        Dim Folder = Directory.CreateTempSubdirectory("lorvara-cpolar-").FullName
        Dim OldConfig = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
            Dim Exe = Path.Combine(Folder, "cpolar", "cpolar.exe")
            Directory.CreateDirectory(Path.GetDirectoryName(Exe))
            ' $0 is the script's own path, so the arguments land in cpolar.exe.args. The exec
            ' sleep keeps the process alive after it prints the address line.
            File.WriteAllText(Exe, "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" > ""$0.args""" & vbLf &
                              "echo 'Tunnel Status   online'" & vbLf & "echo 'Address: tcp://demo.tcp.cpolar.test:20000'" & vbLf & "exec sleep 30" & vbLf)
            File.SetUnixFileMode(Exe, UnixFileMode.UserRead Or UnixFileMode.UserWrite Or UnixFileMode.UserExecute)

            ' The region "cn -authtoken=x" is expected to reach cpolar as "-region=cn-authtokenx",
            ' with the space and "=" removed, so it cannot add a separate argument.
            Dim Result = ModRemotePlay.StartCpolarTunnel(47989, "cn -authtoken=x")
            Assert.Equal((True, "tcp://demo.tcp.cpolar.test:20000"), (Result.Success, Result.Address))
            Assert.True(ModRemotePlay.IsCpolarTunnelRunning())
            Assert.Equal({"tcp", "-region=cn-authtokenx", "47989"}, File.ReadAllLines(Exe & ".args"))
            ModRemotePlay.StopCpolarTunnel()
            Assert.False(ModRemotePlay.IsCpolarTunnelRunning())

            ' cpolar 一直不输出时，15 秒后报失败，而不是等到它退出
            File.WriteAllText(Exe, "#!/bin/sh" & vbLf & "exec sleep 40" & vbLf)
            Dim Watch = Diagnostics.Stopwatch.StartNew()
            Result = ModRemotePlay.StartCpolarTunnel(47989, "cn")
            Assert.False(Result.Success)
            ' The window from 14 to 25 seconds allows for the 15-second timeout plus overhead and
            ' stays well below the script's 40-second sleep.
            Assert.InRange(Watch.Elapsed.TotalSeconds, 14, 25)

            File.Delete(Exe)
            Result = ModRemotePlay.StartCpolarTunnel(47989, "cn")
            Assert.False(Result.Success)
            ' Once the executable is gone, the message is expected to begin with 未找到 cpolar.
            Assert.StartsWith("未找到 cpolar", Result.Message)
        Finally
            ' The Finally block stops any tunnel still tracked, then restores the variable and
            ' removes the folder.
            ModRemotePlay.StopCpolarTunnel()
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", OldConfig)
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
End Namespace
