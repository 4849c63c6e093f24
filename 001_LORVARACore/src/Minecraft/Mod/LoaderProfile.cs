namespace LORVARA.Core.Minecraft.Mod;

/// <summary>
/// What loader versions an instance's mods are built against.
/// </summary>
public sealed record LoaderProfile(
    string? MinecraftVersion,
    IReadOnlyDictionary<string, string> Loaders)
{
    /// <summary>
    /// Empty has no loaders, so IsKnown is false for it.
    /// </summary>
    public static LoaderProfile Empty { get; } = new(null, new Dictionary<string, string>());

    public bool IsKnown => Loaders.Count > 0;

    public bool Has(string id) => Loaders.ContainsKey(id);
}
