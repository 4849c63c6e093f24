using System.Collections.Generic;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 清单有效载荷经 <see cref="UpdateManifestV2"/> / <see cref="UpdateManifestPointer"/> 解析为
/// 可用更新源队列的结果
/// </summary>
/// <remarks>
/// <para>拉取本身不在这里做：这个类型只消费已经拉到的正文，所以它对任何"能产出正文"的拉取方式都成立，
/// 也能独立被单测覆盖</para>
/// </remarks>
public sealed record UpdateManifestPlan(

    /* 可用的更新源队列 */
    IReadOnlyList<UpdateSourceEntry> Sources,

    /* true 时清单走的是多源 v2；false 是单仓库指针后备（那时队列里只有 official） */
    bool UsedV2,

    /* 走后备链的原因；UsedV2 为 true 时就是 null */
    string? V2Failure,

    /* 主链清单里跳过的条目的说明；走后备链时为空 */
    IReadOnlyList<string> Problems);

/// <summary>
/// 把一份清单正文变成更新源计划的纯逻辑
/// </summary>
/// <remarks>
/// <list type="number">
///   <item><description>v2 正文为空或解析失败 → 退到单指针清单</description></item>
///   <item><description>两条链都不可用 → 抛出解释性 <see cref="System.FormatException"/></description></item>
///   <item><description>后备指针经过 <see cref="UpdateManifestPointer.Parse"/> 解析；指针格式不对时
///     同样抛出 <see cref="System.FormatException"/></description></item>
/// </list>
/// </remarks>
public static class UpdateManifestPlanner
{
    /// <summary>
    /// V2 wins whenever it parses. V1 is read only when the v2 body is blank or its parse throws
    /// FormatException.
    /// </summary>
    public static UpdateManifestPlan Build(string? v2Body, string? v1Body)
    {
        string? v2Failure;
        if (string.IsNullOrWhiteSpace(v2Body))
        {
            v2Failure = "多源清单没拉到";
        }
        else
        {
            try
            {
                var v2 = UpdateManifestV2.Parse(v2Body);
                return new UpdateManifestPlan(v2.Sources, true, null, v2.Problems);
            }
            catch (System.FormatException ex)
            {
                // Kept so both the fallback plan and the final error can say why v2 was skipped.
                v2Failure = ex.Message;
            }
        }

        if (string.IsNullOrWhiteSpace(v1Body))
        {
            // Both failure reasons go into one message so the user sees each chain's cause.
            throw new System.FormatException($"两份清单都不可用：多源清单（{v2Failure}）；单指针清单也没拉到。");
        }

        string pointer;
        try
        {
            pointer = UpdateManifestPointer.Extract(v1Body);
        }
        catch (System.FormatException ex)
        {
            throw new System.FormatException($"两份清单都不可用：多源清单（{v2Failure}）；单指针清单（{ex.Message}）");
        }

        // Extract has already validated the pointer, but Parse still throws FormatException if
        // owner/repo cannot be split out.
        var (owner, repo) = UpdateManifestPointer.Parse(pointer);
        // The fallback always yields exactly one official entry. Its weight comes from the same
        // tier table v2 uses.
        return new UpdateManifestPlan(
            [new UpdateSourceEntry(owner, repo, UpdateManifestV2.WeightOfTier(UpdateManifestV2.TierOfficial), UpdateManifestV2.TierOfficial)],
            false,
            v2Failure,
            []);
    }
}
