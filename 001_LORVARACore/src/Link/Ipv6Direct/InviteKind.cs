namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>世界邀请/回执包自身的类型字节。</summary>
public enum InviteKind : byte { HostInvite = 0x11, GuestAck = 0x12 }
