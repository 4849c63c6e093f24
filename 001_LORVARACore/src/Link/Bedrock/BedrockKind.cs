namespace LORVARA.Core.Link.Bedrock;

/// <summary>运行期实际采用的启动路径。</summary>
public enum BedrockKind { Store, GdkPortable }

/// <summary>扫描得到的包类型，决定如何启动。</summary>
public enum BedrockPackageKind { Uwp, Gdk }
