/*
 * Decides whether outbound traffic for a catalogued purpose or an unlisted host may proceed. Each
 * check runs in the same order: allow-all (the config flag or the session flag), then the
 * in-memory session cache, then the '|'-separated id list persisted in
 * Config.Network.AllowedPurposes. When none of these grants access, EnsureAsync and
 * EnsureUnknownHostAsync take one shared semaphore and call _AskAsync. _AskAsync denies outright
 * in privacy mode or when no UI callback is registered, and otherwise awaits the callback. Every
 * answer, including a denial, is cached for the session, while AllowPermanently, Revoke,
 * SeedDefaults and ResetAll edit the persisted id list.
 */
using System.Collections.Concurrent;

namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 启动器出站网络访问的同意服务。
/// <para>
/// 授权分三档：本次会话 / 永久记住 / 隐私模式。记住的选择以 <see cref="NetworkPurposeCatalog"/> 的
/// 稳定 id 保存，<c>PurposeId</c> 从不重编号，老配置永远能对上新代码的用途表。
/// </para>
/// <para>实际的拉起确认窗口由前端在 <see cref="ConsentRequested"/> 里接管，本类只管策略与记录。</para>
/// </summary>
public static class NetworkConsentService
{
    /// <summary>
    /// 向用户拉起授权的回调，由前端（UI）在启动时注册。未注册则一律拒绝，绝不默认放行。
    /// </summary>
    public static Func<NetworkPurposeInfo, Task<bool>>? ConsentRequested { get; set; }

    /// <summary>隐私模式被拦截一次请求时触发，供前端弹一次自动说明条。</summary>
    public static event Action<NetworkPurposeInfo>? PrivacyBlocked;

    /// <summary>隐私模式：开启后未授权的用途不再弹窗询问，直接拒绝。</summary>
    public static bool PrivacyMode => LORVARA.Core.App.Config.System.PrivacyMode;

    /// <summary>允许全部用途（配置开启或本次会话开启）。</summary>
    public static bool AllowAll =>
        LORVARA.Core.App.Config.Network.ConsentAllowAll || _allowAllForSession;

    /// <summary>
    /// 本次会话是否允许全部用途。<b>仅本次程序运行有效</b>，重启后重置，不写入配置。
    /// </summary>
    public static bool AllowAllForSession => _allowAllForSession;

    /// <summary>
    /// 本次会话允许全部用途。<b>仅本次程序运行有效</b>，重启后重置，不写入配置。
    /// </summary>
    public static void SetAllowAllForSession()
    {
        // The field is volatile, so other threads reading AllowAll see this write. Only ResetAll
        // or a restart clears it.
        _allowAllForSession = true;
        LORVARA.Core.Logging.LogWrapper.Info("Network", "用户选择：本次会话允许全部网络用途");
    }

    /// <summary>某一用途当前是否已被允许（全部放行 / 会话 / 永久授权任一即可）。</summary>
    public static bool IsAllowed(NetworkPurpose purpose)
    {
        if (AllowAll)
            return true;
        // The session cache is checked before the persisted list, so a cached false from a denied
        // prompt or from Revoke wins even when the id is stored as allowed.
        if (_session.TryGetValue(purpose, out var s))
            return s;
        var info = NetworkPurposeCatalog.ByPurpose(purpose);
        // Purposes with no catalog entry, such as Unknown, get null here and are refused. Unlike
        // EnsureAsync, this path re-parses the config on every call and does not populate the
        // session cache.
        return info is not null && _IsPersistedAllowed(info.Id);
    }

    /// <summary>
    /// 确保某一用途被允许：已授权则直接通过，否则拉起确认窗口。未授权 / 被拒时返回 <c>false</c>，
    /// 绝不在此抛异常——让前端按钮在离线环境下安静保持「不可用」而不是报错。
    /// </summary>
    public static async Task<bool> EnsureAsync(NetworkPurpose purpose, CancellationToken ct = default)
    {
        if (AllowAll)
            return true;

        // This fast path runs without taking the semaphore, so purposes already answered never
        // wait behind a prompt that is still open.
        if (_session.TryGetValue(purpose, out var s))
            return s;

        var info = NetworkPurposeCatalog.ByPurpose(purpose);
        if (info is null)
            return false;

        // A persisted grant is copied into the session cache, so later calls skip re-parsing the
        // config string.
        if (_IsPersistedAllowed(info.Id))
        {
            _session[purpose] = true;
            return true;
        }

        // 串行化弹窗：并发的检查请求只弹一次窗，其余等待复用结果。
        await _gate.WaitAsync(ct).ConfigureAwait(false);
        try
        {
            // The cache is re-checked after acquiring the gate. For example, if two requests for
            // mod-repo arrive together, the first one prompts, and the second one waits, then
            // finds the cached answer and returns without a second window.
            if (_session.TryGetValue(purpose, out var s2))
                return s2;
            // The gate stays held for as long as the user takes to answer. Because
            // EnsureUnknownHostAsync uses the same gate, only one consent window is ever open at a
            // time across all purposes and hosts.
            var allowed = await _AskAsync(info).ConfigureAwait(false);
            // A denial is cached too, so the same purpose is not asked again during this run.
            _session[purpose] = allowed;
            return allowed;
        }
        finally
        {
            // The gate is released in finally, so an ask that throws still frees the gate for
            // later callers.
            _gate.Release();
        }
    }

