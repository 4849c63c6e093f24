using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using LORVARA.Core.App.Configuration;
using LORVARA.Core.Link.Ipv6Direct;

namespace LORVARA.Core.Tests;

public class Ipv6LinkTests
{
    // Job: invite and ack codes. Both round-trip; the ack verifies only under its room's secret and token.
    [Fact]
    public void Codes_RoundTrip_AckVerifiedOnlyForItsRoom()
    {
        var secret = TunnelSecret.Create();
        var hostCode = InviteCodeCodec.Encode(new InviteCodePayload(InviteKind.HostInvite, IPAddress.IPv6Loopback, 25565, 0xA1B2C3D4, secret));
        Assert.StartsWith(InviteCodeCodec.HostPrefix, hostCode);
        Assert.True(InviteCodeCodec.TryDecode(hostCode, out var invite, out _));
        Assert.Equal((InviteKind.HostInvite, (ushort)25565, 0xA1B2C3D4), (invite.Kind, invite.Port, invite.Token));

        var ackCode = InviteCodeCodec.Encode(InviteCodeCodec.CreateGuestAck(invite, IPAddress.IPv6Loopback, 40000, new byte[8] { 1, 2, 3, 4, 5, 6, 7, 8 }));
        Assert.True(InviteCodeCodec.TryDecode(ackCode, out var ack, out _));
        Assert.Equal((InviteKind.GuestAck, (ushort)40000), (ack.Kind, ack.Port));
        Assert.True(InviteCodeCodec.VerifyGuestAck(ack, 0xA1B2C3D4, secret));
        Assert.False(InviteCodeCodec.VerifyGuestAck(ack, 0xA1B2C3D5, secret));
        Assert.False(InviteCodeCodec.VerifyGuestAck(ack, 0xA1B2C3D4, TunnelSecret.Create()));
    }

    // Job: invite and ack codes. A malformed code is refused with a message, never an exception.
    [Fact]
    public void Codes_EmptyKeyTag_RefusedWithMessage()
    {
        Assert.False(InviteCodeCodec.TryDecode("LORVARA6A--NS-AAAAAAAA-5", out _, out var error));
        Assert.NotEmpty(error);
    }

    // Job: IPv6 address detection keeps only routable global addresses.
    [Fact]
    public void AddressDetector_AcceptsGlobalUnicastOnly()
    {
        Assert.True(Ipv6AddressDetector.IsRoutableGlobalIpv6(IPAddress.Parse("2400:cb00::1")));
        Assert.All(new[] { "::1", "fe80::1", "fd00::1", "2002::1", "::ffff:1.2.3.4", "ff02::1" },
            text => Assert.False(Ipv6AddressDetector.IsRoutableGlobalIpv6(IPAddress.Parse(text))));
    }

    // Job: IPv6 direct link. A peer disposed while a write waits on a full window (the remote went silent) ends the write.
    [Fact]
    public async Task Link_PeerDisposedWhileWindowFull_EndsPendingWrite()
    {
        var peer = new UdpReliablePeer(1, TunnelSecret.Create(), new byte[8], true, _ => ValueTask.CompletedTask);
        var write = peer.OpenStream().WriteAsync(new byte[UdpReliablePeer.MaxChunkSize * 65], CancellationToken.None);
        await Task.Delay(200);
        Assert.False(write.IsCompleted);
        await peer.DisposeAsync();
        await Assert.ThrowsAsync<ObjectDisposedException>(() => write.WaitAsync(TimeSpan.FromSeconds(5)));
    }

    // Job: IPv6 direct link. Host and guest on ::1 (the detector finds no public address here): the guest announces
    // its proxy on the LAN (pointed at this machine's own LAN address, or loopback where it has none), bytes written
    // to the announced address and port cross the tunnel to the host's Minecraft port and come back, other machines
    // are refused, and a disconnected guest's ack is refused.
    [Fact]
    public async Task Link_ProxyReachesHostServer_DisconnectRevokesAck()
    {
        var echo = new TcpListener(IPAddress.Loopback, 0);
        echo.Start();
        var echoTask = Task.Run(async () =>
        {
            using var client = await echo.AcceptTcpClientAsync();
            var stream = client.GetStream();
            await stream.CopyToAsync(stream);
        });
        var own = NetworkInterface.GetAllNetworkInterfaces().Where(n => n.OperationalStatus == OperationalStatus.Up)
            .SelectMany(n => n.GetIPProperties().UnicastAddresses).Select(u => u.Address)
            .FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(a)) ?? IPAddress.Loopback;
        using var lan = new UdpClient(new IPEndPoint(own, 0));
        ConfigService.TrySetValue("LinkLanAnnounceEndpoint", lan.Client.LocalEndPoint!.ToString());
        try
        {
            await using var host = Ipv6HostSession.Start(IPAddress.IPv6Loopback, ((IPEndPoint)echo.LocalEndpoint).Port);
            Assert.True(InviteCodeCodec.TryDecode(host.InviteCode, out var invite, out var error), error);
            await using var guest = Ipv6GuestSession.Start(IPAddress.IPv6Loopback, invite);
            Assert.True(host.TryAcceptGuestAck(guest.AckCode, out var message), message);

            var announce = await lan.ReceiveAsync().WaitAsync(TimeSpan.FromSeconds(10));
            Assert.Equal($"[AD]{guest.LocalProxyPort}[/AD]", System.Text.Encoding.UTF8.GetString(announce.Buffer).Split("[/MOTD]")[1]);

            var sent = new byte[100_000];
            Random.Shared.NextBytes(sent);
            using (var tcp = new TcpClient())
            {
                // The game joins the address the announcement came from.
                await tcp.ConnectAsync(announce.RemoteEndPoint.Address, guest.LocalProxyPort);
                var stream = tcp.GetStream();
                var write = stream.WriteAsync(sent).AsTask();
                var received = new byte[sent.Length];
                await stream.ReadExactlyAsync(received).AsTask().WaitAsync(TimeSpan.FromSeconds(15));
                await write;
                Assert.Equal(sent, received);
            }
            Assert.False(TunnelBridgeHelper.IsLocalProxyClient(IPAddress.Parse("198.51.100.7")));

            var peer = Assert.Single(host.GetPeers());
            Assert.True(await host.DisconnectPeerAsync(peer.VirtualId));
            Assert.False(host.TryAcceptGuestAck(guest.AckCode, out _));
            Assert.Empty(host.GetPeers());
        }
        finally
        {
            echo.Stop();
            await Task.WhenAny(echoTask, Task.Delay(2000));
        }
    }
}
