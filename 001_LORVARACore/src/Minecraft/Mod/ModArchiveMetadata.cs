namespace LORVARA.Core.Minecraft.Mod;

/// <summary>
/// What one mod archive declares: the metadata file that decided the format, the platform it names
/// (empty when undeclared), its id and name, and the ids it depends on.
/// </summary>
public sealed record ModArchiveMetadata(
    string MetadataName,
    string Platform,
    string? ModId,
    string? DisplayName,
    IReadOnlyList<string> DependencyIds);