    /// <summary>
    /// 对目录外的主机请求单次授权。
    /// 结果按主机缓存在会话内，不写入配置；由 <see cref="NetworkGuardHandler"/> 调用。
    /// </summary>
    public static async Task<bool> EnsureUnknownHostAsync(
        string host,
        CancellationToken ct = default
    )
    {
        if (AllowAll)
            return true;

        if (_unknownHosts.TryGetValue(host, out var s))
            return s;

        // This record exists only for the prompt and the log lines. Its "unknown:host" id is never
        // written to the persisted list.
        var info = new NetworkPurposeInfo(
            Purpose: NetworkPurpose.Unknown,
            Id: $"unknown:{host}",
            TitleZh: "未登记的目标",
            TitleEn: "Unregistered target",
            DescriptionZh: $"连接到 {host}。该域名不在 LORVARA_Max 的网络白名单中。",
            DescriptionEn: $"Connect to {host}. This host is not in the LORVARA_Max allow-list.",
            FeatureZh: "发起该请求的功能",
            FeatureEn: "the feature that requested it",
            Hosts: [host]
        );

        await _gate.WaitAsync(ct).ConfigureAwait(false);
        try
        {
            if (_unknownHosts.TryGetValue(host, out var s2))
                return s2;
            var allowed = await _AskAsync(info).ConfigureAwait(false);
            // Per-host answers live only in memory. The dictionary compares hosts
            // case-insensitively, and ResetAll clears it.
            _unknownHosts[host] = allowed;
            return allowed;
        }
        finally
        {
            _gate.Release();
        }
    }

    private static async Task<bool> _AskAsync(NetworkPurposeInfo info)
    {
        // The privacy check comes before the callback, so the UI is never asked in privacy mode.
        // Because the caller caches the false result, PrivacyBlocked fires at most once per
        // purpose or host per session.
        if (PrivacyMode)
        {
            Core.Logging.LogWrapper.Warn(
                "Network",
                $"隐私模式已开启，拒绝网络用途「{info.Id}」（{string.Join(", ", info.Hosts)}）"
            );
            try
            {
                // Exceptions from a subscriber are logged and swallowed, so a failed notification
                // cannot surface as an error in the request path.
                PrivacyBlocked?.Invoke(info);
            }
            catch (Exception ex)
            {
                Core.Logging.LogWrapper.Warn(ex, "Network", "隐私模式拦截通知回调出错");
            }
            return false;
        }

        // The callback is copied into a local, so a concurrent reassignment cannot change it
        // between the null test and the call.
        var ask = ConsentRequested;
        if (ask is null)
        {
            Core.Logging.LogWrapper.Warn(
                "Network",
                $"未注册授权回调，拒绝网络用途「{info.Id}」"
            );
            return false;
        }

        try
        {
            var result = await ask(info).ConfigureAwait(false);
            Core.Logging.LogWrapper.Info(
                "Network",
                $"网络用途「{info.Id}」授权结果：{(result ? "允许" : "拒绝")}"
            );
            return result;
        }
        catch (OperationCanceledException)
        {
            // A cancelled prompt counts as a denial, and the caller caches it like any other
            // answer.
            return false;
        }
        catch (Exception ex)
        {
            Core.Logging.LogWrapper.Warn(ex, "Network", $"网络用途「{info.Id}」授权过程出错，按拒绝处理");
            return false;
        }
    }

