/*
 * Assigns the fixed byte codes one through six to six tunnel frame types.
 */
namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>隧道帧类型。改动须与对端同步。</summary>
internal enum TunnelPacketType : byte
{
    Ping = 1, Pong = 2, Open = 3, Data = 4, Ack = 5, Close = 6
}
