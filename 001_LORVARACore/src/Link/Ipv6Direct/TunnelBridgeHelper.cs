using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>
/// Socket work shared by the host and guest sessions.
/// </summary>
internal static class TunnelBridgeHelper
{
    private const string LOG_MODULE = "Link";

    /// <summary>
    /// A UDP socket on the given address and a port the OS picks.
    /// </summary>
    public static Socket BindUdpSocket(IPAddress local, string logTag)
    {
        var socket = new Socket(local.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
        try
        {
            socket.Bind(new IPEndPoint(local, 0));
            return socket;
        }
        catch (SocketException se)
        {
            socket.Dispose();
            LogWrapper.Warn(LOG_MODULE, $"{logTag} 无法绑定 UDP 端口 ({se.SocketErrorCode}): {se.Message}");
            throw;
        }
    }

    /// <summary>
    /// IPv4 and IPv4-mapped addresses both become the mapped IPv6 form, and the scope id is dropped,
    /// so one remote has one dictionary key.
    /// </summary>
    public static IPEndPoint NormalizeEndpoint(IPEndPoint endpoint)
    {
        var address = endpoint.Address.AddressFamily is AddressFamily.InterNetwork
            ? endpoint.Address.MapToIPv6()
            : endpoint.Address;
        return new IPEndPoint(new IPAddress(address.GetAddressBytes()), endpoint.Port);
    }

    /// <summary>
    /// Listens on every IPv4 address: the game joins the address the LAN announcement came from,
    /// which is this machine's LAN address. IsLocalProxyClient keeps other machines out.
    /// </summary>
    public static TcpListener BindRandomLocalTcpListener()
    {
        var listener = new TcpListener(IPAddress.Any, 0);
        listener.Start();
        return listener;
    }

    public static bool IsLocalProxyClient(IPAddress address)
    {
        address = address.IsIPv4MappedToIPv6 ? address.MapToIPv4() : address;
        return IPAddress.IsLoopback(address) || NetworkInterface.GetAllNetworkInterfaces()
            .Any(n => n.GetIPProperties().UnicastAddresses.Any(u => u.Address.Equals(address)));
    }

    /// <summary>
    /// Copies both ways until both are done. TCP end of file closes the reliable stream; the end of
    /// the reliable stream shuts down TCP sending. A failure on either side cancels the other.
    /// </summary>
    public static async Task PumpBidirectionalAsync(
        TcpClient tcp, NetworkStream tcpStream, UdpReliablePeer.ReliableStream tunnelStream, CancellationToken ct)
    {
        using var cts = CancellationTokenSource.CreateLinkedTokenSource(ct);
        await Task.WhenAll(Guard(TcpToTunnelAsync()), Guard(TunnelToTcpAsync())).ConfigureAwait(false);

        async Task Guard(Task task)
        {
            try { await task.ConfigureAwait(false); }
            catch { cts.Cancel(); }
        }

        async Task TcpToTunnelAsync()
        {
            var buffer = new byte[UdpReliablePeer.MaxChunkSize * 8];
            try
            {
                int read;
                while ((read = await tcpStream.ReadAsync(buffer, cts.Token).ConfigureAwait(false)) > 0)
                    await tunnelStream.WriteAsync(buffer.AsMemory(0, read), cts.Token).ConfigureAwait(false);
            }
            finally
            {
                await tunnelStream.CloseAsync().ConfigureAwait(false);
            }
        }

        async Task TunnelToTcpAsync()
        {
            var buffer = new byte[UdpReliablePeer.MaxChunkSize];
            int read;
            while ((read = await tunnelStream.ReadAsync(buffer, cts.Token).ConfigureAwait(false)) > 0)
                await tcpStream.WriteAsync(buffer.AsMemory(0, read), cts.Token).ConfigureAwait(false);
            tcp.Client.Shutdown(SocketShutdown.Send);
        }
    }

    /// <summary>
    /// Tries 127.0.0.1, then ::1; null when neither accepts.
    /// </summary>
    public static async Task<TcpClient?> ConnectLoopbackDualStackAsync(int port, CancellationToken ct)
    {
        foreach (var address in new[] { IPAddress.Loopback, IPAddress.IPv6Loopback })
        {
            var tcp = new TcpClient(address.AddressFamily) { NoDelay = true };
            try
            {
                await tcp.ConnectAsync(address, port, ct).ConfigureAwait(false);
                return tcp;
            }
            catch
            {
                tcp.Dispose();
            }
        }
        return null;
    }
}
