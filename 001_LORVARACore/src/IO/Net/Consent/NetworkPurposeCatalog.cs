/*
 * Holds the fixed table of network purposes and their hosts, and answers lookups by host, purpose
 * or persisted id. Two indexes are built once, during static initialization, from the _all array.
 * The host index groups every purpose that lists a host, in table order. The purpose index maps
 * each enum value to its single entry. ById scans the table linearly, comparing ids
 * case-insensitively, so the ids stored in config match whatever case they were saved in.
 */
namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 枚举所有主机 ↔ 联网用途的对应关系：同一主机可对应多个用途，任一用途已授权即视为该主机已授权。
/// </summary>
public static class NetworkPurposeCatalog
{
    /// <summary>
    /// 所有内置主机的完整用途表。每一条的 <c>Id</c> 都是<b>永久不变</b>的固定密钥
    /// ——改一个字（哪怕只改大小写）就会让用户已经记住的授权全部失效。
    /// </summary>
    private static readonly NetworkPurposeInfo[] _all =
    [
        new(
            Purpose: NetworkPurpose.LauncherUpdate,
            Id: "update",
            TitleZh: "启动器更新",
            TitleEn: "Launcher update",
            DescriptionZh: "检查新版本、获取公告与增量更新包。",
            DescriptionEn: "Check for new versions, announcements and delta updates.",
            FeatureZh: "更新检查",
            FeatureEn: "update checking",
            Hosts: [UpdateHost, "s3.fendetro.online", "staticassets.naids.com", "github.com"]
        ),
        new(
            Purpose: NetworkPurpose.MinecraftDownload,
            Id: "mc-download",
            TitleZh: "Minecraft 下载",
            TitleEn: "Minecraft download",
            DescriptionZh: "获取游戏版本清单、资源文件与依赖库，并下载 Java 运行时。",
            DescriptionEn: "Fetch game manifests, assets and libraries, and download Java runtimes.",
            FeatureZh: "安装与启动游戏",
            FeatureEn: "installing and launching the game",
            Hosts:
            [
                "launchermeta.mojang.com",
                "piston-meta.mojang.com",
                "piston-data.mojang.com",
                "libraries.minecraft.net",
                "resources.download.minecraft.net",
                "bmclapi2.bangbang93.com",
                "alist.8mi.tech",
            ]
        ),
        new(
            Purpose: NetworkPurpose.LoaderMetadata,
            Id: "loader-meta",
            TitleZh: "模组加载器",
            TitleEn: "Mod loaders",
            DescriptionZh: "查询并下载 Forge、NeoForge、Fabric、LiteLoader、OptiFine 等加载器。",
            DescriptionEn: "Query and download Forge, NeoForge, Fabric, LiteLoader, OptiFine and friends.",
            FeatureZh: "安装模组加载器",
            FeatureEn: "installing mod loaders",
            Hosts:
            [
                "files.minecraftforge.net",
                "maven.neoforged.net",
                "meta.fabricmc.net",
                "meta.legacyfabric.net",
                "dl.liteloader.com",
                "optifine.net",
                "releases.r2.labymod.net",
                "github.com",
                "authlib-injector.yushi.moe",
            ]
        ),
        new(
            Purpose: NetworkPurpose.ModRepository,
            Id: "mod-repo",
            TitleZh: "模组仓库",
            TitleEn: "Mod repository",
            DescriptionZh: "搜索与下载模组、整合包、资源包，以及获取中文简介翻译。",
            DescriptionEn: "Search and download mods, modpacks and resource packs, and fetch translated descriptions.",
            FeatureZh: "在线浏览与下载模组",
            FeatureEn: "browsing and downloading mods online",
            Hosts:
            [
                "api.modrinth.com",
                "api.curseforge.com",
                "cdn.modrinth.com",
                "edge.forgecdn.net",
                "mediafilez.forgecdn.net",
                "mod.mcimirror.top",
            ]
        ),
        new(
            Purpose: NetworkPurpose.DnsResolve,
            Id: "doh",
            TitleZh: "加密 DNS",
            TitleEn: "Encrypted DNS",
            DescriptionZh: "通过 DoH 解析域名，避免明文 DNS 泄露访问记录。",
            DescriptionEn: "Resolve domains over DoH so plaintext DNS cannot leak your browsing.",
            FeatureZh: "加密 DNS（关闭后改用系统 DNS）",
            FeatureEn: "encrypted DNS (falls back to system DNS)",
            Hosts: ["doh.pub", "doh.fendetro.online", "cloudflare-dns.com"]
        ),
    ];

    /// <summary>
    /// Static field initializers run in textual order, so _all must stay declared above this line.
    /// If it moved below, _BuildHostMap would iterate a null array.
    /// </summary>
    private static readonly Dictionary<string, List<NetworkPurposeInfo>> _byHost = _BuildHostMap();
    /// <summary>
    /// ToDictionary throws on a repeated key, so each Purpose may appear in only one table entry. A
    /// duplicate would make the whole type fail to initialise.
    /// </summary>
    private static readonly Dictionary<NetworkPurpose, NetworkPurposeInfo> _byPurpose = _all.ToDictionary(x =>
        x.Purpose
    );

    /// <summary>所有登记的用途。</summary>
    public static IReadOnlyList<NetworkPurposeInfo> All => _all;

    /// <summary>更新服务的主机名。</summary>
    public const string UpdateHost = "update.launcher.example";

    /// <summary>按主机查找对应的全部用途（未登记则返回空集合）。</summary>
    public static IReadOnlyList<NetworkPurposeInfo> ByHost(string host)
    {
        // Null, empty and whitespace hosts all return an empty list.
        if (string.IsNullOrWhiteSpace(host))
            return [];
        // The stored list itself is returned, so every caller asking about the same host receives
        // the same instance.
        return _byHost.TryGetValue(host, out var purposes) ? purposes : [];
    }

    /// <summary>按用途枚举查找说明记录（未登记则返回 <c>null</c>）。</summary>
    public static NetworkPurposeInfo? ByPurpose(NetworkPurpose purpose) =>
        _byPurpose.GetValueOrDefault(purpose);

    /// <summary>按稳定 id 查找说明记录（id 来自配置中的 <c>AllowedPurposes</c>，不受重排序影响）。</summary>
    public static NetworkPurposeInfo? ById(string id) =>
        string.IsNullOrWhiteSpace(id)
            ? null
            : _all.FirstOrDefault(x => string.Equals(x.Id, id, StringComparison.OrdinalIgnoreCase));

    private static Dictionary<string, List<NetworkPurposeInfo>> _BuildHostMap()
    {
        // Host keys are case-insensitive, so "GitHub.com" finds the github.com entry.
        var map = new Dictionary<string, List<NetworkPurposeInfo>>(StringComparer.OrdinalIgnoreCase);
        foreach (var info in _all)
        {
            foreach (var host in info.Hosts)
            {
                // github.com is listed under both update and loader-meta, so its list ends up with
                // two entries, update first.
                if (!map.TryGetValue(host, out var list))
                {
                    list = [];
                    map[host] = list;
                }
                // This check stops a host listed twice within one entry from adding that entry
                // twice.
                if (!list.Contains(info))
                    list.Add(info);
            }
        }
        return map;
    }
}
