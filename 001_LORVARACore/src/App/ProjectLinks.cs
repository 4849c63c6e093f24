/*
 * Builds every web page, API endpoint and update-manifest address the launcher uses from a few
 * owner/repo constants. The issue, pull request, contributor, readme, docs and wiki pages derive
 * from GitHubOwner/GitHubRepo, while releases, the website and the three API endpoints derive from
 * ServiceOwner/ServiceRepo. Manifest addresses come in three forms, a raw file, a jsDelivr mirror
 * and a contents-API query, all pinned to ManifestBranch. ManifestRaw, ManifestMirror and
 * ManifestApi repeat those templates for any owner/repo pair, such as the ones ServiceAnchors
 * returns. Nothing is cached, so each property rebuilds its string on every access.
 */
namespace LORVARA.Core.App;

/// <summary>
/// 集中维护启动器的托管仓库、服务入口与 GitHub 更新清单。发布时只需替换这里的 GitHub 所有者名，
/// 下载页、服务入口、贡献者页、Issue 页和版本比较地址都会随之变化。
/// </summary>
public static class ProjectLinks
{
    /// <summary>
    /// GitHub 账户或组织名。
    /// </summary>
    public const string GitHubOwner = "torranor";

    /// <summary>GitHub 仓库名。</summary>
    public const string GitHubRepo = "LORVARA-Max";

    /// <summary>
    /// 额外的服务锚点，格式为 owner/repo。
    /// </summary>
    public static readonly string[] ExtraServiceAnchors = [];

    /// <summary>
    /// 独立服务所属账户或组织名。
    /// </summary>
    public const string ServiceOwner = "torranor";

    /// <summary>独立服务仓库名。</summary>
    public const string ServiceRepo = "LORVARA-Max";

    /// <summary>v1 更新、公告与内置下载清单文件名。</summary>
    public const string ManifestV1FileName = "update.json";

    /// <summary>v2 更新清单文件名。</summary>
    public const string ManifestV2FileName = "updatev2.json";

