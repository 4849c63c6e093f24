namespace LORVARA.Core.Minecraft.Options;

/// <summary>单个 <see cref="PersonalOptionsCategory">分类</see> 的写入结果。</summary>
public enum PersonalOptionsStatus
{
    /// <summary>用户选择不操作这一类。</summary>
    Skipped,

    /// <summary>写入完成，但没有任何值发生变化。</summary>
    Unchanged,

    /// <summary>写下去了，并且至少有一项是实打实的改动。</summary>
    Applied,
}
