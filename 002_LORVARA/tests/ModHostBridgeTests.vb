Imports LORVARA.Core.Mcp
Imports MeloongCore

Namespace LORVARA.Tests
''' <summary>
''' xUnit runs tests of one collection one at a time, and this test changes the LaunchInstance
''' setting.
''' </summary>
<Collection("LaunchFolder")>
Public Class ModHostBridgeTests

    ' Job: 启动时接上 MCP 的宿主接口：实例列表、选中的实例与 LocateInstance 给出 MCP 工具读取的版本、加载器与游戏文件夹
    <Fact>
    Public Sub HostBridge_LocatesInstanceForMcpTools()
        Using Mc As New TestMinecraftFolder
            ' A vanilla 1.20.1 version, and a fabric version that inherits from it and whose only
            ' library is fabric-loader 0.15.0.
            Mc.WriteVersion("1.20.1", "{""id"":""1.20.1"",""mainClass"":""m"",""libraries"":[]}")
            Mc.WriteVersion("fabric", "{""id"":""fabric"",""inheritsFrom"":""1.20.1"",""libraries"":[{""name"":""net.fabricmc:fabric-loader:0.15.0""}]}")
            ' Only fabric gets a mods folder. The test expects fabric's game folder to be its own
            ' version folder, while 1.20.1 keeps the root.
            Directory.CreateDirectory(Path.Combine(Mc.Root, "versions", "fabric", "mods"))
            Settings.Set("LaunchInstance", "fabric")
            ' The bridge delegates are read only after HostBridgeSet has run.
            HostBridgeSet()

            Assert.Equal(New String() {"1.20.1", "fabric"}, McpHostBridge.ListInstances.Invoke())
            ' An empty name resolves to the instance chosen by LaunchInstance.
            Assert.Equal("fabric", McpHostBridge.ResolveInstanceName(""))
            Dim Location = McpHostBridge.LocateInstance.Invoke("fabric")
            ' The Minecraft version comes from inheritsFrom, and the loader name and version from
            ' the fabric-loader library coordinate.
            Assert.Equal(("1.20.1", "Fabric", "0.15.0"), (Location.McVersion, Location.Loader, Location.LoaderVersion))
            Assert.Equal(Path.Combine(Mc.Root, "versions", "fabric") & Path.DirectorySeparatorChar, Location.GameRoot)
            Assert.Equal(Mc.Root & Path.DirectorySeparatorChar, McpHostBridge.LocateInstance.Invoke("1.20.1").GameRoot)
            Assert.Null(McpHostBridge.LocateInstance.Invoke("missing"))
        End Using
    End Sub

End Class
End Namespace
