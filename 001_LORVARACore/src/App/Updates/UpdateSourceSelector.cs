/*
 * Ranks update-source candidates by manifest position. OrderByPreference drops candidates whose
 * version name UpdateVersion cannot parse and sorts the rest by weight, then by version through
 * UpdateVersion.Comparer, then by index. PickBestIndex takes the head of that order. GroupByWeight
 * buckets (weight, index) pairs by weight, highest weight first.
 */
using System.Collections.Generic;
using System.Linq;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 更新源队列的约简与排序
/// </summary>
/// <remarks>
/// 排序规则：权重高者先；同权重版本大者先；其余按清单顺序稳定排列，所以"首项"就是清单里靠前、可信的那条
/// </remarks>
public static class UpdateSourceSelector
{
    /// <summary>
    /// 一个候选项：版本名、权重、以及它在清单里的位置（稳定排序的唯一依据）
    /// </summary>
    public sealed record Candidate(
        string VersionName,
        int Weight,
        int Index);

    /// <summary>
    /// 挑出最佳候选的清单位置
    /// </summary>
    /// <returns>
    /// 最佳候选在清单里的下标；没有任何候选能解析出版本名时返回 <c>-1</c>
    /// </returns>
    public static int PickBestIndex(IEnumerable<Candidate> candidates)
    {
        var ordered = OrderByPreference(candidates);
        // This also returns -1 for an empty input.
        return ordered.Count > 0 ? ordered[0] : -1;
    }

    /// <summary>
    /// 把候选项按排序规则排成清单位置序列
    /// </summary>
    public static IReadOnlyList<int> OrderByPreference(IEnumerable<Candidate> candidates)
    {
        var viable = new List<(string VersionName, int Weight, int Index)>();
        foreach (var c in candidates)
        {
            /* 版本名解析不了的项不参与排序 */
            if (!UpdateVersion.TryParse(c.VersionName, out _)) continue;
            viable.Add((c.VersionName, c.Weight, c.Index));
        }

        // With equal versions, the weights 5, 10, 10 at indices 0, 1, 2 give [1, 2, 0].
        return viable
            .OrderByDescending(x => x.Weight)
            .ThenByDescending(x => x.VersionName, UpdateVersion.Comparer)
            .ThenBy(x => x.Index)
            .Select(x => x.Index)
            .ToList();
    }

    /// <summary>
    /// 按权重把更新源分桶，并给每桶内部的清单顺序序列
    /// </summary>
    public static IReadOnlyList<WeightTier> GroupByWeight(IEnumerable<(int Weight, int Index)> sources)
    {
        // GroupBy keeps input order inside each bucket: (5,0),(10,1),(5,2) gives 10:[1] and then
        // 5:[0,2].
        return sources
            .GroupBy(x => x.Weight)
            .OrderByDescending(g => g.Key)
            .Select(g => new WeightTier(g.Key, g.Select(x => x.Index).ToList()))
            .ToList();
    }

    /// <summary>一个权重桶：权重值与桶内的清单位置</summary>
    public sealed record WeightTier(int Weight, IReadOnlyList<int> Indices);
}
