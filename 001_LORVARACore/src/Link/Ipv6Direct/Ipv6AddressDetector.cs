/*
 * Finds global IPv6 addresses on this machine that a peer could reach, ranked best first.
 * GetPublicIpv6Addresses first asks the OS which local address it would use toward a fixed global
 * destination. It then walks the interfaces that are up and are neither loopback nor tunnel, keeps
 * addresses that pass IsRoutableGlobalIpv6 and are in the preferred or deprecated state, and
 * scores each one. Scope ids are stripped so the same address compares equal across interfaces and
 * against the OS pick.
 */
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace LORVARA.Core.Link.Ipv6Direct;

public sealed record Ipv6Candidate(
    IPAddress Address,
    string InterfaceName,
    bool IsTemporary,
    SuffixOrigin SuffixOrigin);

public static class Ipv6AddressDetector
{
    public static IReadOnlyList<Ipv6Candidate> GetPublicIpv6Addresses()
    {
        var osOutbound = GetOsPreferredOutboundIpv6();
        var candidates = new List<(Ipv6Candidate Candidate, int Score)>();

        foreach (var nic in NetworkInterface.GetAllNetworkInterfaces())
        {
            if (nic.OperationalStatus != OperationalStatus.Up) continue;
            if (nic.NetworkInterfaceType is
                NetworkInterfaceType.Loopback or
                NetworkInterfaceType.Tunnel)
                continue;

            IPInterfaceProperties? props;
            try { props = nic.GetIPProperties(); }
            catch { continue; }

            var nicIpv6Gateway = props.GatewayAddresses.Any(g => g.Address.AddressFamily is AddressFamily.InterNetworkV6);

            var isOsSelectedNic = osOutbound != null &&
                props.UnicastAddresses.Any(u =>
                    IsRoutableGlobalIpv6(u.Address) &&
                    StripScopeId(u.Address).Equals(osOutbound));

            foreach (var unicast in props.UnicastAddresses)
            {
                var address = unicast.Address;
                if (!IsRoutableGlobalIpv6(address)) continue;

                // Tentative, duplicate and other states are dropped. Deprecated addresses are kept
                // but score lower.
                if (unicast.DuplicateAddressDetectionState is not
                    (DuplicateAddressDetectionState.Preferred or DuplicateAddressDetectionState.Deprecated))
                    continue;

                var stripped = StripScopeId(address);
                var isTemporary = unicast.SuffixOrigin is SuffixOrigin.Random;

                // Example: a stable, preferred address that the OS picked, on an Ethernet
                // interface with an IPv6 gateway, scores 1000+200+300+100+50+10 = 1660. A
                // temporary, deprecated address on the same interface scores 1350.
                var score = 0;
                if (isOsSelectedNic) score += 1000;
                if (osOutbound != null && stripped.Equals(osOutbound)) score += 200;
                if (nicIpv6Gateway) score += 300;
                if (unicast.DuplicateAddressDetectionState is DuplicateAddressDetectionState.Preferred)
                    score += 100;
                if (nic.NetworkInterfaceType is NetworkInterfaceType.Ethernet or NetworkInterfaceType.Wireless80211)
                    score += 50;
                if (!isTemporary) score += 10;

                candidates.Add((new Ipv6Candidate(stripped, nic.Name, isTemporary, unicast.SuffixOrigin), score));
            }
        }

        // The ordering is stable and DistinctBy keeps the first occurrence, so an address seen on
        // several interfaces keeps its highest score.
        return candidates
            .OrderByDescending(x => x.Score)
            .Select(x => x.Candidate)
            .DistinctBy(x => x.Address)
            .ToList();
    }

    private static IPAddress? GetOsPreferredOutboundIpv6()
    {
        try
        {
            using var socket = new Socket(AddressFamily.InterNetworkV6, SocketType.Dgram, ProtocolType.Udp);
            // Connecting a UDP socket sends nothing; it only makes the OS choose a route and local
            // endpoint. Any failure, such as having no IPv6 route, returns null and removes the
            // OS-based bonuses.
            socket.Connect(new IPEndPoint(IPAddress.Parse("2400:3200::1"), 53));
            if (socket.LocalEndPoint is IPEndPoint ep && IsRoutableGlobalIpv6(ep.Address))
                return StripScopeId(ep.Address);
        }
        catch { }
        return null;
    }

    private static IPAddress StripScopeId(IPAddress addr)
    {
        // Rebuilding the address from its 16 raw bytes drops the scope id, so Equals compares only
        // the address.
        Span<byte> bytes = stackalloc byte[16];
        addr.TryWriteBytes(bytes, out _);
        return new IPAddress(bytes);
    }

    public static bool IsRoutableGlobalIpv6(IPAddress addr)
    {
        if (addr.AddressFamily is not AddressFamily.InterNetworkV6) return false;
        if (IPAddress.IsLoopback(addr)) return false;
        if (addr.IsIPv6LinkLocal) return false;
        if (addr.IsIPv6Multicast) return false;
        if (addr.IsIPv6SiteLocal) return false;
        if (addr.IsIPv6Teredo) return false;
        if (addr.IsIPv4MappedToIPv6) return false;

        Span<byte> bytes = stackalloc byte[16];
        if (!addr.TryWriteBytes(bytes, out _)) return false;

        // Excludes fc00::/7 unique local addresses, such as a first byte of 0xFD: 0xFD & 0xFE =
        // 0xFC.
        if ((bytes[0] & 0xFE) == 0xFC) return false;

        // Excludes 2002::/16 6to4 addresses.
        if (bytes[0] == 0x20 && bytes[1] == 0x02) return false;

        // Keeps only 2000::/3 global unicast: 0x24 & 0xE0 = 0x20 passes, while 0x40 & 0xE0 = 0x40
        // fails.
        return (bytes[0] & 0xE0) is 0x20;
    }
}
