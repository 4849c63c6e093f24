/*
 * Supplies update information from a GitHub repository's releases. It pages through the release
 * list using an injected fetch function, keeps the newest semver release per channel (stable or
 * beta) in a lock-guarded cache, and fills that cache lazily on the first lookup. Version queries
 * then pick the release's .exe asset for the requested architecture, which must have an HTTPS URL
 * and a 64-hex SHA-256 digest. When any of these is missing, the current version is reported
 * instead. Download loaders come from the snapshot embedded in the returned version model.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using LORVARA.Core.App.Localization;
using LORVARA.Core.Utils;
using LORVARA.Network;

namespace LORVARA;

public class UpdatesGitHubModel : IUpdateSource
{
    private readonly string _owner;
    private readonly string _repo;
    /// <summary>
    /// Maps a URL to a response body; the public constructor uses Requester.FetchString with 2
    /// retries and a 15000 timeout.
    /// </summary>
    private readonly Func<string, string> _fetchJson;
    /// <summary>
    /// Set after the first refresh even when fetching failed, so GetRelease does not refetch on
    /// every call; only an explicit RefreshCache retries.
    /// </summary>
    private bool _fetched;

    public UpdatesGitHubModel(string owner, string repo, string name = "GitHub")
        : this(owner, repo, name, url => Requester.FetchString(url, new RequestParam
        {
            Retries = 2,
            Timeout = 15000,
            UseBrowserUserAgent = true
        }))
    {
    }

    private readonly object _cacheLock = new();
    /// <summary>
    /// Newest qualifying release per channel, read and written only under _cacheLock.
    /// </summary>
    private readonly Dictionary<UpdateChannel, GithubReleaseModel?> _releases = [];

    internal UpdatesGitHubModel(string owner, string repo, string name, Func<string, string> fetchJson)
    {
        _owner = owner;
        _repo = repo;
        SourceName = name;
        _fetchJson = fetchJson;
    }

    public string SourceName { get; set; }

    public bool IsAvailable() => !string.IsNullOrWhiteSpace(_owner) && !string.IsNullOrWhiteSpace(_repo);

    public bool RefreshCache()
    {
        lock (_cacheLock)
        {
            var releases = FetchReleases();
            // A failed fetch returns null and leaves earlier cache entries untouched.
            if (releases is not null)
            {
                foreach (var channel in new[] { UpdateChannel.stable, UpdateChannel.beta })
                {
                    // Drafts and tags that are not semver are dropped; stable also drops GitHub
                    // prereleases and tags with a prerelease part, so v1.3.0-beta.1 can only
                    // become the beta entry.
                    var latest = releases
                        .Where(item => !item.Draft && SemVer.TryParse(NormalizeTag(item.TagName), out _))
                        .Where(item => channel == UpdateChannel.beta ||
                            !item.Prerelease && string.IsNullOrEmpty(SemVer.Parse(NormalizeTag(item.TagName)).Prerelease))
                        .OrderByDescending(item => SemVer.Parse(NormalizeTag(item.TagName)))
                        .FirstOrDefault();
                    if (latest is null)
                    {
                        _releases.Remove(channel);
                    }
                    else
                    {
                        _releases[channel] = latest;
                    }
                }
            }

            _fetched = true;
            // True when at least one channel has a cached release.
            return _releases.Count > 0;
        }
    }

    public VersionDataModel GetLatestVersion(UpdateChannel channel, UpdateArch arch)
    {
        var release = GetRelease(channel);
        var asset = SelectAsset(release, arch);
        // Without a release, a matching asset or a valid digest, the model carries the current
        // version and no DownloadSnapshot.
        if (release is null || asset is null || GetAssetSha256(asset) is null)
        {
            // 没有可用更新时，用当前版本填满模型，避免调用方拿到空引用
            return new VersionDataModel
            {
                Source = SourceName,
                VersionName = ModBase.versionBaseName,
                VersionCode = ModBase.versionCode,
                Changelog = ""
            };
        }

        var versionName = NormalizeTag(release.TagName);
        return new VersionDataModel
        {
            Source = SourceName,
            VersionName = versionName,
            VersionCode = ParseVersionCode(versionName) ?? ModBase.versionCode,
            Sha256 = GetAssetSha256(asset),
            Changelog = release.Body ?? "",
            DownloadSnapshot = new UpdateDownloadSnapshot(channel, arch, versionName, GetAssetSha256(asset)!, asset.BrowserDownloadUrl)
        };
    }

    public bool IsLatest(UpdateChannel channel, UpdateArch arch, SemVer currentVersion, int currentVersionCode)
    {
        var release = GetRelease(channel);
        if (release is null)
        {
            return true;
        }

        // SelectAsset may return null, and GetAssetSha256 then returns null, so a release without
        // a usable installer for this architecture counts as up to date.
        if (string.IsNullOrWhiteSpace(GetAssetSha256(SelectAsset(release, arch))))
        {
            // 有 Release 但当前平台架构没有可用安装包，不应提示更新
            return true;
        }

        try
        {
            // Equal versions count as latest.
            return currentVersion >= SemVer.Parse(NormalizeTag(release.TagName));
        }
        catch (Exception ex)
        {
            ModBase.Log(ex, $"[Update] 无法解析 {_owner}/{_repo} 的版本号：{release.TagName}", ModBase.LogLevel.Developer);
            return true;
        }
    }

    public VersionAnnouncementDataModel GetAnnouncementList()
    {
        return new VersionAnnouncementDataModel { Content = [] };
    }

    public List<ModLoader.LoaderBase> GetDownloadLoader(UpdateChannel channel, UpdateArch arch, string output)
        => GetDownloadLoader(channel, arch, output, GetLatestVersion(channel, arch));

    /// <summary>
    /// A version model without a snapshot, such as the fallback one, throws here instead of
    /// downloading.
    /// </summary>
    public List<ModLoader.LoaderBase> GetDownloadLoader(UpdateChannel channel, UpdateArch arch, string output, VersionDataModel version) =>
        version.DownloadSnapshot?.CreateLoaders(channel, arch, output, version)
        ?? throw new Exception(Lang.Text("Update.Error.UnableToGetUpdate"));

    private GithubReleaseModel? GetRelease(UpdateChannel channel)
    {
        if (channel is not (UpdateChannel.stable or UpdateChannel.beta))
        {
            throw new ArgumentOutOfRangeException(nameof(channel));
        }

        lock (_cacheLock)
        {
            // The C# lock is reentrant, so calling RefreshCache while already holding _cacheLock
            // does not deadlock.
            if (!_fetched) RefreshCache();
            return _releases.GetValueOrDefault(channel);
        }
    }

    private List<GithubReleaseModel>? FetchReleases()
    {
        try
        {
            var releases = new List<GithubReleaseModel>();
            // Pages hold up to 100 releases and fetching stops at the first shorter page: 230
            // releases come back as 100, 100 and 30. With exactly 200, a third, empty page ends
            // the loop. Any failure discards every page fetched so far.
            for (var page = 1; ; page++)
            {
                var batch = JsonSerializer.Deserialize<List<GithubReleaseModel>>(
                    _fetchJson($"https://api.github.com/repos/{_owner}/{_repo}/releases?per_page=100&page={page}"))
                    ?? throw new InvalidDataException("GitHub Release 列表为空响应。");
                releases.AddRange(batch);
                if (batch.Count < 100)
                {
                    return releases;
                }
            }
        }
        catch (Exception ex)
        {
            ModBase.Log(ex, $"[Update] 无法获取 {_owner}/{_repo} 的 Release 信息", ModBase.LogLevel.Debug);
            return null;
        }
    }

    private static GithubAssetModel? SelectAsset(GithubReleaseModel? release, UpdateArch arch)
    {
        var assets = release?.Assets?.Where(a =>
            a.Name?.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) is true).ToList();
        if (assets is null || assets.Count == 0)
        {
            return null;
        }

        string archTag = arch switch
        {
            UpdateArch.x64 => "x64",
            UpdateArch.arm64 => "arm64",
            _ => throw new ArgumentOutOfRangeException(nameof(arch))
        };
        // The name must contain its own tag and not the other one, so "App-x64.exe" matches x64
        // but not arm64. It also needs an absolute HTTPS URL, and the first match wins.
        return assets.FirstOrDefault(asset =>
            asset.Name.Contains(archTag, StringComparison.OrdinalIgnoreCase) &&
            !asset.Name.Contains(arch == UpdateArch.arm64 ? "x64" : "arm64", StringComparison.OrdinalIgnoreCase) &&
            Uri.TryCreate(asset.BrowserDownloadUrl, UriKind.Absolute, out var downloadUrl) &&
            downloadUrl.Scheme == Uri.UriSchemeHttps);
    }

    private static string? GetAssetSha256(GithubAssetModel? asset)
    {
        var digest = asset?.Digest;
        if (string.IsNullOrWhiteSpace(digest))
        {
            return null;
        }

        // An optional "sha256:" prefix is removed, and the remainder is accepted only if it is
        // exactly 64 hex characters.
        var hash = digest.StartsWith("sha256:", StringComparison.OrdinalIgnoreCase) ? digest["sha256:".Length..] : digest;
        return hash.Length == 64 && hash.All(Uri.IsHexDigit) ? hash : null;
    }

    /// <summary>
    /// "v1.2.3" becomes "1.2.3"; a null tag becomes "" and fails semver parsing.
    /// </summary>
    private static string NormalizeTag(string tag) => (tag ?? "").Trim().TrimStart('v', 'V');

    /// <summary>
    /// 由版本号 (a.b.c) 计算得到 versionCode
    /// </summary>
    private static int? ParseVersionCode(string versionName)
    {
        // For "1.2.3-beta", the parts are 1, 2, 3 and beta, giving 1*10000 + 2*100 + 3 = 10203.
        var parts = versionName.Split('.', '-', '+');
        return parts.Length >= 3 && int.TryParse(parts[0], out var major) && int.TryParse(parts[1], out var minor) && int.TryParse(parts[2], out var patch)
            ? major * 10000 + minor * 100 + patch
            : null;
    }

    /// <summary>
    /// Maps the fields of each release object in the GitHub releases JSON that this class reads.
    /// </summary>
    private class GithubReleaseModel
    {
        [JsonPropertyName("tag_name")]
        public string TagName { get; set; }
        [JsonPropertyName("body")]
        public string Body { get; set; }
        [JsonPropertyName("draft")]
        public bool Draft { get; set; }
        [JsonPropertyName("prerelease")]
        public bool Prerelease { get; set; }
        [JsonPropertyName("assets")]
        public List<GithubAssetModel> Assets { get; set; }
    }

    /// <summary>
    /// Maps the fields of a release asset; Digest is compared against the SHA-256 format in
    /// GetAssetSha256.
    /// </summary>
    private class GithubAssetModel
    {
        [JsonPropertyName("name")]
        public string Name { get; set; } = "";
        [JsonPropertyName("browser_download_url")]
        public string BrowserDownloadUrl { get; set; }
        [JsonPropertyName("digest")]
        public string? Digest { get; set; }
    }
}
