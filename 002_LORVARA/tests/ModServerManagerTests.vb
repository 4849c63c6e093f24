Imports System.Collections.Concurrent
Imports System.Threading

Namespace LORVARA.Tests
Public Class ModServerManagerTests

    ' Job: 服务器管理：新建实例（配置文件、保存），用 Java 启动服务端，发送命令、读日志、停止
    <Fact>
    Public Sub ServerManager_CreateStartSendStop()
        Dim Folder = Directory.CreateTempSubdirectory("lorvara-server-").FullName
        ' The script prints the ready line, then echoes each stdin line as "got …"; on "stop" it
        ' writes the stopped file and exits.
        Dim Java = TestMinecraftFolder.WriteScript(Path.Combine(Folder, "java"),
            "echo 'Done! For help, type ""help""'" & vbLf &
            "while read line; do echo ""got $line""; [ ""$line"" = stop ] && echo ""$line"" > stopped && exit 0; done")
        File.WriteAllText(Path.Combine(Folder, "server.jar"), "")
        Dim Inst As New ServerInstance With {.Id = NewId(), .Name = "测试服", .Folder = Folder, .Port = 25599, .JavaPath = Java}
        Dim Lines As New ConcurrentQueue(Of String)
        ' The handler is kept in a variable so the same delegate can be removed from the shared
        ' event in Finally.
        Dim Handler As LogLineReceivedEventHandler = Sub(Line) Lines.Enqueue(Line)
        AddHandler LogLineReceived, Handler
        ' The existing instances are saved so Finally can write them back unchanged.
        Dim Saved = LoadInstances()
        Try
            SaveInstances(Saved.Append(Inst).ToList())
            Assert.Contains(LoadInstances(), Function(I) I.Id = Inst.Id AndAlso I.Folder = Folder AndAlso I.Port = 25599 AndAlso I.JavaPath = Java)

            Assert.True(StartServer(Inst))
            Assert.Same(Inst, RunningInstance)
            ' A second start while the server is running returns False.
            Assert.False(StartServer(Inst))
            ' Starting writes the port into server.properties and accepts the EULA in eula.txt.
            Assert.Contains("server-port=25599", File.ReadAllText(Path.Combine(Folder, "server.properties")))
            Assert.Contains("eula=true", File.ReadAllText(Path.Combine(Folder, "eula.txt")))
            Assert.True(SpinWait.SpinUntil(Function() Lines.Contains("Done! For help, type ""help"""), 5000))

            SendCommand("say hello")
            Assert.True(SpinWait.SpinUntil(Function() Lines.Contains("got say hello"), 5000))
            ' Sent commands also appear in the log, prefixed with "> ".
            Assert.Contains("> say hello", Lines)

            StopServer()
            Assert.False(IsServerRunning())
            Assert.Null(RunningInstance)
            ' 停止时发送了 stop（输出里的最后一行可能在进程退出后才到，不以它为准）
            Assert.Equal("stop", File.ReadAllText(Path.Combine(Folder, "stopped")).Trim())
        Finally
            RemoveHandler LogLineReceived, Handler
            ' StopServer is called again here even after a normal stop, so the test expects that
            ' call not to fail.
            StopServer()
            SaveInstances(Saved)
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
End Namespace
