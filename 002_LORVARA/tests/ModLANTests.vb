Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace LORVARA.Tests
Public Class ModLANTests

    ' Job: 局域网发现：发到 4456 端口的发现消息列出设备，过期后移除；配对请求触发事件
    <Fact>
    Public Sub Datagram_ListsDevice_RaisesPairRequest()
        Dim Request As String = Nothing
        ' The handler flattens the four event arguments into one string so a single assertion can
        ' compare them.
        Dim Handler As ModLAN.PairRequestReceivedEventHandler = Sub(Ip, Name, Want, Code) Request = $"{Ip} {Name} {Want} {Code}"
        AddHandler ModLAN.PairRequestReceived, Handler
        Dim Changed = False
        Dim ChangedHandler As ModLAN.DevicesChangedEventHandler = Sub() Changed = True
        ' ModLAN is started before anything is sent; the retry loop covers the delay until port
        ' 4456 is bound.
        ModLAN.Start()
        Try
            Using Sender As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                ' 监听线程绑定端口前发出的包会丢失，所以重发直到收到
                Dim SendUntil = Sub(Json As String, Received As Func(Of Boolean))
                                    Dim Data = Encoding.UTF8.GetBytes(Json)
                                    ' Up to 100 tries 100 ms apart, about 10 s in all. The
                                    ' condition is checked before each send, so nothing more is
                                    ' sent once it holds.
                                    For i = 1 To 100
                                        If Received() Then Return
                                        Sender.Send(Data, Data.Length, "127.0.0.1", 4456)
                                        Thread.Sleep(100)
                                    Next
                                End Sub
                ' A discovery packet: t "d", u the device id, n the name, s the state and c the
                ' invite code. The device's Ip comes from the sender address, 127.0.0.1.
                SendUntil("{""t"":""d"",""u"":""peer-1"",""n"":""Steve"",""s"":2,""c"":""LORVARA6A-CODE""}",
                          Function() ModLAN.GetDevices().Any(Function(d) d.Uuid = "peer-1"))
                Dim Device = ModLAN.GetDevices().Single(Function(d) d.Uuid = "peer-1")
                Assert.Equal(("Steve", "127.0.0.1", 2, "LORVARA6A-CODE"), (Device.Name, Device.Ip, Device.State, Device.InviteCode))

                ' A pair request: t "r" with w and c, raised as (sender Ip, name, want, code).
                SendUntil("{""t"":""r"",""u"":""peer-1"",""n"":""Steve"",""w"":""join"",""c"":""ACK""}", Function() Request IsNot Nothing)
                Assert.Equal("127.0.0.1 Steve join ACK", Request)

                ' 对方离开后不再有发现包：过期的设备仍要移除并通知界面
                AddHandler ModLAN.DevicesChanged, ChangedHandler
                ' DevicesChanged is subscribed only after discovery, so Changed can turn True only
                ' through expiry. LastSeen is moved 20 s back on the object GetDevices returned.
                Device.LastSeen = Date.Now.AddSeconds(-20)
                ' Polls for up to 50 × 100 ms, about 5 s, for ModLAN to drop the stale device.
                For i = 1 To 50
                    If Not ModLAN.GetDevices().Any(Function(d) d.Uuid = "peer-1") Then Exit For
                    Thread.Sleep(100)
                Next
                Assert.Equal((False, True), (ModLAN.GetDevices().Any(Function(d) d.Uuid = "peer-1"), Changed))
            End Using
        Finally
            RemoveHandler ModLAN.PairRequestReceived, Handler
            RemoveHandler ModLAN.DevicesChanged, ChangedHandler
            ' The handlers are removed and ModLAN stopped in Finally, even when an assertion
            ' fails.
            ModLAN.Stop()
        End Try
    End Sub

End Class
End Namespace
