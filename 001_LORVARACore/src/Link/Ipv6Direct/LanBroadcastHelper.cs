using System.Net;
using System.Net.Sockets;
using System.Text;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>
/// Announces a local port the way Minecraft Java finds LAN games, so the proxy shows up in the
/// multiplayer list.
/// </summary>
internal static class LanBroadcastHelper
{
    private const string LOG_MODULE = "Link";
    private const int IntervalMs = 1500;

    /// <summary>
    /// Reads the state before every announcement and sends only while its first value is true.
    /// Ends when cancelled.
    /// </summary>
    public static async Task RunAnnouncerAsync(Func<(bool Active, string Motd, ushort Port)> state, CancellationToken ct)
    {
        using var udp = new UdpClient(AddressFamily.InterNetwork);
        var target = IPEndPoint.Parse(LORVARA.Core.App.Config.Link.LanAnnounceEndpoint);
        var warned = false;
        while (!ct.IsCancellationRequested)
        {
            try
            {
                var (active, motd, port) = state();
                if (active)
                    await udp.SendAsync(Encoding.UTF8.GetBytes($"[MOTD]{motd}[/MOTD][AD]{port}[/AD]"), target, ct).ConfigureAwait(false);
            }
            catch (OperationCanceledException) { break; }
            catch (Exception ex)
            {
                // 没有可用的组播网卡时只记一次，继续按间隔重试。
                if (!warned)
                    LogWrapper.Warn(ex, LOG_MODULE, "[Guest] 局域网广播发送失败");
                warned = true;
            }

            try { await Task.Delay(IntervalMs, ct).ConfigureAwait(false); }
            catch (OperationCanceledException) { break; }
        }
    }
}
