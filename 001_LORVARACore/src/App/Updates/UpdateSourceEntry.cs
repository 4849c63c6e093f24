namespace LORVARA.Core.App.Updates;

/// <summary>
/// 一个更新源条目；<see cref="Pointer"/> 即 <c>owner/repo</c> 形式的仓库坐标
/// </summary>
public sealed record UpdateSourceEntry(

    // 解析后的仓库坐标
    string Owner,
    string Repo,
    int Weight,
    string Tier)
{
    /// <summary>
    /// Rebuilt from the parsed parts, so a ".git" suffix or URL form never reappears.
    /// </summary>
    public string Pointer => Owner + "/" + Repo;

    public override string ToString() => $"{Pointer}({Tier}, {Weight})";
}
