Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MeloongCore

Namespace LORVARA.Tests
''' <summary>
''' Both this class and the launch tests change LaunchFolder and LaunchInstance, so they share one
''' collection and never run at the same time.
''' </summary>
<Collection("LaunchFolder")>
Public Class ModServerListTests

    ''' <summary>
    ''' Element 1 of each entry is the address, so tests compare addresses without depending on
    ''' names or the other columns.
    ''' </summary>
    Private Shared Function Addresses(List As IEnumerable(Of String())) As String()
        Return List.Select(Function(E) E(1)).ToArray()
    End Function

    ' Job: 中心服务器列表的添加、读取与删除；带端口的 IPv6 地址保留方括号
    <Fact>
    Public Sub CentralList_AddLoadRemove_KeepsIpv6Port()
        Using Mc As New TestMinecraftFolder
            McServerCentralAdd("本地", "127.0.0.1:25570")
            McServerCentralAdd("", "[::1]:25571")
            ' Adding an address already in the list throws.
            Assert.Throws(Of Exception)(Sub() McServerCentralAdd("重复", "[::1]:25571"))
            Dim List = McServerCentralLoad()
            Assert.Equal({"127.0.0.1:25570", "[::1]:25571"}, Addresses(List))
            Assert.Equal("[::1]:25571", List(1)(0))
            Dim Host = "", Port = 0, HasPort = False
            ' The brackets are stripped from the host, and 25571 is split off as the port; HasPort
            ' is not checked here.
            McParseAddress(List(1)(1), Host, Port, HasPort)
            Assert.Equal(("::1", 25571), (Host, Port))

            McServerCentralRemove("[::1]:25571")
            Assert.Equal({"127.0.0.1:25570"}, Addresses(McServerCentralLoad()))
        End Using
    End Sub

    ' Job: 启动前后同步中心列表与实例的 servers.dat：首次导入一次，启动前覆盖，退出后收回
    <Fact>
    Public Sub CentralSync_ImportsOnce_OverwritesBefore_CollectsAfter()
        Using Mc As New TestMinecraftFolder
            Mc.WriteVersion("1.20.1", "{}")
            Settings.Set("LaunchInstance", "1.20.1")
            ' For this instance PathIndie is the launch folder itself, so servers.dat sits at the
            ' root, as 233 checks.
            Dim Dat = McInstanceSelected.PathIndie & "servers.dat"
            Assert.Equal(Path.Combine(Mc.Root, "servers.dat"), Dat)
            McServerCentralAdd("中心", "center.example:25566")
            ' The instance already lists the central address again, plus one address of its own.
            McServerSaveFile(Dat, New List(Of String()) From {New String() {"旧服", "old.example"}, New String() {"副本", "center.example:25566"}})

            ' The first sync imports old.example and skips the duplicate. Central entries come
            ' first, then the imported ones.
            McServerCentralSyncBefore()
            Dim Central = McServerCentralLoad()
            Assert.Equal({"center.example:25566", "old.example"}, Addresses(Central))
            ' Column 3 of an imported entry records the instance it came from, here "1.20.1".
            Assert.Equal("1.20.1", Central(1)(3))
            ' After the sync, servers.dat holds the merged central list.
            Assert.Equal({"center.example:25566", "old.example"}, McServerListScan().Select(Function(E) E.RawAddress))

            ' 游戏里删掉两个、加了一个
            McServerSaveFile(Dat, New List(Of String()) From {New String() {"新服", "new.example"}})
            McServerCentralSyncAfter()
            Assert.Equal({"new.example"}, Addresses(McServerCentralLoad()))

            ' 同步过的实例不再导入，只被覆盖
            McServerSaveFile(Dat, New List(Of String()) From {New String() {"又一个", "again.example"}})
            ' With the instance already synced, again.example is not imported, and servers.dat is
            ' overwritten back to new.example.
            McServerCentralSyncBefore()
            Assert.Equal({"new.example"}, Addresses(McServerCentralLoad()))
            Assert.Equal({"new.example"}, McServerListScan().Select(Function(E) E.RawAddress))
            McServerCentralSyncAfter()
        End Using
    End Sub

    ''' <summary>
    ''' Writes 7 bits per byte, low bits first, and sets the high bit when more bytes follow. For
    ''' example, 300 gives 300 And 127 = 44, then 300 &gt;&gt; 7 = 2, so the output is {172, 2}.
    ''' Only non-negative lengths are passed in.
    ''' </summary>
    Private Shared Function VarInt(Value As Integer) As Byte()
        Dim Bytes As New List(Of Byte)
        Do
            Dim B = Value And 127
            Value >>= 7
            Bytes.Add(CByte(If(Value = 0, B, B Or 128)))
        Loop While Value <> 0
        Return Bytes.ToArray()
    End Function

    ' Job: 探测服务器状态（人数、版本、带颜色的 MOTD、图标）；端口无人监听时为离线
    <Fact>
    Public Sub ServerPing_ReadsStatus_ClosedPortIsOffline()
        ' The description's red color and bold extra are expected to become the §c and §l codes in
        ' Motd.
        Dim Status = "{""version"":{""name"":""Paper 1.20.4"",""protocol"":765},""players"":{""max"":20,""online"":3}," &
                     """description"":{""text"":""你好"",""color"":""red"",""extra"":[{""text"":""世界"",""bold"":true}]}," &
                     """favicon"":""data:image/png;base64,iVBORw0KGgo=""}"
        ' Port 0 lets the OS choose a free port, which is read back on 275.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim Server = Task.Run(Sub()
                                  Using Client = Listener.AcceptTcpClient(), Stream = Client.GetStream()
                                      ' 握手包（长度 + 内容），再是两字节的状态请求
                                      Dim Request(Stream.ReadByte() + 1) As Byte
                                      Stream.ReadExactly(Request)
                                      Dim Json = Encoding.UTF8.GetBytes(Status)
                                      ' The response body is packet id 0, then the JSON's VarInt
                                      ' length and the JSON itself; the whole body is prefixed
                                      ' with its own VarInt length.
                                      Dim Body = New Byte() {0}.Concat(VarInt(Json.Length)).Concat(Json).ToArray()
                                      Stream.Write(VarInt(Body.Length).Concat(Body).ToArray())
                                  End Using
                              End Sub)
        Dim Entry As New McServerEntry With {.Host = "127.0.0.1", .Port = Port, .HasPort = True}
        Try
            McServerPing(Entry)
            ' The wait lets the server task finish writing before the listener is stopped.
            Server.Wait(5000)
        Finally
            ' After the listener stops, nothing accepts on the port, so the second ping on the
            ' same port must report it offline.
            Listener.Stop()
        End Try
        ' ErrorMessage is passed as the failure text, so a failed ping shows its reason.
        Assert.True(Entry.Online, Entry.ErrorMessage)
        Assert.Equal((3, 20), (Entry.PlayersOnline, Entry.PlayersMax))
        Assert.Equal(("Paper 1.20.4", "Paper"), (Entry.VersionName, Entry.Brand))
        Assert.Equal("§c你好§l世界", Entry.Motd)
        Assert.Equal("iVBORw0KGgo=", Entry.Favicon)
        Assert.True(Entry.Latency >= 0)

        Dim Offline As New McServerEntry With {.Host = "127.0.0.1", .Port = Port, .HasPort = True}
        McServerPing(Offline)
        Assert.False(Offline.Online)
        Assert.Equal("端口无人监听", Offline.ErrorMessage)
    End Sub

End Class
End Namespace
