Imports System.Net
Imports LORVARA.Core.Link.Ipv6Direct
Imports Newtonsoft.Json.Linq

Namespace LORVARA.Tests
Public Class ModLinkTests

    ' Job: AI 联机工具：没有房间时查询状态；有房间时状态给出角色与邀请码，停止后房间关闭
    <Fact>
    Public Sub ExecuteTool_StatusWithAndWithoutRoom_StopClosesRoom()
        ' An empty argument string is accepted, as is "{}" at 122.
        Dim Idle = JObject.Parse(ExecuteTool("lorvara_link_status", ""))
        Assert.Equal(("idle", "none", 0), (CStr(Idle("state")), CStr(Idle("role")), CInt(Idle("peer_count"))))

        ' 本机没有公网 IPv6，房间直接开在 ::1 上
        ModLink.Host = Ipv6HostSession.Start(IPAddress.IPv6Loopback, 25565)
        Try
            Dim Hosting = JObject.Parse(ExecuteTool("lorvara_link_status", "{}"))
            Assert.Equal(("hosting", "host", ModLink.Host.InviteCode), (CStr(Hosting("state")), CStr(Hosting("role")), CStr(Hosting("invite_code"))))
        Finally
            ' Stopping inside Finally closes the room even if the status assertion fails, so
            ' ModLink.Host does not carry over into other tests.
            Dim Stopped = JObject.Parse(ExecuteTool("lorvara_link_stop", "{}"))
            Assert.Equal("idle", CStr(Stopped("state")))
        End Try
        Assert.Null(ModLink.Host)
    End Sub

    ' Job: AI 联机工具的错误：没有公网 IPv6 时无法创建房间，错误的邀请码给出解码的原因
    <Fact>
    Public Sub ExecuteTool_CreateWithoutPublicIpv6_JoinWithBadCode_GiveErrors()
        Assert.Empty(Ipv6AddressDetector.GetPublicIpv6Addresses()) ' 前提：本机没有公网 IPv6
        Assert.Contains("IPv6", CStr(JObject.Parse(ExecuteTool("lorvara_link_create", "{""port"":25565}"))("error")))
        Assert.Null(ModLink.Host)

        Dim Expected As String = Nothing
        ' The expected error is whatever the decoder reports for this code, so the assertion
        ' follows the codec's wording instead of a fixed string.
        InviteCodeCodec.TryDecode("LORVARA6A-ABCD", Nothing, Expected)
        Assert.Equal(Expected, CStr(JObject.Parse(ExecuteTool("lorvara_link_join", "{""code"":""LORVARA6A-ABCD""}"))("error")))
        ' A failed join must leave no guest session behind.
        Assert.Null(ModLink.Guest)
    End Sub

End Class
End Namespace