    /// <summary>是否已填入真实的 GitHub 账户名。</summary>
    public static bool IsConfigured =>
        !string.IsNullOrWhiteSpace(GitHubOwner)
        && !GitHubOwner.Equals("YOUR_GITHUB_NAME", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// 启动器仓库主页。
    /// </summary>
    public static string Repository => $"https://github.com/{GitHubOwner}/{GitHubRepo}";

    /// <summary>仓库所有者主页。</summary>
    public static string OwnerHome => $"https://github.com/{GitHubOwner}";

    /// <summary>发布页。</summary>
    public static string Releases => ServiceRepository + "/releases";

    /// <summary>仓库内的最新正式发布地址，不经过任何镜像。</summary>
    public static string LatestRelease => Releases + "/latest";

    /// <summary>Issue 页。</summary>
    public static string Issues => Repository + "/issues";

    /// <summary>Pull request 页。</summary>
    public static string PullRequests => Repository + "/pulls";

    /// <summary>新建 Issue 界面。</summary>
    public static string NewIssue => Issues + "/new/choose";

    /// <summary>GitHub 贡献者页。</summary>
    public static string Contributors => Repository + "/graphs/contributors";

    /// <summary>仓库自述文件。</summary>
    public static string Readme => Repository + "/blob/main/README.md";

    /// <summary>月相衔接协议与 Extra 声明说明。</summary>
    public static string LunarDocs => Repository + "/blob/main/docs/LUNAR.md";

    /// <summary>GitHub Wiki 入口。</summary>
    public static string Wiki => Repository + "/wiki";

    /// <summary>官方网站入口。</summary>
    public static string Website => $"https://{ServiceOwner.ToLowerInvariant()}.github.io/{ServiceRepo}/";

    /// <summary>发布列表接口。</summary>
    public static string ReleasesApi => $"https://api.github.com/repos/{ServiceOwner}/{ServiceRepo}/releases";

    /// <summary>公开 Issue 列表接口（含拉取请求，客户端需自行忽略拉取请求项）。</summary>
    public static string IssuesApi => $"https://api.github.com/repos/{ServiceOwner}/{ServiceRepo}/issues";

    /// <summary>贡献者接口。</summary>
    public static string ContributorsApi => $"https://api.github.com/repos/{ServiceOwner}/{ServiceRepo}/contributors";

    /// <summary>更新清单（update.json）所在的分支。</summary>
    public static string ManifestBranch => "main";

    /// <summary>
    /// 主 v1 更新与内置下载清单的 raw 地址。
    /// </summary>
    public static string UpdateManifest => $"https://raw.githubusercontent.com/{GitHubOwner}/{GitHubRepo}/{ManifestBranch}/{ManifestV1FileName}";

    /// <summary>更新清单的 jsDelivr 镜像地址。</summary>
    public static string UpdateManifestMirror => $"https://cdn.jsdelivr.net/gh/{GitHubOwner}/{GitHubRepo}@{ManifestBranch}/{ManifestV1FileName}";

    /// <summary>更新清单的 GitHub 内容接口地址，返回当前分支最新的 blob SHA，供客户端判断版本变更。</summary>
    public static string UpdateManifestApi => $"https://api.github.com/repos/{GitHubOwner}/{GitHubRepo}/contents/{ManifestV1FileName}?ref={ManifestBranch}";

    /// <summary>独立服务仓库主页。</summary>
    public static string ServiceRepository =>
        $"https://github.com/{ServiceOwner}/{ServiceRepo}";

    /// <summary>指定仓库与文件的 raw 地址，供更新清单与更新包分发使用。</summary>
    public static string ManifestRaw(
        string owner,
        string repo,
        string fileName = ManifestV1FileName
    ) =>
        $"https://raw.githubusercontent.com/{owner}/{repo}/{ManifestBranch}/{fileName}";

    /// <summary>指定仓库与文件的 jsDelivr 镜像地址，作为 raw 不可用时的备用。</summary>
    public static string ManifestMirror(
        string owner,
        string repo,
        string fileName = ManifestV1FileName
    ) => $"https://cdn.jsdelivr.net/gh/{owner}/{repo}@{ManifestBranch}/{fileName}";

    /// <summary>指定仓库与文件的 GitHub blob SHA 查询地址。</summary>
    public static string ManifestApi(
        string owner,
        string repo,
        string fileName = ManifestV1FileName
    ) =>
        $"https://api.github.com/repos/{owner}/{repo}/contents/{fileName}?ref={ManifestBranch}";

    /// <summary>所有托管锚点（owner, repo）：内置的服务仓库，另加 <see cref="ExtraServiceAnchors"/>。</summary>
    public static IReadOnlyList<(string, string)> ServiceAnchors()
    {
        // The built-in service pair is added first, so it always sits at index 0, and a matching
        // extra entry can never displace it.
        var anchors = new List<(string, string)> { (ServiceOwner, ServiceRepo) };
        // ExtraServiceAnchors is an empty array here, so the loop body does not run and the result
        // holds only the built-in pair.
        foreach (var extra in ExtraServiceAnchors)
        {
            // A null entry becomes an empty string and splits into zero parts, so it is skipped.
            // RemoveEmptyEntries drops blank segments, so "a//b/" still yields ["a", "b"].
            var parts = (extra ?? string.Empty).Split(
                '/',
                StringSplitOptions.RemoveEmptyEntries
            );
            if (
                parts.Length >= 2
                && !parts[0].Contains(':')
                && !parts[1].Contains(':')
                && !anchors.Contains((parts[0], parts[1]))
            )
                anchors.Add((parts[0], parts[1]));
        }
        // Each call builds and returns a new list, so callers never share or mutate a common
        // instance.
        return anchors;
    }

}
