Imports System.Threading
Imports LORVARA.Core.Mcp
Imports MeloongCore

Namespace LORVARA.Tests
''' <summary>
''' Sharing the LaunchFolder collection keeps xUnit from running this class in parallel with other
''' classes that point LaunchFolder and the launch settings elsewhere.
''' </summary>
<Collection("LaunchFolder")>
Public Class ModLaunchTests

    ' Job: 启动游戏：由版本 JSON（含 inheritsFrom）拼出 Java 命令并运行，启动前后同步服务器列表，运行中不再启动第二次；
    ' MCP 启动没选中的实例时，同步的是这个实例的 servers.dat；启动页选了基岩版一项时 IsBedrockSelected，没有 Java 版实例
    <Fact>
    Public Sub LaunchStart_RunsJavaFromVersionJson_SyncsAroundGame()
        Using Mc As New TestMinecraftFolder
            ' The natives library is allowed only for an OS named "none", so the test expects it
            ' to be left off the classpath. The "--demo" value is gated on the is_demo_user
            ' feature and must not appear among the game arguments.
            Mc.WriteVersion("1.20.1", "{""id"":""1.20.1"",""mainClass"":""net.minecraft.client.main.Main"",""assetIndex"":{""id"":""5""}," &
                """libraries"":[{""name"":""com.mojang:brigadier:1.1.8"",""downloads"":{""artifact"":{""path"":""com/mojang/brigadier-1.1.8.jar""}}}," &
                "{""name"":""org.lwjgl:lwjgl:3.3.1:natives-x"",""rules"":[{""action"":""allow"",""os"":{""name"":""none""}}]}]," &
                """arguments"":{""jvm"":[""-cp"",""${classpath}""],""game"":[""--username"",""${auth_player_name}"",""--gameDir"",""${game_directory}""," &
                "{""rules"":[{""action"":""allow"",""features"":{""is_demo_user"":true}}],""value"":""--demo""}]}}")
            ' The empty client jar exists only so it can be placed last on the classpath; the
            ' assertion at 41 expects it after every library.
            File.WriteAllText(Path.Combine(Mc.Root, "versions", "1.20.1", "1.20.1.jar"), "")
            ' The child version keeps its own mainClass and adds its game arguments after the
            ' parent's. Its library has no downloads entry, so the expected path is built from the
            ' coordinates as net/fabricmc/fabric-loader/0.15.0/fabric-loader-0.15.0.jar.
            ' ${assets_index_name} must resolve to the parent's assetIndex id "5".
            Mc.WriteVersion("fabric", "{""id"":""fabric"",""inheritsFrom"":""1.20.1"",""mainClass"":""net.fabricmc.loader.impl.launch.knot.KnotClient""," &
                """libraries"":[{""name"":""net.fabricmc:fabric-loader:0.15.0""}],""arguments"":{""game"":[""--assetIndex"",""${assets_index_name}""]}}")
            ' The game directory is the version's own folder, and args.txt and seen.dat are read
            ' from there, so the script is expected to run with this folder as its working
            ' directory.
            Dim GameDir = Path.Combine(Mc.Root, "versions", "fabric")
            Directory.CreateDirectory(Path.Combine(GameDir, "mods"))
            Dim NextDat = Path.Combine(Mc.Root, "next.dat")
            ' Whatever is in next.dat is copied over servers.dat while the game runs, which acts
            ' as a server the player added in game.
            McServerSaveFile(NextDat, New List(Of String()) From {New String() {"游戏里加的", "play.example"}})
            McServerCentralAdd("中心", "[::1]:25571")
            Dim Expected = Path.Combine(Mc.Root, "expected.dat")
            ' Writing the central list through the same writer gives the exact bytes servers.dat
            ' should hold when the game starts.
            McServerSaveFile(Expected, McServerCentralLoad())
            Settings.Set("LaunchInstance", "fabric")
            Settings.Set("LoginType", McLoginType.Legacy)
            Settings.Set("LoginLegacyName", "Steve")
            ' The script appends one argument per line to args.txt, snapshots servers.dat as
            ' seen.dat, then overwrites servers.dat. The half-second sleep keeps it running when
            ' the second start call arrives.
            Settings.Set("LaunchJavaPath", TestMinecraftFolder.WriteScript(Path.Combine(Mc.Root, "java"),
                "printf '%s\n' ""$@"" >> args.txt" & vbLf & "cp servers.dat seen.dat" & vbLf & $"cp '{NextDat}' servers.dat" & vbLf & "sleep 0.5"))

            ' The bracketed IPv6 server is expected to become "--server ::1 --port 25571" with the
            ' brackets removed.
            McLaunchStart(New McLaunchOptions With {.Instance = McInstanceSelected, .ServerIp = "[::1]:25571"})
            ' args.txt is appended to with >>, so a second game run would add lines and break the
            ' exact match at 45; that is how the test shows this call does not launch again.
            McLaunchStart(New McLaunchOptions With {.Instance = McInstanceSelected})
            Assert.True(SpinWait.SpinUntil(Function() McLaunchLoader.State = LoadState.Waiting, 15000))

            ' Args(1) is the classpath value that follows "-cp"; the next assertion skips index 1
            ' and checks it separately.
            Dim Args = File.ReadAllLines(Path.Combine(GameDir, "args.txt"))
            Assert.Equal({
                Path.Combine(Mc.Root, "libraries", "com/mojang/brigadier-1.1.8.jar"),
                Path.Combine(Mc.Root, "libraries", "net/fabricmc/fabric-loader/0.15.0/fabric-loader-0.15.0.jar"),
                Path.Combine(Mc.Root, "versions", "1.20.1", "1.20.1.jar")}, Args(1).Split(Path.PathSeparator))
            Assert.Equal({"-cp", "net.fabricmc.loader.impl.launch.knot.KnotClient", "--username", "Steve", "--gameDir", GameDir,
                          "--assetIndex", "5", "--server", "::1", "--port", "25571"}, Args.Where(Function(A, I) I <> 1))
            ' seen.dat is servers.dat as the game found it, so the before-launch sync must have
            ' written exactly the central list.
            Assert.Equal(File.ReadAllBytes(Expected), File.ReadAllBytes(Path.Combine(GameDir, "seen.dat")))
            ' After exit, the central list is replaced by what the game left in servers.dat, so
            ' only play.example remains.
            Assert.Equal({"play.example"}, McServerCentralLoad().Select(Function(E) E(1)))
            Assert.Null(McLaunchLoader.GameProcess)

            ' The selected instance is now 1.20.1 while MCP launches fabric, so a matching
            ' seen.dat in fabric's folder shows the sync used the launched instance's servers.dat.
            Settings.Set("LaunchInstance", "1.20.1")
            McServerSaveFile(NextDat, New List(Of String()) From {New String() {"又加的", "more.example"}})
            McServerSaveFile(Expected, McServerCentralLoad())
            HostBridgeSet()
            McpHostBridge.LaunchGameAsync.Invoke("fabric", Array.Empty(Of String)()).Wait()
            Assert.True(SpinWait.SpinUntil(Function() McLaunchLoader.State = LoadState.Waiting, 15000))
            Assert.Equal(File.ReadAllBytes(Expected), File.ReadAllBytes(Path.Combine(GameDir, "seen.dat")))
            Assert.Equal({"more.example"}, McServerCentralLoad().Select(Function(E) E(1)))

            Settings.Set("LaunchInstance", BedrockTag)
            Assert.True(IsBedrockSelected)
            Assert.Null(McInstanceSelected)
        End Using
    End Sub

End Class
End Namespace