    /// <summary>
    /// 首次运行时写入默认网络白名单。
    /// </summary>
    public static void SeedDefaults()
    {
        // Seeding happens once. Afterwards, a default purpose the user has revoked is not re-added
        // at the next start.
        if (LORVARA.Core.App.Config.Network.ConsentSeeded)
            return;
        // The defaults are merged into any ids already stored, rather than replacing them.
        var ids = _ParseAllowed();
        foreach (var purpose in DefaultAllowed)
        {
            var info = NetworkPurposeCatalog.ByPurpose(purpose);
            if (info is not null)
                ids.Add(info.Id);
        }
        _SaveAllowed(ids);
        // The flag is set only after the ids have been saved.
        LORVARA.Core.App.Config.Network.ConsentSeeded = true;
        Core.Logging.LogWrapper.Info(
            "Network",
            "已写入默认网络白名单：" + string.Join(", ", ids)
        );
    }

    /// <summary>永久允许某一用途（写入配置）。</summary>
    public static void AllowPermanently(NetworkPurpose purpose)
    {
        var info = NetworkPurposeCatalog.ByPurpose(purpose);
        if (info is null)
            return;
        // The session cache is updated immediately, so checks already in flight see the grant
        // without reading the config.
        _session[purpose] = true;
        var ids = _ParseAllowed();
        ids.Add(info.Id);
        _SaveAllowed(ids);
    }

    /// <summary>撤销某一用途的授权（会话 + 持久化移除），下次使用重新询问。</summary>
    public static void Revoke(NetworkPurpose purpose)
    {
        var info = NetworkPurposeCatalog.ByPurpose(purpose);
        // The session entry is set to false before the catalog lookup, so even a purpose with no
        // catalog entry gets a cached denial.
        _session[purpose] = false;
        if (info is null)
            return;
        var ids = _ParseAllowed();
        // The config is rewritten only when the id was actually present.
        if (ids.Remove(info.Id))
            _SaveAllowed(ids);
    }

    /// <summary>清空所有授权（会话 + 持久化），下次使用时全部重新询问。</summary>
    public static void ResetAll()
    {
        // The persisted ConsentAllowAll flag is left unchanged, so AllowAll can still return true
        // after this call.
        _session.Clear();
        _unknownHosts.Clear();
        _allowAllForSession = false;
        // ConsentSeeded stays true, so SeedDefaults does not restore the default ids after a
        // reset.
        _SaveAllowed([]);
        LORVARA.Core.Logging.LogWrapper.Info("Network", "已清空网络白名单并重置授权状态");
    }

    /// <summary>当前已记住允许的用途 id 集合，供前端列表展示。</summary>
    public static IReadOnlyCollection<string> GetPersistedAllowed() => _ParseAllowed();

    /// <summary>
    /// Parsing trims entries and drops blanks, and the set compares case-insensitively. For
    /// example, " update | DOH||mc-download" parses to {update, DOH, mc-download}, and "doh" then
    /// matches. A null config value yields an empty set.
    /// </summary>
    private static HashSet<string> _ParseAllowed() =>
        new(
            (LORVARA.Core.App.Config.Network.AllowedPurposes ?? string.Empty).Split(
                '|',
                StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries
            ),
            StringComparer.OrdinalIgnoreCase
        );

    private static bool _IsPersistedAllowed(string id) => _ParseAllowed().Contains(id);

    /// <summary>
    /// Duplicates are removed case-insensitively, so ids differing only in case are stored once.
    /// </summary>
    private static void _SaveAllowed(IEnumerable<string> ids) =>
        LORVARA.Core.App.Config.Network.AllowedPurposes = string.Join("|", ids.Distinct(StringComparer.OrdinalIgnoreCase));

    /// <summary>
    /// Holds the answer for each catalogued purpose during this run. A value of true or false means
    /// the purpose is not asked again until ResetAll clears the cache.
    /// </summary>
    private static readonly ConcurrentDictionary<NetworkPurpose, bool> _session = new();
    private static readonly ConcurrentDictionary<string, bool> _unknownHosts = new(
        StringComparer.OrdinalIgnoreCase
    );
    /// <summary>
    /// The single permit serialises all consent prompts.
    /// </summary>
    private static readonly SemaphoreSlim _gate = new(1, 1);

    /// <summary>默认放行：仅更新、必要的 Minecraft 资源、加载器与 DoH。</summary>
    public static readonly NetworkPurpose[] DefaultAllowed =
    [
        NetworkPurpose.LauncherUpdate,
        NetworkPurpose.MinecraftDownload,
        NetworkPurpose.LoaderMetadata,
        NetworkPurpose.DnsResolve,
    ];

    private static volatile bool _allowAllForSession;
}
