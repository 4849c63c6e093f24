namespace LORVARA.Core.Minecraft.Mod;

/// <summary>
/// A missing mod dependency — a mod whose <c>dependencies</c> name an id that is neither an
/// enabled mod on-disk nor a built-in (minecraft / loader / java).
/// </summary>
public sealed record ModDependencyIssue(string FilePath, string MissingId);

/// <summary>
/// Result of dependency analysis over an instance's mods. <see cref="DisabledProviders"/> maps an
/// "id" that is reachable from a disabled mod (its own id, or one of its deps) to the
/// path of that mod, so it can be offered for re-enabling.
/// </summary>
public sealed record ModDependencyReport(
    IReadOnlyList<ModDependencyIssue> Issues,
    IReadOnlyDictionary<string, string> DisabledProviders)
{
    /// <summary>
    /// A report is healthy only when no enabled mod lacks a dependency.
    /// </summary>
    public bool IsHealthy => Issues.Count == 0;
}

/// <summary>
/// Pure dependency-graph engine for the mods of one instance: which enabled mods rely on a
/// dependency that is not installed, and which disabled mod provides it, so it can be re-enabled.
/// </summary>
public static class ModDependencyGraph
{
    /// <summary>
    /// Analyse pre-read mods. <paramref name="enabledMods"/> and <paramref name="disabledMods"/> carry
    /// the on-disk path and parsed <see cref="ModArchiveMetadata"/> of each jar.
    /// </summary>
    public static ModDependencyReport Build(
        IEnumerable<(string FilePath, ModArchiveMetadata Metadata)> enabledMods,
        IEnumerable<(string FilePath, ModArchiveMetadata Metadata)> disabledMods,
        LoaderProfile profile)
    {
        // These built-in ids and the profile's loader keys always count as installed.
        var providedIds = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "minecraft", "java", "forge", "neoforge", "fabricloader", "quilt_loader", "liteloader"
        };
        foreach (var loaderId in profile.Loaders.Keys)
            providedIds.Add(loaderId);

        var disabledProviders = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        // Both a disabled mod's own id and each of its dependency ids map to its path. With
        // TryAdd, the first file enumerated keeps a contested id. Own ids are added first, so a
        // mod that only needs an id never takes it from the disabled mod that provides it.
        foreach (var (filePath, meta) in disabledMods)
        {
            if (!string.IsNullOrEmpty(meta.ModId))
                disabledProviders.TryAdd(meta.ModId!, filePath);
        }
        foreach (var (filePath, meta) in disabledMods)
        {
            foreach (var dep in meta.DependencyIds)
                disabledProviders.TryAdd(dep, filePath);
        }

        var issues = new List<ModDependencyIssue>();
        // All enabled ids are collected before any check, so mod order does not matter.
        // enabledMods is therefore enumerated twice.
        foreach (var (_, meta) in enabledMods)
        {
            if (!string.IsNullOrEmpty(meta.ModId))
                providedIds.Add(meta.ModId!);
        }

        foreach (var (filePath, meta) in enabledMods)
        {
            foreach (var dep in meta.DependencyIds)
            {
                if (string.IsNullOrWhiteSpace(dep)) continue;
                if (providedIds.Contains(dep)) continue;
                if (ModLoaderRules.IsInternalLoaderId(dep)) continue;
                // There is one issue per file and missing id. An id listed twice in one file gives
                // two issues.
                issues.Add(new ModDependencyIssue(filePath, dep));
            }
        }

        return new ModDependencyReport(issues, disabledProviders);
    }

    /// <summary>
    /// Convenience entry that reads every jar in <paramref name="modsFolder"/> (enabled +
    /// <c>.disabled</c>) and delegates to <see cref="Build"/>. Filesystem-bound.
    /// </summary>
    public static ModDependencyReport Scan(string modsFolder, LoaderProfile profile)
    {
        var enabled = new List<(string, ModArchiveMetadata)>();
        var disabled = new List<(string, ModArchiveMetadata)>();

        // A missing folder gives an empty, healthy report.
        if (!Directory.Exists(modsFolder))
            return new ModDependencyReport([], new Dictionary<string, string>());

        // Subfolders are not searched.
        foreach (var file in Directory.EnumerateFiles(modsFolder, "*", SearchOption.TopDirectoryOnly))
        {
            if (!ModArchiveReader.IsModFile(file)) continue;
            var meta = ModArchiveReader.Read(file);
            // Unreadable archives are dropped and appear in neither list.
            if (meta is null) continue;
            // .old files are treated exactly like .disabled ones.
            var isDisabled = file.EndsWith(".disabled", StringComparison.OrdinalIgnoreCase)
                             || file.EndsWith(".old", StringComparison.OrdinalIgnoreCase);
            (isDisabled ? disabled : enabled).Add((file, meta));
        }

        return Build(enabled, disabled, profile);
    }
}
