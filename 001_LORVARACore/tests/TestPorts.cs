using System.Net;
using System.Net.Sockets;

namespace LORVARA.Core.Tests;

internal static class TestPorts
{
    /// <summary>A TCP port on loopback that is free right now.</summary>
    public static int FreeTcpPort()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }
}
